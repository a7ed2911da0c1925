Imports System.Data
Imports System.Reflection
Imports BrisaTec.DBs
Imports Xunit

''' <summary>
''' The database layer on the local stand-in server (issue 4), through DataBaseManager's own calls:
''' the online probe, tables loaded with their keys, new IDs, foreign keys and rolled-back writes.
''' </summary>
<Collection("Database")>
Public Class DatabaseTests

    Private Const RNS As String = DatabaseFixture.RootNameSpace
    Private Const CS As String = DatabaseFixture.ConnectionString

    Private Shared Function load(sql As String, Optional addKeyToSchema As Boolean = True) As DataTable
        Dim ds As New DataSet()
        DataBaseManager.DBtoDataSet(sql, "T", RNS, CS, ds, addKeyToSchema)
        Return ds.Tables("T")
    End Function

    ''' <summary>DataBaseManager.ExecuteCommandAndReturnID (Friend).</summary>
    Private Shared Function executeCommandAndReturnID(sql As String) As Integer
        Return GetType(DataBaseManager).GetMethod("ExecuteCommandAndReturnID", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {sql, CS})
    End Function

    <Fact>
    Public Sub IsDataBaseOnline_TrueForTheConfiguredServer_FalseForAWrongHost()
        Assert.True(DataBaseManager.IsDataBaseOnline(CS))
        Assert.False(DataBaseManager.IsDataBaseOnline("Data Source=nosuchhost.invalid;Initial Catalog=BrisaTec;Integrated Security=True"))
    End Sub

    <Fact>
    Public Sub DBtoDataSet_LoadsTheTableWithItsPrimaryKey()
        Dim states As DataTable = load("SELECT * FROM dbo.State")
        Assert.Equal({"StateID"}, states.PrimaryKey.Select(Function(c) c.ColumnName))
        Assert.True(states.Columns("StateID").AutoIncrement)
        Dim open As DataRow = states.Select("StateGroup = 'Request' AND StateText = 'Open'").Single()
        Assert.Same(open, states.Rows.Find(open("StateID")))
        Assert.Empty(load("SELECT * FROM dbo.State", False).PrimaryKey)
    End Sub

    <Fact>
    Public Sub DBtoDataSet_MissingTable_ReachesTheCaller()
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() load("SELECT * FROM dbo.NoSuchTable"))
        Assert.StartsWith("Table not available in " & RNS, ex.Message)
    End Sub

    <Fact>
    Public Sub ExecuteCommandAndReturnID_OfAnInsert_ReturnsTheNewRowsID()
        Dim name As String = DatabaseFixture.UniqueName("h1id")
        Dim text As String = "it's" & vbCrLf & "two lines"
        Dim id As Integer = executeCommandAndReturnID("INSERT INTO [dbo].Sysopt (Description, Value) VALUES (" &
                                                      DataBaseManager.GetTextNullString(name) & ", " & DataBaseManager.GetTextNullString(text) & "); ")
        Dim row As DataRow = load("SELECT * FROM dbo.Sysopt WHERE SysOptID = " & id).Rows.Cast(Of DataRow).Single()
        Assert.Equal(name, row("Description"))
        Assert.Equal(text, row("Value"))
    End Sub

    <Fact>
    Public Sub ExecuteSQLCommands_FailingBatchIsRolledBack_EarlierBatchStays()
        Dim name As String = DatabaseFixture.UniqueName("h1tx")
        Dim insert As String = "INSERT INTO dbo.Sysopt (Description, Value) VALUES ('" & name & "', '{0}')"
        ' Batches of two: 1 and 2 commit, then 3 fails with the missing table and is rolled back.
        Assert.False(DataBaseManager.ExecuteSQLCommands(New List(Of String) From {
            String.Format(insert, "1"), String.Format(insert, "2"), String.Format(insert, "3"), "INSERT INTO dbo.NoSuchTable VALUES (1)"}, RNS, 2))
        Assert.Equal({"1", "2"}, load("SELECT Value FROM dbo.Sysopt WHERE Description = '" & name & "' ORDER BY Value", False).Rows.Cast(Of DataRow).Select(Function(r) r("Value").ToString()))
    End Sub

    <Fact>
    Public Sub GetConstraints_ListsEachForeignKeyWithItsReferencedColumn()
        Dim requestUser As DataRow = DataBaseManager.getConstraints(CS).Select("FK_TABLE_NAME = 'Request' AND FK_COLUMN_NAME = 'UsersID'").Single()
        Assert.Equal("FK_Request_UsersID", requestUser("FK_CONSTRAINT_NAME"))
        Assert.Equal("Users", requestUser("PK_TABLE_NAME"), ignoreCase:=True)
        Assert.Equal("UsersID", requestUser("PK_COLUMN_NAME"))
    End Sub

End Class
