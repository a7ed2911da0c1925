''' <summary>
''' Holds one stock movement record and keeps its foreign-key IDs in step with the related objects
''' they point to: the article, lot number, request, state and a generic referenced record. The
''' DataRow constructor writes fields directly, so reading a row raises no PropertyChanged events
''' and loads nothing. After construction, the setters raise PropertyChanged only when a value
''' really changes. Related objects are fetched by ID through ObjectCreationManager, either lazily
''' in a getter or eagerly when an ID setter runs. Setting an object copies its ID back into the
''' matching ID field. Error checks the article and amount, and Save passes the instance to the base
''' Save.
''' </summary>
<Serializable()> _
Public Class StockRotation
    Inherits BaseClassData

    ''' <summary>
    ''' The member names are the StateText of the StockRotation states, so State.getStockRotationState
    ''' finds a state by name.
    ''' </summary>
    Enum StockRotationTypes
        IncomingStock
        StockToProduction
        IncomingToProduction
        ProductionReturn
        StockTaking
    End Enum


#Region "Properties"

    ''' <summary>
    ''' Holds the name of the referenced record's table; with _referencedID it tells the
    ''' referencedObject getter which type and ID to load, and the referencedObject setter fills it
    ''' with the assigned object's class name.
    ''' </summary>
    Private _referencedTable As String = String.Empty
    Private _referencedID As Integer?
    ''' <summary>
    ''' Caches the loaded referenced record; changing referencedID or referencedTable does not clear
    ''' it, so once filled it is returned until the referencedObject setter replaces it.
    ''' </summary>
    Private _referencedObject As BaseClassData

    ''' <summary>
    ''' Error rejects 0, isAmountNegative reads its sign, and a DBNull Amount column loads as 1.
    ''' </summary>
    Private _amount As Decimal
    Private _quantity As Decimal
    Private _packageNumber As String = String.Empty

    ''' <summary>
    ''' These five default states are handed out through the suppressDefaultState override below.
    ''' </summary>
    Private _suppressDefaultState As New List(Of State.DefaultStates)({State.DefaultStates.Closed, State.DefaultStates.Open, State.DefaultStates.Notification, State.DefaultStates.Locked, State.DefaultStates.Preliminary})


#End Region ' Properties

#Region "Constructors"

    ''' <summary>
    ''' Constructor that will create a new GUI Object.
    ''' </summary>
    ''' <param name="createNewGuiObject">True = create new GUI Object.</param>
    Public Sub New(ByVal createNewGuiObject As Boolean)
        ' Any exception from the reset is logged and swallowed, so construction still completes
        ' with whatever fields were set before the failure.
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject()
            Catch ex As Exception
                'Logging could cause a stack overflow.
                LogManager.logError(ex, "Error creating new GUI object. ", True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="stockRotationRow">DataRow for the Stock Rotation</param>
    Public Sub New(ByVal stockRotationRow As DataRow)

        Try
            With stockRotationRow
                ' Each column maps DBNull to a fallback: Nothing for IDs and times, String.Empty
                ' for text, False for the lock flag and 1 for Amount.
                _stockRotationID = If(IsDBNull(.Item("StockRotationID")), Nothing, .Item("StockRotationID"))
                _articleID = If(IsDBNull(.Item("ArticleID")), Nothing, .Item("ArticleID"))
                _articleLotNumberID = If(IsDBNull(.Item("ArticleLotNumberID")), Nothing, .Item("ArticleLotNumberID"))
                _referencedTable = If(IsDBNull(.Item("ReferencedTable")), Nothing, .Item("ReferencedTable"))
                _referencedID = If(IsDBNull(.Item("ReferencedID")), Nothing, .Item("ReferencedID"))
                _amount = If(IsDBNull(.Item("Amount")), 1, .Item("Amount"))
                ' Nothing assigned to a Decimal field becomes 0, so a DBNull Quantity loads as 0.
                _quantity = If(IsDBNull(.Item("Quantity")), Nothing, .Item("Quantity"))
                _packageNumber = If(IsDBNull(.Item("PackageNumber")), String.Empty, .Item("packageNumber"))
                _stateID = If(IsDBNull(.Item("StateiD")), Nothing, .Item("StateiD"))
                _requestID = If(IsDBNull(.Item("RequestID")), Nothing, .Item("RequestID"))
                _palletLocked = If(IsDBNull(.Item("PalletLocked")), False, .Item("PalletLocked"))
                _comment = If(IsDBNull(.Item("Comment")), String.Empty, .Item("Comment"))
                _createTime = If(IsDBNull(.Item("CreateTime")), Nothing, .Item("CreateTime"))
                _modifyTime = If(IsDBNull(.Item("ModifyTime")), Nothing, .Item("ModifyTime"))
                _modifiedByString = If(IsDBNull(.Item("ModifiedBy")), String.Empty, .Item("ModifiedBy"))
                _createdByString = If(IsDBNull(.Item("CreatedBy")), String.Empty, .Item("CreatedBy"))

                ' Runs only after every column has been read; if any read throws, the catch skips
                ' it and the object keeps the fields filled so far.
                AcceptChanges()
            End With
        Catch ex As Exception
            'Logging could cause a stack overflow.
            LogManager.logError(ex, "Error creating StockRotationObject. ", True)
        End Try

    End Sub

#End Region ' Constructors

#Region "Methods"

    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    ''' <summary>
    ''' These go through the property setters, so a change raises PropertyChanged; with amount at 0
    ''' and no article, Error reports both problems until they are set.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        _isModified = True
        stockRotationID = Nothing
        articleID = Nothing
        amount = 0
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    Protected Overrides ReadOnly Property suppressDefaultState() As List(Of State.DefaultStates)
        Get
            Return _suppressDefaultState
        End Get
    End Property

