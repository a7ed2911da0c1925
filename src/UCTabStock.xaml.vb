' A WPF user control that lists stock requests from the database and guides the user through them
' in three modes: idle with the list of open requests, an incoming request offered for acceptance,
' and a pending request being processed. The host's periodic-check event, Loaded,
' triggerActualizeData and object-manager change events all lead into
' periodicCheckDatabaseForRequests, which rebuilds activeRequests and refreshes the grids. The
' current request is held in baseRequest; setting it reloads the record by requestID and redraws
' the process grid. Setting OperationMode swaps the visible grid and raises IncomingRequestUpdate.
' Accepting, completing and cancelling move a request between states through Request methods and
' then return the control to Idle.
Imports BrisaTec.frmMain
Imports System.Threading
Imports System.Globalization
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class UCTabStock
    Implements IModule
    ''' <summary>
    ''' True until the constructor finishes; while it is set, database checks and object-manager
    ''' events are ignored, and Loaded forces Idle mode.
    ''' </summary>
    Private isInit As Boolean = True
    ''' <summary>
    ''' Cleared on the first pass through the list-rebuild branch of
    ''' periodicCheckDatabaseForRequests, so only that pass looks for an unfinished in-progress
    ''' request to resume.
    ''' </summary>
    Private firstCheck As Boolean = True
    ''' <summary>
    ''' Ensures Loaded starts the database check once, even though WPF can raise Loaded again for
    ''' the same control.
    ''' </summary>
    Private initialCheckDone As Boolean = False

    ''' <summary>
    ''' Root namespace passed to the object lookups and to ACLManager.getCurrentUser.
    ''' </summary>
    Protected RNS As String = Configs.BrisaTecConfig.RootNameSpace
    ''' <summary>
    ''' Request IDs in this list are skipped by handleRequestAdded.
    ''' </summary>
    Private ignoreList As New List(Of Integer)
    ''' <summary>
    ''' Backing field for isCheckingDatabase, which guards periodicCheckDatabaseForRequests against
    ''' overlapping runs.
    ''' </summary>
    Private _isCheckingDatabase As Boolean = False

    ''' <summary>
    ''' Shared events, so subscribers hear about polling from every instance of the control; raised
    ''' by the isCheckingDatabase setter.
    ''' </summary>
    Public Shared Event EventPollDatabaseStart()

    Public Shared Event EventPollDatabaseStop()

    ''' <summary>
    ''' Raised on every OperationMode assignment: with activeRequests in Idle and IncomingRequest
    ''' mode, and with Nothing in PendingRequest mode.
    ''' </summary>
    Public Shared Event IncomingRequestUpdate(activeRequests As List(Of Request))

    ''' <summary>
    ''' Change callback of requestProperty. It acts only when the private baseRequest is already
    ''' set, and then republishes that request rather than the new property value.
    ''' </summary>
    Private Shared Sub onRequestPropertyChanged(d As System.Windows.DependencyObject, e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim uc = TryCast(d, UCTabStock)
        If Not IsNothing(uc.baseRequest) Then
            uc.doStuffonRequestIDPropertyChanged()
        End If
    End Sub
    ''' <summary>
    ''' Makes the current request the DataContext of the whole control and raises
    ''' requestIDPropertyChanged with it.
    ''' </summary>
    Public Sub doStuffonRequestIDPropertyChanged()
        DataContext = baseRequest
        RaiseEvent requestIDPropertyChanged(baseRequest)
    End Sub

    ''' <summary>
    ''' Dependency property registered under the name "baseRequest" with a nullable integer value,
    ''' two-way binding by default and onRequestPropertyChanged as callback. WPF stores its value in
    ''' the property system, separately from the _baseRequest field.
    ''' </summary>
    Public Shared ReadOnly requestProperty As DependencyProperty = DependencyProperty.Register(
  "baseRequest",
  GetType(Nullable(Of Integer)),
  GetType(UCTabStock),
  New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf onRequestPropertyChanged)))
    Public Event requestIDPropertyChanged(ByVal newrequest As Request)
    Private _baseRequest As Request
    ''' <summary>
    ''' The setter does nothing only when old and new are both set and Equal. Otherwise a
    ''' non-Nothing value is looked up again by requestID and the instance found is stored. If the
    ''' lookup finds zero requests or more than one, it throws and _baseRequest stays unchanged. For
    ''' example, two matches throw "2 Requests mit der ID …". Assigning Nothing clears the field. In
    ''' every non-skipped case showCurrentRequest runs afterwards.
    ''' </summary>
    Private Property baseRequest As Request
        Get
            Return _baseRequest
        End Get
        Set(value As Request)
            ' do nothing if new request is the exact same
            If IsNothing(_baseRequest) OrElse IsNothing(value) OrElse Not value.Equals(_baseRequest) Then
                If Not IsNothing(value) Then
                    Dim foundRequests = ObjectCreationManager.getListByFilter("RequestID = " & value.requestID, GetType(Request), RNS).Cast(Of Request)
                    If foundRequests.Count = 1 Then
                        _baseRequest = foundRequests.First
                    Else
                        Throw New Exception(foundRequests.Count & " Requests mit der ID " & value.requestID & " gefunden.")
                    End If
                Else
                    _baseRequest = value
                End If
                showCurrentRequest()
            End If
        End Set
    End Property
    ''' <summary>
    ''' True only when a current request exists and its state is InProgress.
    ''' </summary>
    Public ReadOnly Property hasOpenRequest As Boolean
        Get
            Return Not IsNothing(baseRequest) AndAlso baseRequest.stateEnum = Request.RequestState.InProgress
        End Get
    End Property

    Public Enum UIMode
        Idle
        IncomingRequest
        PendingRequest
    End Enum

    Private _operationMode As UIMode
    ''' <summary>
    ''' Every assignment reruns the whole setter, even for the same mode. It stores the mode, picks
    ''' the matching grid, raises IncomingRequestUpdate and shows the grid through switchToUI.
    ''' refreshRequestList relies on this to republish the list.
    ''' </summary>
    Public Property OperationMode As UIMode
        Get
            Return _operationMode
        End Get
        Set(value As UIMode)
            _operationMode = value
            Dim visibleGrid = gridNoRequests
            Select Case _operationMode
                Case UIMode.Idle
                    visibleGrid = gridNoRequests
                    RaiseEvent IncomingRequestUpdate(activeRequests)
                Case UIMode.IncomingRequest
                    visibleGrid = gridIncomingRequest
                    RaiseEvent IncomingRequestUpdate(activeRequests)
                Case UIMode.PendingRequest
                    visibleGrid = gridProcessRequest
                    RaiseEvent IncomingRequestUpdate(Nothing)
            End Select
            switchToUI(visibleGrid)
        End Set
    End Property
    ''' <summary>
    ''' Sets the thread culture before InitializeComponent, so XAML and later Date and Decimal
    ''' parsing use the configured language. It then subscribes to the host's periodic check and
    ''' object-manager events, binds the open-request grid and leaves init state in Idle mode.
    ''' </summary>
    Public Sub New()
        ' set Culture
        Thread.CurrentThread.CurrentCulture = New CultureInfo(Configs.BrisaTecConfig.LanguageCode)
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(Configs.BrisaTecConfig.LanguageCode)
        ' This call is required by the designer.
        InitializeComponent()

        ' Keeps the request-count text as defined in XAML before anything changes it.
        tbRequestCountDefaultText = tbRequestCount.Text

        ' Hier Code nach InitializeComponent hinzufügen.
        AddHandler frmMain.DatabasePeriodicCheck, AddressOf periodicCheckDatabaseForRequests
        AddHandler DataChangedEvent, AddressOf handleObjectManagerEvent

        ' Filter on CreateTime against a point one day back, formatted as text in day.month.year
        ' hour:minute form.
        Dim daysFilter = "CreateTime > '" & DateTime.Now.AddDays(-1).ToString("dd.MM.yyyy hh:mm") & "'"

        ObjectCreationManager.getListByFilter(daysFilter, GetType(Request), Configs.BrisaTecConfig.RootNameSpace).Cast(Of Request)().ToList()

        ' Bound to the list object current at this moment; periodic checks replace activeRequests
        ' with new lists, so refreshRequestList assigns ItemsSource again.
        dgOpenRequests.ItemsSource = activeRequests
        ' From here on, object-manager events and database checks are processed.
        isInit = False
        OperationMode = UIMode.Idle

    End Sub
    ''' <summary>
    ''' Parameterless delegate used by the refresh methods to re-invoke themselves on the UI thread.
    ''' </summary>
    Private Delegate Sub WrongThreadDelegate()
    ''' <summary>
    ''' When called from another thread, it runs itself synchronously on the dispatcher and swallows
    ''' a ThreadInterruptedException. On the UI thread it selects the request in the open list and
    ''' rebinds the process grid.
    ''' </summary>
    Private Sub showCurrentRequest()
        ' aus anderem thread zugreifen?
        If Not Me.Dispatcher.CheckAccess Then
            Try
                Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, CType(AddressOf showCurrentRequest, WrongThreadDelegate))
            Catch ex As ThreadInterruptedException

            End Try
        Else
            ' Clearing DataContext first makes WPF re-evaluate the process grid's bindings even
            ' when _baseRequest is the same object as before.
            gridProcessRequest.DataContext = Nothing
            dgOpenRequests.SelectedItem = baseRequest
            gridProcessRequest.DataContext = _baseRequest
        End If
    End Sub
    ''' <summary>
    ''' Marshals to the UI thread like showCurrentRequest. It then rebinds the open-request grid to
    ''' the newest list, republishes it and refreshes the history only when the history is on screen
    ''' and expanded.
    ''' </summary>
    Private Sub refreshRequestList()
        ' aus anderem thread zugreifen?
        If Not Me.Dispatcher.CheckAccess Then
            Try
                Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, CType(AddressOf refreshRequestList, WrongThreadDelegate))
            Catch ex As ThreadInterruptedException

            End Try
        Else
            dgOpenRequests.ItemsSource = activeRequests
            ' Reassigning Idle reruns the setter, which raises IncomingRequestUpdate with the new
            ' list and shows the idle grid again.
            If OperationMode = UIMode.Idle Then OperationMode = UIMode.Idle
            If dgRequestHistory.IsVisible AndAlso expRequests.IsVisible AndAlso
                    expRequests.IsExpanded Then refreshRequestHistory()
        End If
    End Sub
    ''' <summary>
    ''' Runs on the UI thread, re-invoking itself synchronously through the dispatcher when called
    ''' from another thread.
    ''' </summary>
    Private Sub refreshRequestHistory()
        ' aus anderem thread zugreifen?
        If Not Me.Dispatcher.CheckAccess Then
            Try
                Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, CType(AddressOf refreshRequestHistory, WrongThreadDelegate))
            Catch ex As ThreadInterruptedException

            End Try
        Else
            ' History is reloaded only while the expander is shown and open, and only if nothing
            ' is loaded yet or AlraVex reports a change.
            If (expRequests.IsVisible AndAlso expRequests.IsExpanded) Then
                If dgRequestHistory.ItemsSource Is Nothing OrElse AlraVex.requestHistoryChanged() Then
                    dgRequestHistory.ItemsSource = AlraVex.getRequestHistory()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Every assignment raises EventPollDatabaseStart for True or EventPollDatabaseStop for False,
    ''' even when the value does not change.
    ''' </summary>
    Public Property isCheckingDatabase As Boolean
        Get
            Return _isCheckingDatabase
        End Get
        Set(value As Boolean)
            _isCheckingDatabase = value
            If _isCheckingDatabase Then
                RaiseEvent EventPollDatabaseStart()
            Else
                RaiseEvent EventPollDatabaseStop()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Skipped during init and while a check is already running, so nested calls, for example from
    ''' acceptRequest or handleRequestAdded, return at once. It reloads the request list through
    ''' AlraVex and lets removeRequest handle the current request if it is no longer open. Under the
    ''' condition below, it rebuilds activeRequests and refreshes the UI. Errors are logged and do
    ''' not propagate.
    ''' </summary>
    Private Sub periodicCheckDatabaseForRequests()
        If Not isInit AndAlso Not isCheckingDatabase Then
            ' Set before the work and cleared in Finally, so an exception cannot leave later
            ' checks blocked.
            isCheckingDatabase = True
            Try
                AlraVex.getRequestList()
                ' Holds the requests that are not open; only an entry with the current request's
                ' ID is passed to removeRequest.
                Dim newRequests = AlraVex.getRequestsNotOpen()
                For Each NewStockrequest In newRequests
                    If Not IsNothing(baseRequest) Then
                        If baseRequest.ID.Equals(NewStockrequest.ID) Then
                            removeRequest(NewStockrequest)
                        End If
                    End If
                Next

                ' The list is rebuilt only when there is no current request, the current request
                ' is still open, or the mode is Idle. Otherwise the displayed list is left as it
                ' was.
                If IsNothing(baseRequest) OrElse
                        baseRequest.isOpen OrElse
                        OperationMode = UIMode.Idle Then
                    activeRequests = AlraVex.getRequestsOpen()
                    ' Drops entries without an ID or no longer open, then sorts by creation time,
                    ' oldest first. For example, a request created at 08:00 comes before one
                    ' created at 09:15.
                    activeRequests = activeRequests.FindAll(Function(x) x.ID.HasValue AndAlso x.isOpen).ToList
                    activeRequests = activeRequests.OrderBy(Function(x) x.createTime).ToList

                    refreshRequestList()

                    ' if this is the first check after start of the appliaction
                    ' ... then check if there is a InProgress Request assigned to this user and host
                    If firstCheck Then
                        firstCheck = False
                        ' Searches the not-open requests for one that is InProgress, last modified
                        ' by the current user and on this machine name.
                        Dim myCurrentOpenRequest = newRequests.Find(Function(x) x.ID.HasValue AndAlso x.isInProgress AndAlso
                                                                    x.modifiedBy.Equals(ACLManager.getCurrentUser(RNS)) AndAlso
                                                                    x.modifiedByHost = Environment.MachineName)
                        If Not IsNothing(myCurrentOpenRequest) Then
                            ' Reopened first, because acceptRequest only proceeds when the
                            ' database row carries the open state ID.
                            myCurrentOpenRequest.reopenRequest()
                            LogManager.logInfo("Nicht beendete Anfrage vom letzten Programmstart gefunden - Anfrage wird wieder geöffnet: " + myCurrentOpenRequest.translatedDocumentName, True, True)
                            acceptRequest(myCurrentOpenRequest)
                        End If
                    End If
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Failed to check Database for new created requests", True, False)
            Finally
                isCheckingDatabase = False
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Starts as an empty list, so Count and Contains work before the first database check.
    ''' </summary>
    Private _activeRequests As New List(Of Request)
    Public Property activeRequests As List(Of Request)
        Get
            Return _activeRequests
        End Get
        Set(value As List(Of Request))
            _activeRequests = value
        End Set
    End Property

    Private tbRequestCountDefaultText As String = ""

    ''' <summary>
    ''' IModule entry point; runs the same guarded database check.
    ''' </summary>
    Public Sub triggerActualizeData() Implements IModule.triggerActualizeData
        periodicCheckDatabaseForRequests()
    End Sub

    ''' <summary>
    ''' Shows the idle grid and hides the next-location button if Loaded arrives during init. The
    ''' first Loaded starts an immediate database check instead of waiting for the host's timer.
    ''' </summary>
    Private Sub UCStock_Loaded(sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If isInit Then
            OperationMode = UIMode.Idle
            btnNextStockLocation.Visibility = System.Windows.Visibility.Hidden
        End If
        If Not initialCheckDone Then
            periodicCheckDatabaseForRequests()
            initialCheckDone = True
        End If
    End Sub

    ''' <summary>
    ''' Ignored during init; only changed objects that are Requests are passed on.
    ''' </summary>
    Private Sub handleObjectManagerEvent(addedOrChangedObject As BaseClassData) Implements IModule.handleObjectManagerEvent
        If isInit Then
            Exit Sub
        End If

        Dim rq = TryCast(addedOrChangedObject, Request)
        If Not IsNothing(rq) Then
            handleRequestAdded(rq)
        End If
    End Sub

    ''' <summary>
    ''' Ignores requests without an ID or on the ignore list. A request that is no longer open goes
    ''' to removeRequest. An open request that is not in the list triggers a full check. It is shown
    ''' directly only if, after that check, the mode is Idle, the request is still missing from the
    ''' list and the list is empty, which happens when the check was skipped or found nothing.
    ''' </summary>
    Private Sub handleRequestAdded(rq As Request)
        If Not rq.ID.HasValue OrElse ignoreList.Contains(rq.ID.Value) Then
            Return
        End If
        If rq.isOpen Then
            If Not activeRequests.Contains(rq) Then
                ' this is a request that is new here
                ' refresh the list of all open requests
                periodicCheckDatabaseForRequests()
            End If
            ' if we are idle AND this request is unknown and no other request is present
            ' show the first request
            If OperationMode = UIMode.Idle AndAlso
                    Not activeRequests.Contains(rq) AndAlso
                activeRequests.Count = 0 Then
                showRequest(rq)
            End If
        Else
            removeRequest(rq)
        End If
    End Sub

    ''' <summary>
    ''' Acts only when rq has the current request's ID. Open leaves it alone. Closed or Cancelled
    ''' clears it and returns to Idle, with a warning for Cancelled. InProgress clears it only when
    ''' another user holds it.
    ''' </summary>
    Private Sub removeRequest(rq As Request)
        If Not IsNothing(baseRequest) AndAlso baseRequest.ID = rq.ID Then
            Select Case rq.stateEnum
                Case Request.RequestState.Open
                Case Request.RequestState.Closed, Request.RequestState.Cancelled
                    If rq.stateEnum = Request.RequestState.Cancelled Then _
                        LogManager.logWarning(rq.currentStateInfo, True)
                    LogManager.logInfo(rq.translatedDocumentName & " wird entfernt da geschlossen/Abgebrochen.", True, False)
                    baseRequest = Nothing
                    OperationMode = UIMode.Idle
                Case Request.RequestState.InProgress
                    ' When the owner is the current user, the request stays current, so the user's
                    ' own in-progress work is not dropped.
                    If rq.usersID <> ACLManager.getCurrentUser(Configs.BrisaTecConfig.RootNameSpace).usersID Then
                        LogManager.logDebug(rq.translatedDocumentName &
                                            " 'In Bearbeitung' wird entfernt, da die Anfrage einem anderen Benutzer bearbeitet wird " &
                                            "(UserID: " & rq.usersID & ") " &
                                            rq.currentStateInfo, True, Nothing)
                        baseRequest = Nothing
                        OperationMode = UIMode.Idle
                    End If
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Only from Idle. The request is set before the mode, because switchToUI reads baseRequest
    ''' when it shows the incoming grid.
    ''' </summary>
    Private Sub showRequest(rq As Request)
        If Not IsNothing(rq) AndAlso OperationMode = UIMode.Idle Then
            baseRequest = rq
            OperationMode = UIMode.IncomingRequest
        End If
    End Sub
    ''' <summary>
    ''' Makes the open grid's selection current and accepts it; an empty selection reaches
    ''' acceptRequest as Nothing and is logged there as "no request selected".
    ''' </summary>
    Private Sub selectRequestAndAccept()
        baseRequest = CType(dgOpenRequests.SelectedItem, Request)
        acceptRequest(baseRequest)
    End Sub
    ''' <summary>
    ''' Accepting needs every step to pass: the database row still has the open state ID, a reload
    ''' with the lock keeps it Open, and Request.acceptRequest returns True. Then the mode becomes
    ''' PendingRequest. Any other outcome logs why, reruns the database check and returns to Idle.
    ''' An exception is only logged and leaves the mode unchanged.
    ''' </summary>
    Private Sub acceptRequest(theRequest As Request)
        Try
            If Not IsNothing(theRequest) Then
                ' The query returns one row holding 1 only while the request is still in the open
                ' state. If another station has taken it meanwhile, no row comes back, rid.Count
                ' is 0 and the method falls through to the failure path.
                Dim rid = ObjectCreationManager.ExecuteCommandAndReturnIDs("SELECT 1 FROM Request WHERE RequestID = " & theRequest.requestID & " AND StateID = " & AlraVex.requestStateOpenID, Configs.BrisaTecConfig.RootNameSpace, System.Data.IsolationLevel.ReadCommitted)
                ' check if Request is still open and unmodified
                If rid.Count = 1 AndAlso rid(0) = 1 Then
                    ' versuche reload aber behalte lock
                    theRequest.reloadDataFromDataBase(True, True)
                    If theRequest.stateEnum = Request.RequestState.Open Then
                        ' Object.Equals copes with a Nothing baseRequest; assigning only on a
                        ' difference avoids another lookup in the setter.
                        If Not Object.Equals(baseRequest, theRequest) Then
                            baseRequest = theRequest
                        End If
                        ' Collapsing the history expander stops refreshRequestHistory from
                        ' reloading while a request is processed.
                        If expRequests.IsExpanded Then expRequests.IsExpanded = False
                        If baseRequest.isOpen AndAlso
                            baseRequest.acceptRequest Then
                            OperationMode = UIMode.PendingRequest
                            Exit Sub
                        End If
                    End If
                End If
            End If

            If Not IsNothing(theRequest) Then
                LogManager.logInfo("Kann " & theRequest.translatedDocumentName & " nicht annehmen, Anfrage nicht mehr geöffnet. " &
                               theRequest.currentStateInfo, True, True)
            Else
                LogManager.logInfo("Kann Anfrage nicht annehmen, keine Anfrage ausgewählt.", True, False)
            End If
            periodicCheckDatabaseForRequests()
            OperationMode = UIMode.Idle
        Catch ex As Exception
            LogManager.logError(ex, If(Not IsNothing(theRequest), theRequest.translatedDocumentName, "") & ": Error accepting Request", True, False)
        End Try
    End Sub
    ''' <summary>
    ''' Works on the history grid's selection, which must have an article. Open or InProgress
    ''' requests are cancelled after an OK in the confirmation box and the list is refreshed. Closed
    ''' and Cancelled requests are only reported.
    ''' </summary>
    Private Sub deleteRequest()
        Try
            Dim selectedRequest As Request = dgRequestHistory.SelectedItem
            If Not IsNothing(selectedRequest) AndAlso Not IsNothing(selectedRequest.article) Then
                Select Case selectedRequest.stateEnum
                    Case Request.RequestState.Open,
                         Request.RequestState.InProgress
                        If MsgBox("Anforderung für " & selectedRequest.article.translatedDocumentName & " löschen?", MsgBoxStyle.OkCancel, selectedRequest.article.translatedDocumentName & " - " & selectedRequest.article.description) = MsgBoxResult.Ok Then
                            selectedRequest.cancelRequest()
                            refreshRequestList()
                        End If
                    Case Request.RequestState.Closed
                        LogManager.logInfo("Anforderung wurde bereits erledigt.", True, False)
                    Case Request.RequestState.Cancelled
                        LogManager.logInfo("Anforderung wurde bereits abgebrochen.", True, False)
                End Select
            Else
                LogManager.logWarning("Keine Anforderung ausgewählt.", True)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error canceling Request", True, False)
        End Try
    End Sub
    ''' <summary>
    ''' Rejecting reloads the request. If it is still Open, adaptIgnoreListButton is called;
    ''' otherwise its current state is logged. In both cases the control returns to Idle and the
    ''' list is refreshed, while baseRequest stays set.
    ''' </summary>
    Private Sub btnDenyIncomingRequest_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnDenyIncomingRequest.Click
        If Not IsNothing(baseRequest) Then
            LogManager.logDebug(baseRequest.translatedDocumentName & " abgelehnt.", True, Nothing)
            baseRequest.reloadDataFromDataBase(True, False)
            If baseRequest.stateEnum = Request.RequestState.Open Then
                adaptIgnoreListButton()
            Else
                LogManager.logInfo(baseRequest.currentStateInfo, True, False)
            End If
            OperationMode = UIMode.Idle
            refreshRequestList()
        End If
    End Sub
    Private Sub adaptIgnoreListButton()

    End Sub

    ''' <summary>
    ''' Discards pending edits and reloads. A request still InProgress is reopened and the control
    ''' goes Idle. If reopening fails, a warning is logged and the mode stays PendingRequest. Any
    ''' other state is logged and the mode becomes Idle.
    ''' </summary>
    Private Sub btnPendingRequestCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnPendingRequestCancel.Click
        If Not IsNothing(baseRequest) Then
            If baseRequest.editMode Then baseRequest.CancelEdit(baseRequest.editedByObject)
            baseRequest.reloadDataFromDataBase(True, False)
            If baseRequest.stateEnum = Request.RequestState.InProgress Then
                If baseRequest.reopenRequest Then
                    adaptIgnoreListButton()
                    OperationMode = UIMode.Idle
                    LogManager.logDebug("Laufende Anfrage " & baseRequest.ID & " abgebrochen und wieder geöffnet.", True, Nothing)
                Else
                    'OK Problem!
                    LogManager.logWarning("Abbrechen von " & baseRequest.translatedDocumentName &
                              " fehlgeschlagen.", True)
                End If
            Else
                LogManager.logInfo(baseRequest.currentStateInfo, True, False)
                OperationMode = UIMode.Idle
            End If
        End If
    End Sub
    ''' <summary>
    ''' Validates the inputs step by step; each failure logs a warning, focuses the field and
    ''' returns, leaving the request current and in edit mode. On success the request is completed,
    ''' cleared and the list rechecked. TryParse writes the parsed number back into
    ''' correctedQuantity.
    ''' </summary>
    Private Sub btnPendingRequestCompleted_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnPendingRequestCompleted.Click
        If Not IsNothing(baseRequest) Then
            If Not baseRequest.editMode Then
                baseRequest.BeginEdit(baseRequest)
            End If
            ' Empty input counts as "0", and parsing uses the thread culture set in the constructor.
            If String.IsNullOrEmpty(txtQuantity.Text) Then txtQuantity.Text = "0"
            ' The numeric check applies only to requests without a stock location; the parse below
            ' repeats it for all requests.
            If IsNothing(baseRequest.stockLocation) Then
                If Not IsNumeric(txtQuantity.Text) Then
                    LogManager.logWarning("Für " & baseRequest.article.articleNo & " muss die Stückzahl als Zahl angegeben werden.", True)
                    txtQuantity.Focus()
                    Exit Sub
                End If
                If Not Decimal.TryParse(txtQuantity.Text, baseRequest.correctedQuantity) Then
                    LogManager.logWarning("Die Stückzahl ist nicht numerisch.", True)
                    txtQuantity.Focus()
                    Exit Sub
                End If
            End If
            ' For lot-number articles, it creates a lot record if none exists and checks the lot
            ' text when the field is enabled. checkIsValidLotNumber returns a non-empty message on
            ' error. It then checks the date text and refuses a lot that has already been booked
            ' out.
            If baseRequest.article.isLotNumberArticle Then

                If IsNothing(baseRequest.articleLotNumber) Then
                    baseRequest.articleLotNumber = New ArticleLotNumber
                    baseRequest.articleLotNumber.BeginEdit(baseRequest)
                End If
                If txtArticleLotNo.IsEnabled AndAlso ArticleLotNumber.checkIsValidLotNumber(txtArticleLotNo.Text) <> "" Then
                    LogManager.logWarning(ArticleLotNumber.checkIsValidLotNumber(txtArticleLotNo.Text), True)
                    txtArticleLotNo.Focus()
                    Exit Sub
                End If
                If Not String.IsNullOrEmpty(txtExpirationDate.Text) AndAlso expirationDateFromText Is Nothing Then
                    LogManager.logWarning(txtExpirationDate.Text & " ist kein gültiges Datum.", True)
                    txtExpirationDate.Focus()
                    Exit Sub
                End If
                ' An outgoing date with year 1950 or later counts as real; for example
                ' Date.MinValue, year 1, passes. The request is then reset, its edits discarded
                ' and cancelled, and the user is told in a message box.
                If Not IsNothing(baseRequest.articleLotNumber.outgoingDate) AndAlso
                    baseRequest.articleLotNumber.outgoingDate.Year >= 1950 Then
                    baseRequest.state = State.getState(State.DefaultStates.Open, "Request")
                    baseRequest.CancelEdit(baseRequest)
                    baseRequest.cancelRequest()
                    Dim msg = baseRequest.translatedDocumentName & ": Kann Chargennummer " & baseRequest.articleLotNumberID & "(" & baseRequest.articleLotNumber.lotNumber & ") nicht buchen, da sie bereits am " + baseRequest.articleLotNumber.outgoingDate.ToString("dd.MM.yyyy HH:mm") + " Uhr herausgebucht wurde. Anforderung wird abgebrochen."
                    LogManager.logError(Nothing, msg, True, False)
                    MessageBox.Show(msg, "Anforderung abschließen nicht möglich", MessageBoxButton.OK)
                    If baseRequest.editMode Then baseRequest.CancelEdit(baseRequest)
                    Exit Sub
                End If
                baseRequest.articleLotNumber.article = baseRequest.article
                baseRequest.articleLotNumber.lotNumber = txtArticleLotNo.Text
                If expirationDateFromText.HasValue Then
                    baseRequest.articleLotNumber.expirationDate = expirationDateFromText.Value
                End If
            End If
            ' Reached for every request, so the quantity is parsed here even when the
            ' stock-location block above was skipped.
            If Not Decimal.TryParse(txtQuantity.Text, baseRequest.correctedQuantity) Then
                LogManager.logWarning("Die Stückzahl ist nicht numerisch.", True)
                txtQuantity.Focus()
                Exit Sub
            End If
            ' complete returns a Boolean. On failure the request stays current in PendingRequest
            ' mode with its edits, so the user can retry.
            If baseRequest.complete() Then
                If Not IsNothing(baseRequest) Then LogManager.logDebug(baseRequest.translatedDocumentName & ": Fertig, wird entfernt.", True, Nothing)
                baseRequest = Nothing
                OperationMode = UIMode.Idle
                periodicCheckDatabaseForRequests()
            Else
                LogManager.logError(Nothing, "Die Anforderung konnte nicht abgeschlossen werden.", True, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tries Date.TryParse with the thread culture first. Failing that, digits-only text of up to 8
    ''' characters without "." or "," is read as MMYYYY, giving the first of the month, or as
    ''' DDMMYYYY. For example "052027" gives 1 May 2027 and "15032026" gives 15 March 2026. Any
    ''' other length or an invalid month or day throws and yields Nothing.
    ''' </summary>
    Private ReadOnly Property expirationDateFromText As Nullable(Of Date)
        Get
            Try
                Dim returnDate As Date
                If Date.TryParse(txtExpirationDate.Text, returnDate) Then
                    Return returnDate
                ElseIf IsNumeric(txtExpirationDate.Text) AndAlso
                    txtExpirationDate.Text.Length <= 8 AndAlso Not txtExpirationDate.Text.Contains(".") AndAlso Not txtExpirationDate.Text.Contains(",") Then

                    ' it seems to be a text that contains only numbers and dept and month is added
                    returnDate = Date.MinValue
                    If txtExpirationDate.Text.Length = 6 Then
                        returnDate = New Date(Integer.Parse(txtExpirationDate.Text.Substring(2, 4)), txtExpirationDate.Text.Substring(0, 2), 1)
                    Else
                        returnDate = New Date(Integer.Parse(txtExpirationDate.Text.Substring(4, 4)), txtExpirationDate.Text.Substring(2, 2), txtExpirationDate.Text.Substring(0, 2))
                    End If

                    ' Only years 2011 to 2999 are accepted; "012010" gives 2010 and so returns
                    ' Nothing.
                    If Not IsNothing(returnDate) AndAlso returnDate.Year > 2010 And returnDate.Year < 3000 Then
                        Return returnDate
                    End If
                End If

            Catch ex As Exception
                ' string to date conversion failed, ignore this date
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Delegate carrying the target grid, used by switchToUI to re-invoke itself on the UI thread.
    ''' </summary>
    Private Delegate Sub WrongThreadGridDelegate(selectedGrid As Controls.Grid)
    ' shows the specified Grid 
    Private Sub switchToUI(selectedGrid As Grid)
        ' Unlike the other marshalling methods, this uses BeginInvoke, so a caller on another
        ' thread returns before the grid actually switches.
        If Not Me.Dispatcher.CheckAccess Then
            Try
                Me.Dispatcher.BeginInvoke(CType(AddressOf switchToUI, WrongThreadGridDelegate), selectedGrid)
            Catch ex As ThreadInterruptedException

            End Try
        Else
            ' Collapses every Grid child of gridContentSelection, then shows the selected one;
            ' children that are not Grids keep their visibility.
            For Each uie As UIElement In gridContentSelection.Children
                If TypeOf uie Is Grid Then uie.Visibility = System.Windows.Visibility.Collapsed
            Next
            selectedGrid.Visibility = System.Windows.Visibility.Visible
            ' Re-enabled on every switch; the process-grid branch below may lock it again.
            txtExpirationDate.IsEnabled = True

            Select Case selectedGrid.Name
                Case gridIncomingRequest.Name
                    ' Logs the incoming request's info. The next-location button is shown only for
                    ' non-lot articles with at least one alternate location.
                    LogManager.logInfo(My.Resources.Resources.NewRequest & ":" & baseRequest.incomingRequestInfo, True, False)
                    ' hide the Next Stock-Location Button if there is no alternative location
                    btnNextStockLocation.Visibility =
                If(Not IsNothing(baseRequest) AndAlso Not baseRequest.article.isLotNumberArticle AndAlso baseRequest.alternateLocations.Count > 0,
                   System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)

                Case gridProcessRequest.Name
                    ' For lot articles, the expiration field is locked when the lot already has an
                    ' expiration year after 1950. Focus goes to the lot field when it is empty,
                    ' otherwise to the quantity.
                    If baseRequest.article.isLotNumberArticle Then
                        If Not IsNothing(baseRequest.articleLotNumber) AndAlso Not IsNothing(baseRequest.articleLotNumber.expirationDate) AndAlso baseRequest.articleLotNumber.expirationDate.Year > 1950 Then
                            txtExpirationDate.IsEnabled = False
                        Else
                            txtExpirationDate.IsEnabled = True
                        End If
                        If String.IsNullOrEmpty(txtArticleLotNo.Text) Then txtArticleLotNo.Focus() Else txtQuantity.Focus()
                    Else
                        txtQuantity.Focus()
                    End If

            End Select
        End If
    End Sub
    Private Sub clearIgnoreList()

    End Sub

    ''' <summary>
    ''' When called while a request is being processed, calls reopenRequest on it; in other modes
    ''' nothing happens.
    ''' </summary>
    Public Sub cleanup()
        If OperationMode = UIMode.PendingRequest Then
            baseRequest.reopenRequest()
        End If
    End Sub
    ''' <summary>
    ''' Asks the current request to switch to its next stock location; the button is only visible
    ''' for requests with alternate locations.
    ''' </summary>
    Private Sub btnNextStockLocation_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnNextStockLocation.Click
        If Not IsNothing(baseRequest) Then baseRequest.selectNextStockLocation()
    End Sub

    ''' <summary>
    ''' Enter turns an empty quantity into "0". If the text is numeric, focus moves to the lot field
    ''' when it is visible, otherwise to the complete button; non-numeric text keeps the focus.
    ''' </summary>
    Private Sub txtQuantity_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            If String.IsNullOrEmpty(txtQuantity.Text) Then txtQuantity.Text = "0"
            If (String.IsNullOrEmpty(txtQuantity.Text) OrElse IsNumeric(txtQuantity.Text)) Then
                If txtArticleLotNo.IsVisible Then
                    txtArticleLotNo.Focus()
                Else
                    btnPendingRequestCompleted.Focus()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every key press re-enables and clears the expiration date. On Enter, text of 20 or more
    ''' characters is treated as a barcode: BarcodeHelper extracts the expiration date, which locks
    ''' the date field, and the lot number, and focus goes to the complete button. Shorter non-empty
    ''' text only loses its spaces, and focus moves to the date field.
    ''' </summary>
    Private Sub txtArticleLotNo_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        txtExpirationDate.IsEnabled = True
        txtExpirationDate.Text = ""
        If e.Key = Key.Enter Then
            If e.Key = Key.Enter AndAlso txtArticleLotNo.Text.Length >= 20 Then
                Dim date1 = BarcodeHelper.parseExpirationDateFromBarcode(txtArticleLotNo.Text)
                If Not String.IsNullOrEmpty(date1) Then
                    txtExpirationDate.Text = date1
                    txtExpirationDate.IsEnabled = False
                End If
                Dim article = BarcodeHelper.parseArticleLotNoFromBarcode(txtArticleLotNo.Text)
                If Not String.IsNullOrEmpty(article) Then
                    txtArticleLotNo.Text = article
                End If
                txtArticleLotNo.Text = txtArticleLotNo.Text.Replace(" ", "")
                btnPendingRequestCompleted.Focus()
            Else
                If Not String.IsNullOrEmpty(txtArticleLotNo.Text) Then
                    txtArticleLotNo.Text = txtArticleLotNo.Text.Replace(" ", "")
                    txtExpirationDate.Focus()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enter in the date field moves focus to the complete button, matching the keyboard flow of
    ''' the other inputs.
    ''' </summary>
    Private Sub txtExpirationDate_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            btnPendingRequestCompleted.Focus()
        End If
    End Sub

End Class
