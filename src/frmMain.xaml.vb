Imports System.Threading
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Reflection
Imports System.Windows.Media.Animation
Imports System.ComponentModel
Imports BrisaTec.DBs
Imports BrisaTec.Configs

''' <summary>
''' Main Window
''' </summary>
Public Class frmMain

#Region " Declarations "

    ''' <summary>
    ''' Shared configuration object, assigned in InitBase and again in ConfigInitialized from
    ''' ConfigManager.getConfig for the entry namespace. handleDatabaseLoaded reads its
    ''' connectionString to check that the database is online.
    ''' </summary>
    Public Shared config As BrisaTecConfig

    ''' <summary>
    ''' Maps each SoftwareModule name to the user control type shown for it. The key string must
    ''' equal the Tag of the module's Button and TabItem, because btnOpenModule_Click looks up and
    ''' matches by Tag. Each type is created through its parameterless constructor.
    ''' </summary>
    Public Shared ReadOnly modules As New Generic.Dictionary(Of String, Type) From {
        {SoftwareModule.IncomingStock.ToString, GetType(UCTabIncomingStock)},
        {SoftwareModule.Stock.ToString, GetType(UCTabStock)},
        {SoftwareModule.Production.ToString, GetType(UCTabProduction)},
        {SoftwareModule.StockTaking.ToString, GetType(UCTabStockTaking)},
        {SoftwareModule.GoodsArrival.ToString, GetType(UCTabStockRotation)},
        {SoftwareModule.GoodsRelease.ToString, GetType(UCTabGoodsRelease)},
        {SoftwareModule.Statistics.ToString, GetType(UCTabStatistics)},
        {SoftwareModule.InventoryList.ToString, GetType(UCTabInventoryList)}
    }
    ''' <summary>
    ''' Live module instances keyed by the same Tag strings as modules. An entry is added when a
    ''' module tab is first filled and removed when it is closed. switchLanguage clears it, and
    ''' exportInventoryList, ucStockModule and Me_Closing look instances up here.
    ''' </summary>
    Public Shared ReadOnly openModules As New Generic.Dictionary(Of String, UserControl)

    ''' <summary>
    ''' Highest requestID for which the nagging sound has been started. notifyIncomingRequest only
    ''' plays for a foreign request above this value, then raises it, so each request triggers the
    ''' sound at most once per process. It is declared without a type, so it is typed Object.
    ''' </summary>
    Private Shared highestIDNaggingSoundPlayed = 0

    ''' <summary>
    ''' Single-shot timers: the status bar is cleared 5 s and the info bar 10 s after the last
    ''' message. Their Elapsed events fire on a thread-pool thread, so both handlers marshal to the
    ''' dispatcher.
    ''' </summary>
    Private WithEvents tmeClearStatusBar As New System.Timers.Timer(5000)
    Private WithEvents tmeClearInfoBar As New System.Timers.Timer(10000)
    Private storyBoardSlowHide As Storyboard
    Private blinkingStoryBoard As Storyboard
    Private storyBoardIconBlinking As Storyboard
    ''' <summary>
    ''' Namespace of the type that declares the entry point. It is the key passed to ACLManager,
    ''' DataBaseManager and AutoUpdater, and it is the namespace that ConfigInitialized waits for.
    ''' </summary>
    Public Shared RootNameSpace As String = [Assembly].GetEntryAssembly.EntryPoint.DeclaringType.Namespace
    ''' <summary>
    ''' Raised from the background task in LoadACLAndDatabaseThread, so handleDatabaseLoaded must
    ''' hop to the UI thread.
    ''' </summary>
    Public Shared Event DatabaseLoaded()
    ''' <summary>
    ''' Raised on the timer thread each time _dbCheckTimer elapses, so subscribers run off the UI
    ''' thread.
    ''' </summary>
    Public Shared Event DatabasePeriodicCheck()
    Private _errorLogWindow As New Window
    Private fOptions As windowOptions
    ''' <summary>
    ''' Created lazily once by startOrStopDBCheckTimer and then only started or stopped.
    ''' </summary>
    Private _dbCheckTimer As System.Timers.Timer
    Private DataBase As Object
    ''' <summary>
    ''' Gate for handleObjectAddedOrChanged: object notifications are dropped until
    ''' LoadACLAndDatabaseThread or handleDatabaseLoaded sets it.
    ''' </summary>
    Public Shared isDorberaDatabaseLoaded As Boolean = False
    ''' <summary>
    ''' Raised on the UI thread by handleObjectAddedOrChanged after the fetched list has been
    ''' merged, for every known object type.
    ''' </summary>
    Public Shared Event DataChangedEvent(ByVal data As BaseClassData)

#End Region

#Region " Eigenschaften "

    ''' <summary>
    ''' Returns the open Stock module instance, or Nothing when that tab was never opened or has
    ''' been closed. The UserControl is converted to UCTabStock implicitly.
    ''' </summary>
    Private ReadOnly Property ucStockModule As UCTabStock
        Get
            If openModules.ContainsKey(SoftwareModule.Stock.ToString()) Then
                Return openModules(SoftwareModule.Stock.ToString())
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' True only when ACLManager returns a user and that user is flagged inactive. A missing user
    ''' yields False here.
    ''' </summary>
    Private ReadOnly Property currentUserInactive As Boolean
        Get
            Dim user As Users = ACLManager.getCurrentUser(RootNameSpace)
            Return Not IsNothing(user) AndAlso user.isInactive
        End Get
    End Property
    ''' <summary>
    ''' Returns the current user only when one exists and is active. An inactive user is logged on
    ''' every access, and each access queries ACLManager again.
    ''' </summary>
    Private ReadOnly Property currentUser As Users
        Get
            Dim user As Users = ACLManager.getCurrentUser(RootNameSpace)
            If Not IsNothing(user) Then
                If Not user.isInactive Then
                    Return user
                Else
                    LogManager.logInfo("Benutzer " & user.windowsUserName & " ist deaktiviert.", True, False)
                End If
            End If
            Return Nothing
        End Get
    End Property

#End Region

#Region " Methoden "

    Public Sub New()
        Try
            InitializeComponent()
            Title = My.Application.Info.ProductName & "  Version " & My.Application.Info.Version.ToString & " - " & My.Application.Info.CompanyName
            ' Hides every tab except the main tab, so a module tab becomes visible only through
            ' btnOpenModule_Click.
            If Not IsNothing(tbControlMain) Then
                For Each moduleInstance As TabItem In tbControlMain.Items
                    If moduleInstance.Name <> tabMain.Name Then
                        moduleInstance.Visibility = System.Windows.Visibility.Collapsed
                    End If
                Next
            End If
            ' Outside the debugger, InitBase is deferred until the updater reports completion
            ' through UpdateProgressCompleted. Under the debugger, UpdateProgressCompleted runs
            ' directly, so InitBase executes inside this constructor on the UI thread.
            If Not Debugger.IsAttached Then
                AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionHandler
                AddHandler AutoUpdater.UpdateProgressCompleted, AddressOf UpdateProgressCompleted
                AddHandler AutoUpdater.UpdateAvailable, AddressOf UpdateAvailable
                AutoUpdater.RootNameSpace = RootNameSpace
                AutoUpdater.Start("http://updates.example/stock/update.xml", "")
            Else
                UpdateProgressCompleted()
            End If
            ' FindResource throws when a key is missing. The catch below then logs the error and
            ' skips every handler registration that follows.
            blinkingStoryBoard = Me.FindResource("Storyboard.Infobar.Blinking")
            storyBoardIconBlinking = Me.FindResource("Storyboard.Icon.Blinking")
            storyBoardSlowHide = Me.FindResource("Storyboard.SlowHide")
            ' When the slow-hide animation ends, the blink icon is hidden. When the icon-blink
            ' animation ends, the tab's blink image is left visible at full opacity.
            AddHandler storyBoardSlowHide.Completed, AddressOf hideBlinkStatusIcon
            AddHandler storyBoardIconBlinking.Completed, AddressOf showIncomingRequestIcon
            AddHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf handleObjectAddedOrChanged
            ' The update button stays hidden until UpdateAvailable fires.
            btnUpdate.Visibility = System.Windows.Visibility.Collapsed
        Catch ex As Exception
            LogManager.logError(ex, "Error initialising Main Window", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Object change notifications arrive on any thread. Off the UI thread, the method re-queues
    ''' itself asynchronously with BeginInvoke and returns at once.
    ''' </summary>
    Private Sub handleObjectAddedOrChanged(ByVal addedOrChangedObject As BaseClassData)
        If Not Application.Current.Dispatcher.CheckAccess Then
            Try
                Application.Current.Dispatcher.BeginInvoke(New handleObjectManagerEventDelegate(AddressOf handleObjectAddedOrChanged), addedOrChangedObject)
            Catch ex As ThreadInterruptedException
            End Try
        ElseIf isDorberaDatabaseLoaded Then
            Dim dataListToPlaceOrChange As List(Of BaseClassData) = Nothing
            ' Selecting on Type compares exact types, so a subclass of a listed type falls through
            ' to Case Else.
            Select Case addedOrChangedObject.GetType()
                Case GetType(StockRotation)
                    ' For stock rotations, the list for today is fetched and becomes the merge
                    ' target.
                    dataListToPlaceOrChange = AlraVex.getStockRotationList(DateTime.Today, True, True, False).Cast(Of BaseClassData).ToList
                Case GetType(Request)
                    ' For requests, the list is refreshed but not kept, so no merge happens and
                    ' only the event is raised.
                    AlraVex.getRequestList()
                ' Both lists are fetched in order, but only the article list from the second call
                ' stays in the variable and is edited by the merge below.
                Case GetType(StockLocation), GetType(Article)
                    dataListToPlaceOrChange = AlraVex.getStockLocationList(False, False).Cast(Of BaseClassData).ToList
                    dataListToPlaceOrChange = AlraVex.getArticleList(False).Cast(Of BaseClassData).ToList
                ' For lot numbers, there is no list to merge; only DataChangedEvent is raised.
                Case GetType(ArticleLotNumber)
                Case Else
                    ' Unknown types are logged and no DataChangedEvent is raised.
                    LogManager.logDebug("Cannot throw addedorchangedevent for unknown type " & addedOrChangedObject.GetType.Name, True, Nothing)
                    Exit Sub
            End Select
            ' Replaces the entry with the same ID by the new object and appends it at the end.
            ' Example: IDs 3, 7, 9 plus a changed object with ID 7 gives 3, 9, 7. A new ID is
            ' simply appended.
            If Not IsNothing(dataListToPlaceOrChange) Then
                Dim oldObject = dataListToPlaceOrChange.Find(Function(x) x.ID = addedOrChangedObject.ID)
                If Not IsNothing(oldObject) Then
                    dataListToPlaceOrChange.Remove(oldObject)
                End If
                dataListToPlaceOrChange.Add(addedOrChangedObject)
            End If
            RaiseEvent DataChangedEvent(addedOrChangedObject)
        End If
    End Sub
    
    ''' <summary>
    ''' The periodic check runs only while at least one module tab other than the main tab is
    ''' visible. It is re-evaluated after each module open or close.
    ''' </summary>
    Private Sub startOrStopDBCheckTimer() 
        Dim startDBCheckTimer = False
        For Each moduleInstance As TabItem In tbControlMain.Items
            If Not tabMain.Name = moduleInstance.Name AndAlso moduleInstance.IsVisible Then
                startDBCheckTimer = True
                Exit For
            End If
        Next
        If IsNothing(_dbCheckTimer) Then
            ' The interval is configured in seconds and read only here, at creation. Example:
            ' DatabaseCheckInterval 30 gives 30000 ms, and later config changes do not alter it.
            _dbCheckTimer = New System.Timers.Timer() With {
                .Interval = BrisaTec.Configs.BrisaTecConfig.DatabaseCheckInterval * 1000
            }
            AddHandler _dbCheckTimer.Elapsed, AddressOf handleDBCheckTimerElapsed
        End If
        ' Setting Enabled to True already starts a System.Timers.Timer, so the Start call has no
        ' further effect.
        If startDBCheckTimer AndAlso Not _dbCheckTimer.Enabled Then
            _dbCheckTimer.Enabled = True
            _dbCheckTimer.Start()
        End If
        If Not startDBCheckTimer Then
            _dbCheckTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Relays each timer tick as the shared DatabasePeriodicCheck event, on the timer's thread.
    ''' </summary>
    Private Sub handleDBCheckTimerElapsed()
        RaiseEvent DatabasePeriodicCheck()
    End Sub

    ''' <summary>
    ''' Runs on a Task started by ConfigInitialized. It opens the database, initialises the ACL only
    ''' once per namespace, sets the loaded flag before raising DatabaseLoaded so handlers already
    ''' see it as true, then raises the event.
    ''' </summary>
    Private Sub LoadACLAndDatabaseThread()
        DataBase = DataBaseManager.DataBase(RootNameSpace)

        If Not ACLManager.isACLInitialized(RootNameSpace) Then
            ACLManager.InitializeACL(RootNameSpace)
        End If

        isDorberaDatabaseLoaded = True

        RaiseEvent DatabaseLoaded()
    End Sub


    ''' <summary>
    ''' Prüft Benutzer.
    ''' Datenbank verbinden.
    ''' </summary>
    Private Sub UpdateProgressCompleted()
        ' The updater may report completion on its own thread. In that case the caller sleeps 100
        ' ms, then runs InitBase synchronously on the UI thread with Invoke.
        If Not Me.Dispatcher.CheckAccess Then
            Try
                System.Threading.Thread.Sleep(100)
                Me.Dispatcher.Invoke(New WrongThreadDelegate(AddressOf InitBase), System.Windows.Threading.DispatcherPriority.Normal)
            Catch ex As ThreadInterruptedException
            End Try
        Else
            InitBase()
        End If
    End Sub

    ''' <summary>
    ''' Same marshalling pattern as UpdateProgressCompleted: it re-enters itself on the UI thread
    ''' and then shows the update button.
    ''' </summary>
    Private Sub UpdateAvailable()
        If Not Me.Dispatcher.CheckAccess Then
            Try
                System.Threading.Thread.Sleep(100)
                Me.Dispatcher.Invoke(New WrongThreadDelegate(AddressOf UpdateAvailable), System.Windows.Threading.DispatcherPriority.Normal)
            Catch ex As ThreadInterruptedException
            End Try
        Else
            btnUpdate.Visibility = System.Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Runs once per window. It shows the loading state, waits for or handles config
    ''' initialisation, subscribes to progress, log and request events, and validates the connection
    ''' settings before the database is loaded in the background.
    ''' </summary>
    Private Sub InitBase()
        Try
            'Konfiguration aktuallsieren.
            progressBarGlobal.Visibility = System.Windows.Visibility.Visible
            statusBar.Text = My.Resources.Messages_Loading_Database()
            infoBar.Content = ""

            ' If the config for the root namespace is already initialised, ConfigInitialized runs
            ' now and may start the database task before the handlers below are attached.
            ' Otherwise it runs later, when ConfigManager raises configInitialized.
            If BrisaTec.Configs.ConfigManager.confIsInitialized.ContainsKey(BrisaTec.Configs.BrisaTecConfig.RootNameSpace) AndAlso BrisaTec.Configs.ConfigManager.confIsInitialized.Item(BrisaTec.Configs.BrisaTecConfig.RootNameSpace) Then
                ConfigInitialized(RootNameSpace)
            Else
                AddHandler BrisaTec.Configs.ConfigManager.configInitialized, AddressOf ConfigInitialized
            End If

            AddHandler BrisaTec.DBs.DataBaseManager.progressMessageEvent, AddressOf HandleProgressMessageEvent
            AddHandler LogManager.logEntryOccured, AddressOf HandleInfoMessageEvent
            AddHandler UCTabStock.IncomingRequestUpdate, AddressOf notifyIncomingRequest 
            config = ConfigManager.getConfig(Reflection.Assembly.GetEntryAssembly.EntryPoint.DeclaringType.Namespace)
            ' With a default config, the options dialog opens in first-run mode. Confirming with
            ' at least one connection string relaunches the executable and exits with code 0; any
            ' other outcome exits with code 1.
            If BrisaTecConfig.isDefaultConfig Then
                fOptions = New windowOptions(True)
                If fOptions.ShowDialog = True Then
                    If (BrisaTecConfig.ConnectionString <> "") Or (BrisaTecConfig.WiWaConnectionString <> "") Then
                        Process.Start(Environment.ProcessPath)
                        Environment.Exit(0)
                    Else
                        Environment.Exit(1)
                    End If
                Else
                    Environment.Exit(1)
                End If
            End If
            ' An empty connection string is replaced by a built-in default and saved. The second
            ' connection string then falls back to the first, so neither stays empty after this
            ' block.
            If String.IsNullOrEmpty(BrisaTecConfig.ConnectionString) Then
                BrisaTecConfig.ConnectionString = "Data Source=dbserver.example\SQLEXPRESS;Initial Catalog=BrisaTec;Integrated Security=True"
                ConfigManager.saveConfig(GetType(BrisaTecConfig))
            End If
            If String.IsNullOrEmpty(BrisaTecConfig.WiWaConnectionString) Then
                BrisaTecConfig.WiWaConnectionString = BrisaTecConfig.ConnectionString
                ConfigManager.saveConfig(GetType(BrisaTecConfig))
            End If

            logManager.logDebugToFile = BrisaTecConfig.logDebug

            ' Stops the program with exit code 1 when the connection string is still empty at this
            ' point.
            If String.IsNullOrEmpty(BrisaTecConfig.ConnectionString)
                System.Windows.MessageBox.Show(My.Resources.Messages_Configure_ConnectionString(), My.Resources.Messages_Fail_Start_program(), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                Environment.Exit(1)
            End If
            ' A case-insensitive substring match on the connection string marks a test database.
            ' The button panel is recoloured, the title gets a suffix and the test info text is
            ' shown.
            If BrisaTecConfig.ConnectionString.ToUpper.Contains("BrisaTecTest".ToUpper) Then
                Dim convert = New BrushConverter()
                panelButtons.Background = convert.ConvertFrom("#FFFFC354")
                Title &= " - ++++++ TEST-DATENBANK ++++++"
                tbInfoTestDB.Visibility = Visibility.Visible
            End If
            adaptButtons()

        Catch ex As Exception
            LogManager.logFatalError(ex, "Could not initialize Main Window: ", True)
        End Try
    End Sub

    ''' <summary>
    ''' Enables each tagged Button in the panel only if its Tag is listed in the user's
    ''' modulesEnabled. Untagged buttons and other children are left alone. With no active user
    ''' nothing changes, and an inactive user is logged.
    ''' </summary>
    Private Sub adaptButtons()
        If Me.IsInitialized AndAlso Not IsNothing(panelButtons) AndAlso Not IsNothing(currentUser) Then
            For Each bn In panelButtons.Children
                If TypeOf bn Is Button Then
                    If Not String.IsNullOrEmpty(bn.Tag) Then
                        DirectCast(bn, Button).IsEnabled = currentUser.modulesEnabled.Contains(bn.Tag)
                    End If
                End If
            Next
        ElseIf currentUserInactive Then
            LogManager.logInfo("Aktueller Benutzer ist deaktiviert!", True, False)
        End If
    End Sub

    ''' <summary>
    ''' May be raised on the background task, so it re-queues itself with BeginInvoke. It hides the
    ''' loading state, aborts with a logged error if the database is not reachable, and otherwise
    ''' preloads the stock location and article lists.
    ''' </summary>
    Private Sub handleDatabaseLoaded() Handles Me.DatabaseLoaded
        If Not Me.Dispatcher.CheckAccess Then
            Try
                Me.Dispatcher.BeginInvoke(New WrongThreadDelegate(AddressOf handleDatabaseLoaded))
            Catch ex As ThreadInterruptedException
            End Try
        Else
            isDorberaDatabaseLoaded = True
            progressBarGlobal.Visibility = System.Windows.Visibility.Collapsed
            statusBar.Text = ""

            If Not DataBaseManager.IsDataBaseOnline(config.connectionString) Then
                LogManager.logError(Nothing, My.Resources.Messages_Database_Error(), True, False)
                Exit Sub
            End If
            AlraVex.getStockLocationList(False, False)
            AlraVex.getArticleList(False)
        End If
    End Sub

    ''' <summary>
    ''' Reacts only to the entry namespace and unsubscribes itself, so it runs once per window. If
    ''' the config is not default, a connection string starts the background load. An empty one,
    ''' with no options window opened yet, shows an error and the options dialog, and cancelling
    ''' that dialog exits with code 1.
    ''' </summary>
    Private Sub ConfigInitialized(initializedRootNamespace As String)
        If initializedRootNamespace = [Assembly].GetEntryAssembly.EntryPoint.DeclaringType.Namespace Then
            RemoveHandler BrisaTec.Configs.ConfigManager.configInitialized, AddressOf ConfigInitialized
            If String.IsNullOrEmpty(BrisaTecConfig.WiWaConnectionString) Then BrisaTecConfig.WiWaConnectionString = BrisaTecConfig.ConnectionString
            config = ConfigManager.getConfig(Reflection.Assembly.GetEntryAssembly.EntryPoint.DeclaringType.Namespace)
            adaptButtons()
            If config.IisDefaultConfig = False Then
                If BrisaTecConfig.ConnectionString <> "" Then
                    Task.Factory.StartNew(AddressOf LoadACLAndDatabaseThread)
                Else
                    If (IsNothing(fOptions)) Then
                        MessageBox.Show(My.Resources.Messages_No_Database_Conifigured, My.Resources.Messages_Configuration_Faulty, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                        fOptions = New windowOptions(False)
                        If fOptions.ShowDialog() = False Then
                            Environment.Exit(1)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Beenden des Programms
    ''' </summary>
    Private Sub exitApplication()
        ' Ends the process immediately with code 0. The Closing handler is not run, so no cleanup
        ' or log-off happens on this path.
        Environment.Exit(0)
    End Sub

#Region " Einstellungen "
    ''' <summary>
    ''' Opens the options dialog modally, then re-applies button permissions for the current user.
    ''' </summary>
    Private Sub openOptionsWindow()
        fOptions = New windowOptions(False)
        fOptions.ShowDialog()
        adaptButtons()
    End Sub
#End Region

#Region " Eigene Artikel importieren "

    ''' <summary>
    ''' The window is disabled for the duration of the import. The Finally block re-enables it even
    ''' when the import throws.
    ''' </summary>
    Private Sub doArticleImport()
        If (ExcelImport.checkImportExcelFile) Then
            Try
                Me.IsEnabled = False
                ExcelImport.startImportArticleData()
            Catch ex As Exception
                LogManager.logError(ex, "Der Artikelimport ist fehlgeschlagen.", True, False)
            Finally
                Me.IsEnabled = True
            End Try
        End If
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Hier werden alle Infomeldungen abgefangen, die zur Anzeige stehen
    ''' </summary>
    Public Sub HandleInfoMessageEvent(ByVal message As String, ByVal messageType As LogManager.Logtype)
        ' Messages are ignored until the constructor has loaded the blinking storyboard. Off the
        ' UI thread, the method re-queues itself with BeginInvoke.
        If Not IsNothing(blinkingStoryBoard) Then
            If Not Me.Dispatcher.CheckAccess Then
                Try
                    Me.Dispatcher.BeginInvoke(New handleInfoMessageEventDelegate(AddressOf HandleInfoMessageEvent), message, messageType)
                Catch ex As ThreadInterruptedException
                End Try
            Else
                If Not IsNothing(messageType) Then
                    Select Case messageType
                        Case LogManager.Logtype.INFO
                            infoBar.Background = System.Windows.Media.Brushes.LightGreen
                            infoBar.Content = message
                        ' Minor info changes only the text and foreground, so the background from
                        ' the previous message stays.
                        Case LogManager.Logtype.INFO_MINOR
                            infoBar.Content = message
                            infoBar.Foreground = System.Windows.Media.Brushes.Black
                        Case LogManager.Logtype.WARNING
                            infoBar.Background = System.Windows.Media.Brushes.Orange
                            infoBar.Content = message
                            infoBar.BeginStoryboard(blinkingStoryBoard)
                        Case LogManager.Logtype.ERR
                            infoBar.Content = message
                            infoBar.Background = System.Windows.Media.Brushes.Red
                            infoBar.Foreground = System.Windows.Media.Brushes.Yellow
                            infoBar.BeginStoryboard(blinkingStoryBoard)
                        ' Any other log type leaves the bar unchanged and does not restart the
                        ' clear timer.
                        Case Else
                            Exit Sub
                    End Select
                End If
                ' Stop followed by Start restarts the full 10 s countdown. The bar is therefore
                ' cleared 10 s after the last message, not after the first.
                Try
                    tmeClearInfoBar.AutoReset = False
                    tmeClearInfoBar.Stop()
                    tmeClearInfoBar.Start()
                Catch ex As System.Threading.ThreadAbortException
                End Try
            End If
        End If
    End Sub


    ''' <summary>
    ''' Registered only when no debugger is attached. ExceptionObject is used late-bound to append
    ''' the inner exception's message and stack trace, then the process exits with code 1.
    ''' </summary>
    Private Shared Sub UnhandledExceptionHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        LogManager.logFatalError(e.ExceptionObject, "Global Exception occured:" &
                                 If(IsNothing(e.ExceptionObject.InnerException), "", e.ExceptionObject.InnerException.message) &
                                 If(IsNothing(e.ExceptionObject.InnerException) OrElse IsNothing(e.ExceptionObject.InnerException.stacktrace), "", e.ExceptionObject.InnerException.stacktrace), True)
        Environment.Exit(1)
    End Sub

    ''' <summary>
    ''' Progress events can come from database work on other threads, so the method re-queues itself
    ''' with BeginInvoke. Each message restarts the 5 s status-bar clear timer.
    ''' </summary>
    Public Sub HandleProgressMessageEvent(ByRef msg As DataBaseManager.ProgressMessage)
        If Not Me.Dispatcher.CheckAccess Then
            Try
                Me.Dispatcher.BeginInvoke(New handleProgressMessageEventDelegate(AddressOf HandleProgressMessageEvent), msg)
            Catch ex As ThreadInterruptedException

            End Try
        Else
            statusBar.Text = msg.message
            tmeClearStatusBar.AutoReset = False
            tmeClearStatusBar.Stop()
            tmeClearStatusBar.Start()

            ' A negative current value leaves the bar untouched, and a negative total resets it to
            ' 0 of 0. Example: current 3, total 10 gives a determinate bar at 3 of 10. Current 10,
            ' total 10 sets the value to 10 and switches the bar to indeterminate.
            If msg.current >= 0 Then
                If msg.current >= 0 AndAlso msg.total >= 0 Then
                    If msg.current < msg.total Then
                        progressBarGlobal.IsIndeterminate = False
                        If progressBarGlobal.Maximum <> msg.total Then
                            progressBarGlobal.Maximum = msg.total
                        End If
                        progressBarGlobal.Value = msg.current
                    Else
                        progressBarGlobal.Value = msg.total
                        progressBarGlobal.IsIndeterminate = True
                    End If
                Else
                    progressBarGlobal.Value = 0
                    progressBarGlobal.Maximum = 0
                End If
            End If
        End If
    End Sub

#Region " Inventoryexport "
    ''' <summary>
    ''' Opens the inventory list module first, by simulating its button click, when it is not open
    ''' or not visible. If the module still cannot be found afterwards, for example because the user
    ''' lacks the right, a message box is shown and an error is logged.
    ''' </summary>
    Private Sub exportInventoryList(ByVal onlyLotNumberArticles As Boolean)
        Try
            If Not openModules.ContainsKey(SoftwareModule.InventoryList.ToString()) OrElse (Not IsNothing(openModules(SoftwareModule.InventoryList.ToString())) AndAlso Not openModules(SoftwareModule.InventoryList.ToString()).IsVisible) Then
                btnOpenModule_Click(btnModuleInventoryList, Nothing)


            End If
            If openModules.ContainsKey(SoftwareModule.InventoryList.ToString()) Then
                Dim inventoryModule = openModules(SoftwareModule.InventoryList.ToString())
                If TypeOf inventoryModule Is UCTabInventoryList Then
                    Dim uctab_InventoryList As UCTabInventoryList
                    uctab_InventoryList = inventoryModule
                    uctab_InventoryList.exportInventoryListToCSV(onlyLotNumberArticles)
                    Return
                End If
            End If
            MsgBox("Die Bestandsliste ist nicht geöffnet!")
            LogManager.logError(Nothing, "Failed exporting Inventorylist", True, False)
        Catch ex As Exception
            LogManager.logError(ex, "Failed exporting Inventorylist", True, False)
        End Try
    End Sub
#End Region

#Region " Benachrichtigung bei eingehender Anfrage "
    ''' <summary>
    ''' Raised by the Stock module, possibly off the UI thread, so it re-queues itself with
    ''' BeginInvoke. The header is updated only while the Stock tab is visible.
    ''' </summary>
    Private Sub notifyIncomingRequest(ByVal incomingRequests As List(Of BrisaTec.Request))
        If Not Me.Dispatcher.CheckAccess Then
            Try
                Me.Dispatcher.BeginInvoke(New WrongThreadDelegateRequestParam(AddressOf notifyIncomingRequest), incomingRequests)
            Catch ex As ThreadInterruptedException
            End Try
        Else
            Try
                If Not IsNothing(tabStock) AndAlso tabStock.IsVisible Then
                    If Not IsNothing(incomingRequests) AndAlso incomingRequests.Count > 0 Then
                        tabHeaderStockBlinkImage.Visibility = System.Windows.Visibility.Visible
                        tabHeaderStockDefaultImage.Visibility = System.Windows.Visibility.Hidden
                        tabHeaderStockBlinkImage.BeginStoryboard(storyBoardIconBlinking)

                        spHeaderStockIncomingRequest.Visibility = System.Windows.Visibility.Visible
                        ' The header shows the request count in brackets, and the tooltip repeats
                        ' it.
                        tabHeaderStockTextCount.Text = " (" & incomingRequests.Count & ")"
                        tabHeaderStockText.ToolTip = incomingRequests.Count & " Anfragen "


                        ' Requests are checked in descending ID order. The sound starts for the
                        ' first one whose requestID exceeds the stored maximum, whose creator
                        ' string does not start with this machine's name, and only while sounds
                        ' are enabled. Example: with a stored maximum of 5 and a foreign request
                        ' 7, the sound plays once and 7 is stored, so the same list passed again
                        ' stays silent.
                        For Each requestItem As Request In incomingRequests.OrderByDescending(Function(x) x.ID).ToList
                            If requestItem.requestID > highestIDNaggingSoundPlayed AndAlso Not requestItem.createdByString.StartsWith(System.Environment.MachineName) AndAlso BrisaTec.Configs.BrisaTecConfig.PlaySound Then
                                If requestItem.requestID > highestIDNaggingSoundPlayed Then
                                    highestIDNaggingSoundPlayed = requestItem.requestID
                                End If
                                ' The sound loop blocks for about seven seconds, so it runs on a
                                ' Task instead of the UI thread.
                                Task.Factory.StartNew(AddressOf naggingSounds)
                                Exit For
                            End If
                        Next
                    Else
                        ' No requests: the default icon is restored and the counter is hidden.
                        tabHeaderStockBlinkImage.Visibility = System.Windows.Visibility.Hidden
                        tabHeaderStockDefaultImage.Visibility = System.Windows.Visibility.Visible
                        spHeaderStockIncomingRequest.Visibility = System.Windows.Visibility.Hidden

                    End If
                End If                
            Catch ex As Exception
                LogManager.logDebug("Failed in displaying an incoming request in tab header: " & ex.Message, True, Nothing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Plays the exclamation sound 7 times (0 to 6 inclusive), 1 s apart.
    ''' </summary>
    Private Sub naggingSounds()
        For i As Integer = 0 To 6
            System.Media.SystemSounds.Exclamation.Play()
            System.Threading.Thread.Sleep(1000)
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Runs only when the Stock module is open. With an open request the user is asked first, and
    ''' Cancel sets CancelEventArgs.Cancel to keep the window open. Otherwise the Stock module is
    ''' cleaned up and the database log-off runs. Without an open Stock module there is no cleanup
    ''' or log-off here.
    ''' </summary>
    Private Sub Me_Closing(sender As Object, e As System.EventArgs) Handles Me.Closing
        If Not IsNothing(ucStockModule) Then
            If ucStockModule.hasOpenRequest Then
                If MsgBox("Es sind ist noch eine Anfrage offen, wenn Sie das Programm beenden, wird die Anfrage abgebrochen", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                    If TypeOf (e) Is CancelEventArgs Then
                        DirectCast(e, CancelEventArgs).Cancel = True
                        Exit Sub
                    End If
                End If
            End If

            Try
                ucStockModule.cleanup()
                DataBaseManager.LogOffFromDB()
            Catch ex As Exception
                LogManager.logError(ex, "Could not close correctly.", True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only forwards to the base implementation.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)
    End Sub

#Region " Loglist "

    ''' <summary>
    ''' Clicking the info bar opens the log view.
    ''' </summary>
    Private Sub openApplicationLog() Handles infoBar.MouseLeftButtonUp
        LogManager.showLogUI()
    End Sub
#End Region

    ''' <summary>
    ''' Delegate types matching the handler signatures, used to re-queue handlers on the dispatcher
    ''' with their arguments.
    ''' </summary>
    Private Delegate Sub handleProgressMessageEventDelegate(ByRef msg As DataBaseManager.ProgressMessage)
    Private Delegate Sub handleInfoMessageEventDelegate(ByVal message As String, ByVal messageType As LogManager.Logtype)
    Private Delegate Sub handleObjectManagerEventDelegate(ByVal addedOrChangedObject As BaseClassData)
    Public Delegate Sub WrongThreadDelegate()

    ''' <summary>
    ''' Called off the UI thread, it sleeps 100 ms and then runs synchronously on the UI thread. It
    ''' shows the blink icon at full opacity.
    ''' </summary>
    Private Sub doBlinkStart()
        If Not Me.Dispatcher.CheckAccess Then
            Try
                System.Threading.Thread.Sleep(100)
                Me.Dispatcher.Invoke(New WrongThreadDelegate(AddressOf doBlinkStart), System.Windows.Threading.DispatcherPriority.Normal)
            Catch ex As ThreadInterruptedException
            End Try
        Else
            lblBlinkIcon.Opacity = 1
            lblBlinkIcon.Visibility = System.Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' On the UI thread it blocks for 500 ms before starting the slow-hide animation. When that
    ''' animation completes, hideBlinkStatusIcon hides the icon.
    ''' </summary>
    Private Sub doBlinkStop()
        If Not Me.Dispatcher.CheckAccess Then
            Try
                System.Threading.Thread.Sleep(100)
                Me.Dispatcher.Invoke(New WrongThreadDelegate(AddressOf doBlinkStop), System.Windows.Threading.DispatcherPriority.Normal)
            Catch ex As ThreadInterruptedException
            End Try
        Else
            Thread.Sleep(500)
            lblBlinkIcon.BeginStoryboard(storyBoardSlowHide)
        End If
    End Sub

    ''' <summary>
    ''' Called when the window loads and when the slow-hide animation completes. Off the UI thread,
    ''' it waits 500 ms before marshalling.
    ''' </summary>
    Private Sub hideBlinkStatusIcon()
        If Not Me.Dispatcher.CheckAccess Then
            Try
                System.Threading.Thread.Sleep(500)
                Me.Dispatcher.Invoke(New WrongThreadDelegate(AddressOf hideBlinkStatusIcon), System.Windows.Threading.DispatcherPriority.Normal)
            Catch ex As ThreadInterruptedException
            End Try
        Else
            lblBlinkIcon.Visibility = System.Windows.Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Runs when the icon-blink animation completes. It leaves the blink image fully visible in
    ''' place of the default image.
    ''' </summary>
    Private Sub showIncomingRequestIcon()
        If Not Me.Dispatcher.CheckAccess Then
            Try
                System.Threading.Thread.Sleep(500)
                Me.Dispatcher.Invoke(New WrongThreadDelegate(AddressOf showIncomingRequestIcon), System.Windows.Threading.DispatcherPriority.Normal)
            Catch ex As ThreadInterruptedException
            End Try
        Else
            tabHeaderStockBlinkImage.Visibility = System.Windows.Visibility.Visible
            tabHeaderStockBlinkImage.Opacity = 1
            tabHeaderStockDefaultImage.Visibility = System.Windows.Visibility.Hidden
        End If
    End Sub


    ''' <summary>
    ''' Leert die Infobar nach x Sekunden
    ''' </summary>
    Private Sub ClearInfoBar() Handles tmeClearInfoBar.Elapsed
        ' The timer is stopped before marshalling. It is stopped once more when the method
        ' re-enters on the UI thread.
        tmeClearInfoBar.Stop()
        If Not Me.Dispatcher.CheckAccess Then
            Try
                System.Threading.Thread.Sleep(500)
                Me.Dispatcher.Invoke(New WrongThreadDelegate(AddressOf ClearInfoBar), System.Windows.Threading.DispatcherPriority.Normal)
            Catch ex As ThreadInterruptedException
            End Try
        Else
            ' Clears the info bar by filling it with spaces and resetting both colours.
            infoBar.Content = "                                                        "
            infoBar.Foreground = System.Windows.Media.Brushes.Black
            infoBar.Background = Nothing
        End If
    End Sub

    Private Sub ClearStatusBar() Handles tmeClearStatusBar.Elapsed
        ' Besides clearing the text, it hides the progress bar that InitBase made visible.
        tmeClearStatusBar.Stop()
        If Not Me.Dispatcher.CheckAccess Then
            Try
                System.Threading.Thread.Sleep(100)
                Me.Dispatcher.Invoke(New WrongThreadDelegate(AddressOf ClearStatusBar), System.Windows.Threading.DispatcherPriority.Normal)
            Catch ex As ThreadInterruptedException
            End Try
        Else
            statusBar.Text = ""
            progressBarGlobal.Visibility = System.Windows.Visibility.Collapsed
        End If
    End Sub

#Region " Control "

    Private Sub frmMain_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' The blink icon starts hidden until doBlinkStart shows it.
        hideBlinkStatusIcon()
    End Sub

    ''' <summary>
    ''' A module opens only for an active user, a Tag present in modules, and a Tag listed in the
    ''' user's modulesEnabled. Every TabItem with that Tag is shown and selected.
    ''' </summary>
    Private Sub btnOpenModule_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If currentUserInactive Then
            LogManager.logInfo("Aktueller Benutzer ist deaktiviert!", True, False)
            Return
        End If
        If Not IsNothing(sender) AndAlso TypeOf (sender) Is Button AndAlso Not String.IsNullOrEmpty(sender.Tag) Then
            Try
                If modules.Keys.Contains(sender.Tag) Then
                    If (currentUser.modulesEnabled.Contains(sender.Tag)) Then
                        For Each moduleInstance As TabItem In tbControlMain.Items
                            If moduleInstance.Tag = sender.Tag Then
                                moduleInstance.Visibility = System.Windows.Visibility.Visible
                                moduleInstance.IsSelected = True
                                ' Only an empty tab is filled: an instance is reused from
                                ' openModules or created through the parameterless constructor and
                                ' stored there. After that the DB check timer is re-evaluated. A
                                ' tab that already has content is just shown and selected again.
                                If IsNothing(moduleInstance.Content) Then
                                    If Not openModules.ContainsKey(sender.tag) OrElse IsNothing(openModules(sender.Tag)) Then
                                        Dim objectType As Type = modules(sender.Tag)
                                        If Not IsNothing(objectType) Then
                                            Dim moduleObject As Object
                                            moduleObject = objectType.GetConstructor(New Type() {}).Invoke(New Object() {})
                                            moduleInstance.Content = moduleObject
                                            If openModules.ContainsKey(sender.Tag) Then
                                                openModules(sender.Tag) = moduleObject
                                            Else
                                                openModules.Add(sender.Tag, moduleObject)
                                            End If
                                        End If
                                    End If
                                    moduleInstance.Content = openModules(sender.tag)
                                    startOrStopDBCheckTimer()
                                End If
                            End If
                        Next
                    Else
                        LogManager.logError(Nothing, "Zugriff für Benutzer " & currentUser.fullName & " auf Modul " & sender.Tag & " nicht genehmigt.", True, False)
                    End If
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Failed to open module " & sender.Tag, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Collapses each tab with the button's Tag and detaches its content. Both the content's type
    ''' name and the Tag are removed from openModules; Dictionary.Remove ignores missing keys.
    ''' Example: Tag "Stock" with a UCTabStock removes the keys "UCTabStock" and "Stock".
    ''' </summary>
    Private Sub btnCloseModule_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If TypeOf (sender) Is Button AndAlso Not String.IsNullOrEmpty(sender.Tag) Then
            Dim moduleType As String = ""
            For Each moduleInstance As TabItem In tbControlMain.Items
                If moduleInstance.Tag = sender.Tag Then
                    moduleInstance.Visibility = System.Windows.Visibility.Collapsed
                    If Not IsNothing(moduleInstance.Content) Then
                        moduleType = moduleInstance.Content.GetType().Name()
                        moduleInstance.Content = Nothing
                    End If
                End If
            Next
            ' The main tab is selected because the closed tab is now collapsed. The timer check
            ' runs afterwards, so it stops when no module tab remains visible.
            tabMain.IsSelected = True
            If openModules.ContainsKey(moduleType) OrElse openModules.ContainsKey(sender.Tag) Then
                openModules.Remove(moduleType)
                openModules.Remove(sender.Tag)
            End If
            startOrStopDBCheckTimer()
        End If
    End Sub
#End Region

#Region " Sprachen / Update "

    ''' <summary>
    ''' The button's Tag is passed to Application.ChangeUICulture as the culture. If the Stock
    ''' module has an open request, the user must confirm first, and any answer other than Cancel
    ''' proceeds. openModules is cleared before the change.
    ''' </summary>
    Private Sub switchLanguage(source As Object, e As EventArgs)
        If Not IsNothing(source) AndAlso TypeOf (source) Is Button AndAlso Not String.IsNullOrEmpty(DirectCast(source, Button).Tag) Then
            If IsNothing(ucStockModule) OrElse Not ucStockModule.hasOpenRequest OrElse MsgBox("Es sind noch Anfragen offen, Programm trotzdem neustarten?", MsgBoxStyle.OkCancel) <> MsgBoxResult.Cancel Then

                openModules.Clear()
                Application.ChangeUICulture(TryCast(source, Button).Tag)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Depending on the updater setting, the download URL opens in the shell or the update
    ''' downloads directly. UseShellExecute is needed to open a URL through Process.Start on .NET
    ''' Core and later.
    ''' </summary>
    Private Sub btnUpdate_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            If AutoUpdater.OpenDownloadPage Then
                System.Diagnostics.Process.Start(New ProcessStartInfo(AutoUpdater.DownloadURL) With {.UseShellExecute = True})
            Else
                AutoUpdater.DownloadUpdate()
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to download update", True, False)
        End Try

    End Sub

#End Region
    
    ''' <summary>
    ''' Exports only articles with lot numbers.
    ''' </summary>
    Private Sub menuItemExportInventoryLotNumber_Click(sender As Object, e As RoutedEventArgs) Handles menuItemExportInventoryLotNumber.Click
        exportInventoryList(True)
    End Sub

    ''' <summary>
    ''' Exports with the lot-number-only flag set to False.
    ''' </summary>
    Private Sub menuItemExportInventoryNonLotNumber_Click(sender As Object, e As RoutedEventArgs) Handles menuItemExportInventoryNonLotNumber.Click
        exportInventoryList(False)
    End Sub

    

    ''' <summary>
    ''' Refreshes the selected tab only when its content implements IModule, by calling
    ''' triggerActualizeData on it.
    ''' </summary>
    Private Sub btnClickActualizeData()
        If Not IsNothing(tbControlMain) AndAlso Not IsNothing(tbControlMain.SelectedItem) AndAlso TypeOf (tbControlMain.SelectedItem) Is TabItem Then
            Dim currentTab As TabItem = tbControlMain.SelectedItem
            If GetType(IModule).IsAssignableFrom(currentTab.Content.GetType) Then
                DirectCast(currentTab.Content, IModule).triggerActualizeData()
            End If
        End If
    End Sub

End Class