#End Region ' Methods

#Region "Table Property"

    Public Overrides ReadOnly Property tableName() As String
        Get
            Return DBs.BrisaTecDB.TAB.StockRotation
        End Get
    End Property

#End Region

#Region "Generalization Properties"

    Public Overrides Property referencedTable() As String
        Get
            Return _referencedTable
        End Get
        Set(ByVal value As String)
            ' Object.Equals compares the boxed values, so assigning an equal value raises no
            ' event; every setter in this class uses this guard.
            If Not Object.Equals(_referencedTable, value) Then
                _referencedTable = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("referencedTable"))
            End If
        End Set
    End Property

    Public Overrides Property referencedID() As Integer?
        Get
            Return _referencedID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(_referencedID, value) Then
                _referencedID = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("referencedID"))
            End If
        End Set
    End Property

    Public Property stockLocation() As StockLocation
        Get
            ' Reading the property can trigger the lazy load in referencedObject; any referenced
            ' record that is not a StockLocation yields Nothing.
            If Not IsNothing(referencedObject) AndAlso TypeOf referencedObject Is StockLocation Then
                Return CType(referencedObject, StockLocation)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As StockLocation)
            ' A Nothing value is ignored, and so is a location whose stockLocationID equals the
            ' current referencedID. For example, with referencedID 5, assigning location 5 changes
            ' nothing, whatever referencedTable holds.
            If Not IsNothing(value) AndAlso (Not Me.referencedID.HasValue OrElse Not Me.referencedID = value.stockLocationID) Then
                Me.referencedObject = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stockLocation"))
            End If
        End Set
    End Property

    Public Overrides Property referencedObject() As BaseClassData
        Get
            Try
                ' The record loads only when nothing is cached, a table name is set and an ID is
                ' present; the type comes from the table name. A failure is logged and the getter
                ' returns Nothing.
                If IsNothing(_referencedObject) AndAlso Not String.IsNullOrEmpty(referencedTable) Then
                    If referencedID.HasValue Then
                        _referencedObject = CType(ObjectCreationManager.getObjectByID(referencedID, ObjectCreationManager.getTypeByTableName(referencedTable), String.Empty, ObjectCreationManager.LoadSource.All, System.Data.IsolationLevel.ReadUncommitted), BaseClassData)
                    Else
                        'No referencedID set. Just pass
                    End If
                End If
            Catch ex As Exception
                'Logging could cause a stack overflow.
                LogManager.logError(ex, "Could not retrieve referencedobject for Stockrotation:", True)
            End Try

            Return _referencedObject
        End Get

        Set(ByVal value As BaseClassData)
            ' Nothing is ignored. The comparison goes through the getter, so it may first load the
            ' current record. The ID and the class name are then written straight to the fields,
            ' and the events are raised by hand.
            If Not IsNothing(value) AndAlso Not value.Equals(Me.referencedObject) Then
                _referencedObject = value

                If Not IsNothing(value) Then
                    _referencedID = value.ID
                    _referencedTable = value.GetType.Name

                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("referencedID"))
                End If
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("referencedTable"))
            End If
        End Set
    End Property


    ''' <summary>
    ''' An empty string means the record is valid. The first check reports an articleID that is
    ''' Nothing or negative.
    ''' </summary>
    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim msg As String = ""
            ' Reading Error raises PropertyChanged for articleID when it fails this check. For
            ' example, with articleID Nothing and amount 0, the result is "ArticleID not set."
            ' plus a newline, followed by "Amount cannot be 0.".
            If Not articleID.HasValue OrElse articleID < 0 Then
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleID"))
                msg &= "ArticleID not set." & Environment.NewLine
            End If

            If amount = 0 Then
                msg &= "Amount cannot be 0."
            End If


            Return msg
        End Get
    End Property

