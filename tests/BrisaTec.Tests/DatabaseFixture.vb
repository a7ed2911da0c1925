Imports Xunit

''' <summary>
''' Shared by every test that needs the database: points the program at the local stand-in
''' database and initialises it once, as frmMain.LoadACLAndDatabaseThread does at start.
''' </summary>
Public Class DatabaseFixture

    Public Const RootNameSpace As String = "BrisaTec"
    Public Const ConnectionString As String = "Data Source=localhost;Initial Catalog=BrisaTec;Integrated Security=True"

    Public Sub New()
        ' ConfigManager keeps its user folders (config, logs, temp) below the application data folder.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "BrisaTecTests", "config")).FullName)
        BrisaTec.Configs.BrisaTecConfig.ConnectionString = ConnectionString
        BrisaTec.Configs.BrisaTecConfig.WiWaConnectionString = ConnectionString
        BrisaTec.DBs.DataBaseManager.DBPath = IO.Path.Combine(IO.Path.GetTempPath(), "BrisaTecTests", "DataBase") & "/"

        BrisaTec.DBs.DataBaseManager.InitialiseDataBase(RootNameSpace)
        BrisaTec.ACLManager.InitializeACL(RootNameSpace)
    End Sub

    ''' <summary>
    ''' A text no other test run uses, for names of test data.
    ''' </summary>
    Public Shared Function UniqueName(prefix As String) As String
        Return prefix & "-" & Guid.NewGuid.ToString("N").Substring(0, 10)
    End Function

End Class

<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of DatabaseFixture)
End Class
