Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports BrisaTec.Configs
Imports BrisaTec.DBs
Imports Xunit

''' <summary>
''' The program's start (Application → frmMain → InitBase → LoadACLAndDatabaseThread) without its
''' windows: the user config, the log, the update check, the database and the access rights.
''' </summary>
<Collection("Database")>
Public Class StartTests

    Private Const RNS As String = DatabaseFixture.RootNameSpace

    ''' <summary>
    ''' The first start finds no config file, keeps the defaults and leaves the namespace not loaded
    ''' (so that frmMain.InitBase opens the settings); settings saved with saveConfig are what the
    ''' next start loads.
    ''' </summary>
    <Fact>
    Public Sub Config_SavedAndLoaded_GivesTheSameSettings()
        Dim fixtureConfigHome As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Dim savedLanguage As String = BrisaTecConfig.LanguageCode
        Dim savedFontSize As Integer = BrisaTecConfig.FontSize
        Dim savedIsDefault As Boolean = BrisaTecConfig.isDefaultConfig
        Dim connectionString As String = BrisaTecConfig.ConnectionString
        Try
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), DatabaseFixture.UniqueName("BrisaTecConfig"))).FullName)
            BrisaTecConfig.isDefaultConfig = True
            Assert.False(ConfigManager.loadConfig(RNS, False))
            Assert.True(BrisaTecConfig.isDefaultConfig)
            Assert.False(ConfigManager.confIsInitialized(RNS))

            BrisaTecConfig.LanguageCode = "cs-CZ"
            BrisaTecConfig.FontSize = 17
            Assert.True(ConfigManager.saveConfig(GetType(BrisaTecConfig)))
            Assert.True(File.Exists(Path.Combine(ConfigManager.UserConfigPath, "BrisaTec_config.xml")))
            BrisaTecConfig.LanguageCode = "de-DE"
            BrisaTecConfig.FontSize = 30
            BrisaTecConfig.ConnectionString = "Data Source=elsewhere;Initial Catalog=Other"

            Assert.True(ConfigManager.loadConfig(RNS, True))
            Assert.Equal(connectionString, BrisaTecConfig.ConnectionString)
            Assert.Equal("cs-CZ", BrisaTecConfig.LanguageCode)
            Assert.Equal(17, BrisaTecConfig.FontSize)
            Assert.False(BrisaTecConfig.isDefaultConfig)
            Assert.True(ConfigManager.confIsInitialized(RNS))
            Assert.Equal(connectionString, ConfigManager.getConfig(RNS).IConnectionString)
        Finally
            BrisaTecConfig.ConnectionString = connectionString
            BrisaTecConfig.LanguageCode = savedLanguage
            BrisaTecConfig.FontSize = savedFontSize
            BrisaTecConfig.isDefaultConfig = savedIsDefault
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", fixtureConfigHome)
        End Try
    End Sub

    ''' <summary>
    ''' The status bar text of InitBase comes from the embedded German resources, and in the
    ''' languages of the EN and CZ buttons (Application.ChangeUICulture) from their satellites.
    ''' </summary>
    <Fact>
    Public Sub Resources_AreReadFromTheAssembly()
        Dim savedCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
        Try
            Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("de-DE")
            Assert.Equal("Lade Datenbank...", Global.BrisaTec.My.Resources.Resources.Messages_Loading_Database)
            Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("en-US")
            Assert.Equal("Loading database...", Global.BrisaTec.My.Resources.Resources.Messages_Loading_Database)
            Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("cs-CZ")
            Assert.Equal("Načítání databáze...", Global.BrisaTec.My.Resources.Resources.Messages_Loading_Database)
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = savedCulture
        End Try
    End Sub

    <Fact>
    Public Sub LogError_WritesTheLogFileAndRaisesTheEntry()
        Dim text As String = DatabaseFixture.UniqueName("Fehler")
        Dim debugText As String = DatabaseFixture.UniqueName("Debug")
        Dim raised As New List(Of LogManager.Logtype)
        Dim handler As LogManager.logEntryOccuredEventHandler = Sub(message, type)
                                                                    If message = text Then raised.Add(type)
                                                                End Sub
        AddHandler LogManager.logEntryOccured, handler
        Try
            LogManager.logError(New InvalidOperationException("Ursache " & text), text, True, False)
            LogManager.logDebug(debugText, True, Nothing)
        Finally
            RemoveHandler LogManager.logEntryOccured, handler
        End Try

        Assert.Equal({LogManager.Logtype.ERR}, raised)
        Dim logText As String = File.ReadAllText(Path.Combine(ConfigManager.UserLogPath, "log_BrisaTec.txt"))
        Assert.Contains("[ERR] ", logText)
        Assert.Contains("Ursache " & text, logText)
        ' Debug entries reach the file only while logDebugToFile is on (frmMain sets it from the config).
        Assert.DoesNotContain(debugText, logText)
    End Sub

    ''' <summary>
    ''' Which events one update check raises, for a feed at the given address.
    ''' </summary>
    Private Shared Function checkForUpdate(url As String) As (available As Boolean, completed As Boolean)
        Dim available As Boolean = False
        Dim completed As New Threading.ManualResetEventSlim(False)
        Dim onAvailable As AutoUpdater.UpdateAvailableEventHandler = Sub() available = True
        Dim onCompleted As AutoUpdater.UpdateProgressCompletedEventHandler = Sub() completed.Set()
        AddHandler AutoUpdater.UpdateAvailable, onAvailable
        AddHandler AutoUpdater.UpdateProgressCompleted, onCompleted
        Try
            AutoUpdater.Start(url, "")
            Dim isCompleted As Boolean = completed.Wait(TimeSpan.FromSeconds(30))
            Return (available, isCompleted)
        Finally
            RemoveHandler AutoUpdater.UpdateAvailable, onAvailable
            RemoveHandler AutoUpdater.UpdateProgressCompleted, onCompleted
        End Try
    End Function

    Private Shared Function feed(version As String) As String
        Dim feedFile As String = Path.Combine(Path.GetTempPath(), DatabaseFixture.UniqueName("update") & ".xml")
        File.WriteAllText(feedFile, "<?xml version=""1.0"" encoding=""utf-8""?><item><version>" & version & "</version><url>https://updates.example/stock/BrisaTecSetup.msi</url></item>")
        Return New Uri(feedFile).AbsoluteUri
    End Function

    <Fact>
    Public Sub AutoUpdater_OffersOnlyANewerVersion_AndTheStartGoesOn()
        Assert.Equal((True, True), checkForUpdate(feed("999.0.0.0")))
        Assert.Equal("https://updates.example/stock/BrisaTecSetup.msi", AutoUpdater.DownloadURL)
        Assert.Equal((False, True), checkForUpdate(feed("0.0.0.1")))

        Dim freePort As New TcpListener(IPAddress.Loopback, 0)
        freePort.Start()
        Dim port As Integer = CType(freePort.LocalEndpoint, IPEndPoint).Port
        freePort.Stop()
        Assert.Equal((False, True), checkForUpdate("http://127.0.0.1:" & port & "/update.xml"))
    End Sub

    ''' <summary>
    ''' frmMain.LoadACLAndDatabaseThread: the database object, then the ACL; the program's user is
    ''' the OS user's Users row with its rights (stubs/mariadb-setup.sh makes it), an unknown
    ''' Windows user has no row.
    ''' </summary>
    <Fact>
    Public Sub LoadACLAndDatabase_FindsTheOSUserAndItsRights()
        Assert.NotNull(DataBaseManager.DataBase(RNS))
        If Not ACLManager.isACLInitialized(RNS) Then
            ACLManager.InitializeACL(RNS)
        End If
        Assert.True(ACLManager.isACLInitialized(RNS))

        Dim current As Users = ACLManager.getCurrentUser(RNS)
        Assert.Equal(Environment.UserName, current.windowsUserName)
        Dim row As Users = ObjectCreationManager.getObjectByID(current.ID, GetType(Users), RNS, ObjectCreationManager.LoadSource.SQLDataBaseOnly)
        Assert.Equal(row.modulesEnabled, current.modulesEnabled)
        Assert.Contains(SoftwareModule.Stock.ToString, current.modulesEnabled)
        Assert.Null(ACLManager.getUserObjectByWindowsUsername(RNS, DatabaseFixture.UniqueName("niemand")))
    End Sub

    ''' <summary>
    ''' Closing the window logs the OS user off: its Users rows get the LogOffTime.
    ''' </summary>
    <Fact>
    Public Sub LogOffFromDB_SetsTheLogOffTimeOfTheOSUser()
        Dim before As Date = Date.Now.AddSeconds(-2)
        DataBaseManager.LogOffFromDB()
        Dim logOff As Data.DataTable = DataBaseManager.ExecuteCommandAndReturnSingleTable("SELECT LogOffTime FROM Users WHERE UsersID = " & ACLManager.getCurrentUser(RNS).ID, RNS)
        Assert.True(CDate(logOff.Rows(0)("LogOffTime")) >= before)
    End Sub

    ''' <summary>
    ''' The system tab of the settings: a changed option and a new network path are stored and
    ''' come back from the database on a reload.
    ''' </summary>
    <Fact>
    Public Sub SystemOptions_ChangedOptionAndNewUNCPath_AreReloaded()
        Dim importPath As String = "/tmp/" & DatabaseFixture.UniqueName("Artikelliste") & ".xls"
        Dim uncPath As New UNCPath(True) With {.UNCPath = "/tmp/" & DatabaseFixture.UniqueName("Berichte"), .UNCDescription = DatabaseFixture.UniqueName("Report")}

        ' As at the program's start, before the settings window's Loaded begins the edit: no option read yet.
        For Each name In {"_sysOptionsList", "_isDataInitialized"}
            Dim field = GetType(SystemOptionsManager).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
            field.SetValue(Nothing, If(field.FieldType Is GetType(Boolean), CObj(False), Nothing))
        Next
        Assert.True(SystemOptionsManager.beginEditSystemOptions())
        Assert.NotEqual(importPath, SystemOptionsManager.ArticleImportPath)
        SystemOptionsManager.ArticleImportPath = importPath
        Assert.True(SystemOptionsManager.saveSystemOptions())
        Assert.True(uncPath.Save > 0)

        Assert.True(SystemOptionsManager.reloadSystemOptions())
        Assert.Equal(importPath, SystemOptionsManager.ArticleImportPath)
        Assert.Contains(SystemOptionsManager.UNCPathList, Function(x) x.UNCPath = uncPath.UNCPath AndAlso x.UNCDescription = uncPath.UNCDescription)
    End Sub

    ''' <summary>
    ''' A reload of the system options (the settings' Cancel) gives the module list as stored, also
    ''' when the list was read before the stored option changed.
    ''' </summary>
    <Fact>
    Public Sub SystemOptions_ModuleListReadBeforeTheStoredOptionChanged_IsReloaded()
        Dim hadOpenItem As Boolean = SystemOptionsManager.ModulesEnabled.Contains(SystemOptionsManager.DranolorNGModule.OpenItem)
        Dim storedOption As SysOpt = ObjectCreationManager.getObjectList(GetType(SysOpt), RNS).Cast(Of SysOpt).FirstOrDefault(Function(x) String.Equals(x.description, "ModulesEnabled", StringComparison.CurrentCultureIgnoreCase))
        If IsNothing(storedOption) Then storedOption = New SysOpt(True) With {.description = "ModulesEnabled"}
        Dim storedValue As String = storedOption.value
        Try
            storedOption.BeginEdit(storedOption)
            storedOption.value = If(hadOpenItem, "", SystemOptionsManager.DranolorNGModule.OpenItem.ToString)
            Assert.True(storedOption.Save > 0)

            Assert.True(SystemOptionsManager.reloadSystemOptions())
            Assert.Equal(Not hadOpenItem, SystemOptionsManager.ModulesEnabled.Contains(SystemOptionsManager.DranolorNGModule.OpenItem))
        Finally
            storedOption.BeginEdit(storedOption)
            storedOption.value = storedValue
            storedOption.Save()
            SystemOptionsManager.reloadSystemOptions()
        End Try
    End Sub

    ''' <summary>
    ''' Rights edited in the user list and saved with SaveObjects are the rights ACLManager reports.
    ''' </summary>
    <Fact>
    Public Sub UserRights_SavedWithSaveObjects_AreWhatACLManagerReports()
        Dim windowsUserName As String = DatabaseFixture.UniqueName("user")
        Dim user As New Users(True) With {.RootNameSpace = RNS, .windowsUserName = windowsUserName, .surName = "Lager", .productionModule = True, .statisticsModule = True}
        Assert.True(BaseClassData.SaveObjects(New List(Of BaseClassData) From {user}))

        user.BeginEdit(user)
        user.statisticsModule = False
        user.stockModule = True
        Assert.True(BaseClassData.SaveObjects(New List(Of BaseClassData) From {user}))

        Dim stored As Users = ObjectCreationManager.getObjectByID(user.ID, GetType(Users), RNS, ObjectCreationManager.LoadSource.SQLDataBaseOnly)
        Assert.Equal({SoftwareModule.Stock.ToString, SoftwareModule.Production.ToString}, stored.modulesEnabled)
        Assert.Equal(stored.modulesEnabled, ACLManager.getUserObjectByWindowsUsername(RNS, windowsUserName).modulesEnabled)
    End Sub

End Class