#End Region ' Generalization Properties

#Region "Specialization Properties"

#Region "General Properties"

    Private _stockRotationID As Integer?
    Public Property stockRotationID() As Integer?
        Get
            Return _stockRotationID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(_stockRotationID, value) Then
                _stockRotationID = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stockRotationID"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The base class sees this record's key through ID.
    ''' </summary>
    Public Overrides ReadOnly Property ID() As Integer?
        Get
            Return _stockRotationID
        End Get
    End Property

#End Region ' General Properties

#Region "To Other Tables"


#Region "Article"

    Private _article As Article
    Public Property article() As Article
        Get
            ' The article reloads when nothing is cached or the cached one has no ID. The load
            ' goes through the setter, so a getter read can overwrite _articleID and raise
            ' PropertyChanged. Because And is used, both conditions are always evaluated.
            If (IsNothing(_article) OrElse Not _article.ID.HasValue) And _articleID.HasValue Then
                Me.article = ObjectCreationManager.getObjectByID(_articleID, GetType(Article), RootNameSpace, ObjectCreationManager.LoadSource.All, System.Data.IsolationLevel.ReadUncommitted)
            End If
            Return _article
        End Get
        Set(ByVal value As Article)
            If Not Object.Equals(_article, value) Then
                _article = value

                If Not IsNothing(_article) Then
                    ' Assigning Nothing leaves _articleID unchanged; only a non-Nothing article
                    ' copies its ID.
                    _articleID = _article.ID
                End If

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("article"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Forwards to article, so it triggers the same lazy load.
    ''' </summary>
    Public ReadOnly Property articleProp() As Article
        Get
            Return article
        End Get
    End Property

    Private _articleID As Integer?
    Public Property articleID() As Integer?
        Get
            Return _articleID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(_articleID, value) Then
                _articleID = value

                Try
                    ' The article loads at once. A negative ID gives a Nothing article, which
                    ' keeps the negative _articleID; for example, -1 leaves article Nothing and
                    ' Error reporting "ArticleID not set.". A load failure is logged and the new
                    ' ID is kept.
                    article = If(_articleID < 0, Nothing, ObjectCreationManager.getObjectByID(_articleID, GetType(Article), RootNameSpace, ObjectCreationManager.LoadSource.All, System.Data.IsolationLevel.ReadUncommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving article using ID " & _articleID & ". ", True)
                End Try

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleID"))
            End If
        End Set
    End Property

#End Region ' Article


#Region "ArticleLotNumber"

    Private _articleLotNumberID As Integer?
    Public Property articleLotNumberID() As Integer?
        Get
            Return _articleLotNumberID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(_articleLotNumberID, value) Then
                _articleLotNumberID = value
                ' Clearing the cache makes the next read of articleLotNumber load by the new ID;
                ' no load happens here.
                _articleLotNumber = Nothing
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleLotNumberID"))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleLotNumber"))
            End If
        End Set
    End Property

    Private _articleLotNumber As ArticleLotNumber
    Public Property articleLotNumber() As ArticleLotNumber
        Get
            ' Loads into the field directly, so no events fire. A negative ID yields Nothing, and
            ' a failure is logged and leaves the previous cache in place.
            If (IsNothing(_articleLotNumber) OrElse Not _articleLotNumber.ID.HasValue) And _articleLotNumberID.HasValue Then
                Try
                    _articleLotNumber = If(_articleLotNumberID < 0, Nothing, ObjectCreationManager.getObjectByID(_articleLotNumberID, GetType(ArticleLotNumber), RootNameSpace, ObjectCreationManager.LoadSource.All, System.Data.IsolationLevel.ReadUncommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving articleLotNumber using ID " & _articleLotNumberID & ". ", True)
                End Try
            End If

            Return _articleLotNumber
        End Get
        Set(ByVal value As ArticleLotNumber)
            If Not Object.Equals(_articleLotNumber, value) Then
                _articleLotNumber = value
                ' Unlike the article setter, assigning Nothing also clears the ID.
                _articleLotNumberID = If(IsNothing(value), Nothing, value.ID)

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleLotNumberID"))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleLotNumber"))
            End If
        End Set
    End Property

#End Region ' ArticleLotNumber


