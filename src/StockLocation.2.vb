' Represents one stock location row: an article and optional lot number, a description, stock and
' quantity amounts, an incoming date, a production-return flag and a state. Instances are built
' either from a DataRow, with DBNull mapped to defaults, or blank for a GUI via
' CreateNewGUIObject. Each related Article, ArticleLotNumber and State is cached next to its ID
' and fetched through ObjectCreationManager.getObjectByID when first read. Setters raise
' PropertyChanged only when the value really changes, and ID and object setters keep each other in
' step. inDeletedState compares the loaded state with the Deleted default state for this type.
Imports System.ComponentModel

<Serializable>
Public Class StockLocation
    Inherits BaseClassData

#Region "Fields"

    Private _stockLocationID As Nullable(Of Int32)
    Private _articleID As Nullable(Of Int32)
    ''' <summary>
    ''' Cache for the object behind _articleID; the articleID setter clears it so the next read of
    ''' article reloads it.
    ''' </summary>
    Private _article As Article
    Private _articleLotNumberID As Nullable(Of Int32)
    Private _articleLotNumber As ArticleLotNumber
    Private _description As String
    Private _stock As Decimal
    Private _quantity As Decimal
    Private _productionReturn As Boolean
    ''' <summary>
    ''' Starts as an empty State instance, not Nothing; the state getter treats an instance whose ID
    ''' is Nothing like a missing one and loads from _stateID when that is set.
    ''' </summary>
    Private _state As New State
    Private _stateID As Nullable(Of Int32)
    ''' <summary>
    ''' Same placeholder date that CreateNewGUIObject assigns to new objects.
    ''' </summary>
    Private _incomingDate As Date = New DateTime(1900, 1, 1)


#End Region ' Fields

#Region "Standard default Property Values"

    Public Overrides ReadOnly Property inDeletedState As Boolean
        Get
            ' Looks up the Deleted default state for this type's name. True is returned only when
            ' that lookup gives a state with an ID, this object has a stateID, and the loaded
            ' state has the same stateID. Reading Me.state may load the state from its ID.
            Dim deletedID As State = State.getState(State.DefaultStates.Deleted, Me.GetType.Name.ToString)
            If Not IsNothing(deletedID) Then
                If (deletedID.ID IsNot Nothing) Then
                    If (Me.stateID IsNot Nothing AndAlso Not IsNothing(Me.state)) Then
                        If Me.state.stateID = deletedID.stateID Then
                            Return True
                        End If
                    End If
                End If
            End If
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property tableName As String
        Get
            Return DBs.BrisaTecDB.TAB.StockLocation
        End Get
    End Property


#Region "ID property of the Object"

    Public Overrides ReadOnly Property ID() As Int32?
        Get
            Return Me._stockLocationID
        End Get
    End Property

#End Region ' ID Property 

#Region "Constructors"

    Public Sub New(createNewGuiObject As Boolean)
        ' Keys are database column names and values are GUI captions. All three constructors build
        ' the same dictionary and the same suppressed-state list.
        filterColumns = New Dictionary(Of String, String) From {{"stockLocationID", "stockLocationID"}, {"description", "Beschreibung"}, {"stock", "Lagerbestand"}, {"articleNo", "articleNo"}, {"internalBarcode", "Interner Barcode"}}
        ' Deleted is not in this list; inDeletedState depends on it.
        _suppressDefaultState = New List(Of State.DefaultStates) From {State.DefaultStates.Closed, State.DefaultStates.Open, State.DefaultStates.Notification, State.DefaultStates.Locked, State.DefaultStates.Preliminary}
        ' Errors while resetting the object are logged rather than thrown, so construction still
        ' succeeds.
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject()
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ", True)
            End Try
        End If
    End Sub

    Public Sub New()
        MyBase.New()
        filterColumns = New Dictionary(Of String, String) From {{"stockLocationID", "stockLocationID"}, {"description", "Beschreibung"}, {"stock", "Lagerbestand"}, {"articleNo", "articleNo"}, {"internalBarcode", "Interner Barcode"}}
        _suppressDefaultState = New List(Of State.DefaultStates) From {State.DefaultStates.Closed, State.DefaultStates.Open, State.DefaultStates.Notification, State.DefaultStates.Locked, State.DefaultStates.Preliminary}
    End Sub

    ''' <summary>
    ''' Fields are written directly, not through the property setters, so no PropertyChanged events
    ''' fire while loading. AcceptChanges runs once, after every column has been read.
    ''' </summary>
    Public Sub New(articleRow As DataRow)

        MyBase.New(articleRow)
        filterColumns = New Dictionary(Of String, String) From {{"stockLocationID", "stockLocationID"}, {"description", "Beschreibung"}, {"stock", "Lagerbestand"}, {"articleNo", "articleNo"}, {"internalBarcode", "Interner Barcode"}}
        _suppressDefaultState = New List(Of State.DefaultStates) From {State.DefaultStates.Closed, State.DefaultStates.Open, State.DefaultStates.Notification, State.DefaultStates.Locked, State.DefaultStates.Preliminary}

        Try
            With articleRow
                ' For nullable fields a DBNull column stays Nothing.
                Me._stockLocationID = If(IsDBNull(.Item("StockLocationID")), Nothing, .Item("StockLocationID"))
                Me._articleID = If(IsDBNull(.Item("ArticleID")), Nothing, .Item("ArticleID"))
                Me._articleLotNumberID = If(IsDBNull(.Item("ArticleLotNumberID")), Nothing, .Item("ArticleLotNumberID"))
                Me._description = If(IsDBNull(.Item("Description")), String.Empty, .Item("Description"))
                ' Nothing assigned to a Decimal becomes 0, so a DBNull stock or quantity reads as
                ' 0.
                Me._stock = If(IsDBNull(.Item("Stock")), Nothing, .Item("Stock"))
                Me._quantity = If(IsDBNull(.Item("Quantity")), Nothing, .Item("Quantity"))
                Me._productionReturn = If(IsDBNull(.Item("ProductionReturn")), False, .Item("ProductionReturn"))
                ' A DBNull date becomes Date.MinValue, not the placeholder used for new objects.
                Me._incomingDate = If(IsDBNull(.Item("IncomingDate")), Nothing, .Item("IncomingDate"))
                Me._stateID = If(IsDBNull(.Item("StateID")), Nothing, .Item("StateID"))

                Me.AcceptChanges()
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating articleObject. ", True)
        End Try
    End Sub

#End Region ' Constructors

    Public Overrides Function Save() As Nullable(Of Integer)
        ' Passes this object to the base Save overload.
        Return Save(Me)
    End Function

#End Region ' Standard default Property Values  

    ''' <summary>
    ''' Resets a new object for editing. _stock is written directly, so its PropertyChanged event is
    ''' raised by hand. incomingDate goes through its setter, which raises an event only when the
    ''' date differs.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject()

        articleID = Nothing
        _stock = Nothing
        OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(stock)))
        ' Marks the object as modified even though no user input has happened yet.
        _isModified = True
        incomingDate = New DateTime(1900, 1, 1)
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    ''' <summary>
    ''' Returns an empty string when the object is valid. A null or empty description adds the
    ''' German message.
    ''' </summary>
    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim err As String = ""
            If String.IsNullOrEmpty(description) Then
                err += "Lagerort Bezeichnung darf nicht leer sein."
            End If
            Return err
        End Get
    End Property

    Private Sub handleAcceptedChanges() Handles Me.AcceptedChanges, Me.CanceledEdit

    End Sub

#Region "Filtercolumns"

    ''' <summary>
    ''' Holds columns that should be displayed when a filter is opened in a dgFilterListControll
    ''' Key: ColumnName in DB
    ''' Value: Name of Columns in Gui
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Property filterColumns() As Dictionary(Of String, String)
        Get
            Return _filtercolumns
        End Get
        Set(value As Dictionary(Of String, String))
            _filtercolumns = value
        End Set
    End Property


#End Region ' Filtercolumns

    ''' <summary>
    ''' Holds the default states that are suppressed for this object.
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides ReadOnly Property suppressDefaultState() As List(Of State.DefaultStates)
        Get
            Return _suppressDefaultState
        End Get
    End Property

    Private Sub catchChangeEdit() Handles Me.BegunEdit, Me.CanceledEdit


    End Sub

#Region "Main Class Property"

    ''' <summary>
    ''' Stock Location ID
    ''' </summary>
    ''' <returns></returns>
    Public Property stockLocationID() As Nullable(Of Int32)
        Get
            Return Me._stockLocationID
        End Get
        Set(value As Nullable(Of Int32))

            ' Object.Equals on the boxed nullables treats two Nothing values as equal, so setting
            ' Nothing twice raises no event.
            If Not Object.Equals(Me._stockLocationID, value) Then
                Me._stockLocationID = value
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(stockLocationID)))
            End If
        End Set

    End Property

#End Region ' Main Class Property

#Region "Additional Class Property External Information"

    ''' <summary>
    ''' Links to Article Object
    ''' </summary>
    ''' <returns></returns>
    Public Property articleID() As Nullable(Of Int32)
        Get
            Return Me._articleID
        End Get
        Set(value As Nullable(Of Int32))

            If Not Object.Equals(Me._articleID, value) Then
                Me._articleID = value
                ' Drops the cached Article so that the article getter loads the one for the new
                ' ID.
                Me._article = Nothing
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(articleID)))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the article with Me.articleID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property article As Article
        Get
            ' Loads when the cache is missing, or holds an object without an ID, and _articleID is
            ' set. Negative IDs give Nothing without a lookup. Example: with _articleID = -1 and
            ' an empty cache, the setter receives Nothing, sees no change, and _articleID stays
            ' -1. The same check then runs on every read.
            If (IsNothing(Me._article) OrElse Me._article.ID Is Nothing) And _articleID IsNot Nothing Then
                Try
                    ' This goes through the article setter, so _articleID is replaced by the
                    ' loaded object's ID and both change events fire.
                    Me.article = If(Me._articleID < 0, Nothing, ObjectCreationManager.getObjectByID(Me._articleID, GetType(Article), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadUncommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving Article using ID " & Me._articleID & ". ", True)
                End Try
            ElseIf Not IsNothing(Me._article) AndAlso Not IsNothing(Me._article.ID) AndAlso _articleID Is Nothing Then
                Me._article = Nothing
            End If

            Return Me._article
        End Get
        Set(value As Article)
            ' Setting the article also rewrites _articleID from value.ID, or sets it to Nothing
            ' when value is Nothing, so callers may set either side.
            If Not Object.Equals(Me._article, value) Then
                Me._article = value
                If Not IsNothing(value) Then
                    Me._articleID = value.ID
                Else
                    Me._articleID = Nothing
                End If

                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(articleID)))
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(article)))
            End If
        End Set
    End Property

    Public Property articleLotNumberID() As Nullable(Of Int32)
        Get
            Return Me._articleLotNumberID
        End Get
        Set(value As Nullable(Of Int32))

            If Not Object.Equals(Me._articleLotNumberID, value) Then
                Me._articleLotNumberID = value
                Me._articleLotNumber = Nothing
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(articleLotNumberID)))
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(articleLotNumber)))
            End If
        End Set

    End Property

    Public Property articleLotNumber() As ArticleLotNumber
        Get
            ' Unlike article, the loaded object is stored in the field directly, so reading raises
            ' no events and leaves _articleLotNumberID unchanged. There is also no branch that
            ' drops a cached lot number when the ID is Nothing.
            If (IsNothing(Me._articleLotNumber) OrElse Me._articleLotNumber.ID Is Nothing) And Me._articleLotNumberID IsNot Nothing Then
                Try
                    Me._articleLotNumber = If(Me._articleLotNumberID < 0, Nothing, ObjectCreationManager.getObjectByID(Me._articleLotNumberID, GetType(ArticleLotNumber), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadUncommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving articleLotNumber using ID " & Me._articleLotNumberID & ". ", True)
                End Try

            End If
            Return Me._articleLotNumber
        End Get
        Set(value As ArticleLotNumber)

            If Not Object.Equals(Me._articleLotNumber, value) Then
                Me._articleLotNumber = value
                ' Keeps the ID in step with the object, in the same way as the article setter.
                Me._articleLotNumberID = If(IsNothing(value), Nothing, value.ID)
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(articleLotNumberID)))
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(articleLotNumber)))
            End If
        End Set

    End Property

    ''' <summary>
    ''' Holds a description of the location. E.g. "Regal C, Stock 12
    ''' </summary>
    ''' <returns></returns>
    Public Property description() As String
        Get
            Return Me._description
        End Get
        Set(value As String)

            If Not Object.Equals(Me._description, value) Then
                Me._description = value
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(description)))
            End If
        End Set

    End Property

    ''' <summary>
    ''' True, if stock is greater than 0
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property stockAvailable() As Boolean
        Get
            ' Computed on every read from the field. Zero and negative stock both give False. The
            ' stock setter does not raise a change event under this name.
            Return _stock > 0
        End Get
    End Property

    ''' <summary>
    ''' current stock at this location
    ''' </summary>
    ''' <returns></returns>
    Public Property stock() As Decimal
        Get
            Return Me._stock
        End Get
        Set(value As Decimal)

            ' Boxed Decimals compare by value, so changing 1.0 to 1.00 raises no event.
            If Not Object.Equals(Me._stock, value) Then

                Me._stock = value
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(stock)))
                ' Also notifies article and articleLotNumber, so views bound to those re-read them
                ' when the stock changes.
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(article)))
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(articleLotNumber)))
            End If
        End Set

    End Property

    ''' <summary>
    ''' Holds the quantity of the whole object
    ''' </summary>
    ''' <returns></returns>
    Public Property quantity() As Decimal
        Get
            Return Me._quantity
        End Get
        Set(value As Decimal)
            If Not Object.Equals(Me._quantity, value) Then
                Me._quantity = value
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(quantity)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' holds the incoming date of the article
    ''' </summary>
    ''' <returns></returns>
    Public Property incomingDate() As DateTime
        Get
            Return Me._incomingDate
        End Get
        Set(value As DateTime)
            If Not Object.Equals(Me._incomingDate, value) Then
                Me._incomingDate = value
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(incomingDate)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' True, if this is a production return
    ''' </summary>
    ''' <returns></returns>
    Public Property productionReturn As Boolean

        Get
            Return Me._productionReturn
        End Get
        Set(value As Boolean)
            If Not Object.Equals(Me._productionReturn, value) Then
                Me._productionReturn = value
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(productionReturn)))
            End If
        End Set

    End Property

    Public Property stateID() As Nullable(Of Int32)
        Get
            Return Me._stateID
        End Get
        Set(value As Nullable(Of Int32))
            If Not Object.Equals(Me._stateID, value) Then
                Me._stateID = value

                ' Loads the state immediately whenever the ID changes. The state setter then
                ' rewrites _stateID from the loaded object's ID. A negative ID passes Nothing to
                ' the setter, which leaves _stateID at the negative value.
                Try
                    state = If(Me._stateID < 0, Nothing, ObjectCreationManager.getObjectByID(Me._stateID, GetType(State), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadUncommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving state using ID " & Me._stateID & ". ", True)
                End Try

                ' Raised even when loading the state failed and was only logged.
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(stateID)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' State of the Object
    ''' </summary>
    ''' <returns></returns>
    Public Property state() As State
        Get
            If (IsNothing(Me._state) OrElse Me._state.ID Is Nothing) And Me._stateID IsNot Nothing Then
                ' There is no Try block here, so errors from loading reach the caller. The
                ' assignment goes through the setter, which syncs _stateID and raises events.
                Me.state = ObjectCreationManager.getObjectByID(Me._stateID, GetType(State), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadUncommitted)
            End If
            Return Me._state
        End Get
        Set(value As State)
            If Not Object.Equals(value, Me._state) Then
                Me._state = value

                ' Setting Nothing changes only _state. _stateID keeps its old value, and only the
                ' state event is raised.
                If Not IsNothing(Me._state) Then
                    Me._stateID = Me._state.ID
                    OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(stateID)))
                End If

                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(state)))
            End If
        End Set
    End Property


#End Region ' Additional Foreign key Class Property

#Region "Handlers"

    ''' <summary>
    ''' The oobject starteed to be edited. Store current values.
    ''' </summary>
    Private Sub handleBeginEdit() Handles Me.BegunEdit
        ' Records the quantity as it was when editing began.
        previousQuantity = quantity
    End Sub

    ''' <summary>
    ''' The editing stopped without changes
    ''' </summary>
    Private Sub handleCancelEdit() Handles Me.CanceledEdit

    End Sub

#End Region ' Handlers

    ''' <summary>
    ''' Returns the translated table name followed by the description
    ''' </summary>
    ''' <returns></returns>
    Public Overrides ReadOnly Property translatedFullDocumentName As String
        Get
            ' With an empty description the result ends in a single space.
            Return String.Concat(translatedTableName, " ", description)
        End Get
    End Property

End Class