#Region "Request"

    Private _requestID As Integer?
    Public Property requestID() As Integer?
        Get
            Return _requestID
        End Get
        Set(ByVal value As Integer?)
            ' Only the ID changes here; the "request" event lets listeners re-read request, whose
            ' getter reloads only when the cached request is missing or has no ID.
            If Not Object.Equals(_requestID, value) Then
                _requestID = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("requestID"))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("request"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The production request this movement books out. It is loaded by requestID on first read.
    ''' </summary>
    Private _request As Request
    Public Property request() As Request
        Get
            ' Same lazy load as articleLotNumber: a negative ID yields Nothing, failures are
            ' logged, and no events are raised.
            If (IsNothing(_request) OrElse Not _request.ID.HasValue) And _requestID.HasValue Then
                Try
                    _request = If(_requestID < 0, Nothing, ObjectCreationManager.getObjectByID(_requestID, GetType(Request), RootNameSpace, ObjectCreationManager.LoadSource.All, System.Data.IsolationLevel.ReadUncommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving request using ID " & _requestID & ". ", True)
                End Try
            End If
            Return _request
        End Get
        Set(ByVal value As Request)
            If Not Object.Equals(_request, value) Then
                _request = value
                ' Keeps requestID in step with the object, clearing it when Nothing is assigned.
                _requestID = If(IsNothing(value), Nothing, value.ID)
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("requestID"))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("request"))
            End If
        End Set
    End Property

#End Region ' Request


#End Region ' To Other Tables

#Region "Plain Properties"

    Public Property amount() As Decimal
        Get
            Return _amount
        End Get
        Set(ByVal value As Decimal)
            If Not Object.Equals(_amount, value) Then
                _amount = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("amount"))
            End If
        End Set

    End Property

    Public Property quantity() As Decimal
        Get
            Return _quantity
        End Get
        Set(ByVal value As Decimal)
            If Not Object.Equals(_quantity, value) Then
                _quantity = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("quantity"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only for strictly negative amounts: -5 gives True, while 0 and 3 give False.
    ''' </summary>
    Public ReadOnly Property isAmountNegative() As Boolean
        Get
            Return _amount < 0
        End Get
    End Property

    Public Property packageNumber() As String
        Get
            Return _packageNumber
        End Get
        Set(value As String)
            If Not Object.Equals(_packageNumber, value) Then
                _packageNumber = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("packageNumber"))
            End If
        End Set
    End Property

    Private _palletLocked As Boolean
    ''' <summary>
    ''' The pallet was booked in as locked (goods receipt in "gesperrt" mode).
    ''' </summary>
    Public Property palletLocked() As Boolean
        Get
            Return _palletLocked
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_palletLocked, value) Then
                _palletLocked = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("palletLocked"))
            End If
        End Set
    End Property

    Private _comment As String = String.Empty
    ''' <summary>
    ''' Free text of the delivery, taken from the goods-receipt banner.
    ''' </summary>
    Public Property comment() As String
        Get
            Return _comment
        End Get
        Set(value As String)
            If Not Object.Equals(_comment, value) Then
                _comment = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("comment"))
            End If
        End Set
    End Property

#End Region ' Plain Properties

    Private _stateID As Integer?
    Public Property stateID() As Integer?
        Get
            Return _stateID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(_stateID, value) Then
                _stateID = value

                Try
                    ' Loads the state eagerly through the state setter, which copies the loaded
                    ' state's ID back into _stateID and raises stateID. A negative ID gives
                    ' Nothing, and a failure is logged.
                    state = If(_stateID < 0, Nothing, ObjectCreationManager.getObjectByID(_stateID, GetType(State), RootNameSpace, ObjectCreationManager.LoadSource.All, System.Data.IsolationLevel.ReadUncommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving state using ID " & _stateID & ". ", True)
                End Try

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stateID"))
            End If

        End Set
    End Property

    Private _state As State
    Public Property state() As State
        Get
            ' The reload goes through the setter, so reading state can raise stateID and state
            ' events.
            If (IsNothing(_state) OrElse Not _state.ID.HasValue) And _stateID.HasValue Then
                Me.state = ObjectCreationManager.getObjectByID(_stateID, GetType(State), RootNameSpace, ObjectCreationManager.LoadSource.All, System.Data.IsolationLevel.ReadUncommitted)
            End If
            Return _state
        End Get
        Set(ByVal value As State)
            If Not Object.Equals(value, _state) Then
                _state = value

                ' As with article, assigning Nothing leaves _stateID as it was.
                If Not IsNothing(_state) Then
                    _stateID = _state.ID
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stateID"))
                End If
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("state"))

            End If
        End Set
    End Property

    Public ReadOnly Property isIncoming() As Boolean
        Get
            ' Reading state here can trigger its load. The result is True only when the state
            ' equals one of the two AlraVex rotation types, and False when no state is set.
            If Not IsNothing(state) Then
                If state.Equals(AlraVex.rotationTypeIncomingStock) Then
                    Return True
                ElseIf state.Equals(AlraVex.rotationTypeProductionReturn) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

#End Region ' Specialization Properties

End Class
