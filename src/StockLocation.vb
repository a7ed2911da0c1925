' StockLocation is a serializable stock-location record built on BaseClassData that holds the
' stock and quantity of an article, optionally a lot number, a state, an incoming date and two
' flags. It is filled either from a database DataRow, which sets the backing fields directly, or
' as a fresh GUI object with defaults. Public setters raise property-change notifications only
' when a value really changes. The article, lot number and state references are loaded lazily
' through ObjectCreationManager from their stored IDs and kept in step with those IDs. Starting an
' edit copies quantity into previousQuantity.
Imports BrisaTec.DBs
Imports BrisaTec.Pallet.PalletManagement.PalletHandling
Imports BrisaTec.StateManagement

<Serializable>
Public Class StockLocation
    Inherits BaseClassData

    Public Overrides ReadOnly Property inDeletedState As Boolean
        Get
            ' Reports deleted only when the type's Deleted state exists with an ID, this record
            ' has a stateID, and its loaded state has the same stateID; reading state here may
            ' itself trigger a lazy load.
            Dim deletedState As State = State.getState(State.DefaultStates.Deleted, Me.GetType().Name)
            If Not IsNothing(deletedState) AndAlso deletedState.ID.HasValue AndAlso stateID.HasValue AndAlso Not IsNothing(state) AndAlso state.stateID = deletedState.stateID Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property showCancelButton As Boolean
        Get
            ' Constant False, so callers binding to it never show the cancel button for a stock
            ' location.
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property tableName As String
        Get
            Return BrisaTecDB.TAB.StockLocation
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            ' The base class's ID is the stockLocationID backing field, so both properties always
            ' return the same value.
            Return _stockLocationID
        End Get
    End Property

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Failures while setting up GUI defaults are logged and swallowed, so the constructor still
    ''' returns an object.
    ''' </summary>
    Sub New(createGuiObject As Boolean)
        MyBase.New()
        If createGuiObject Then
            Try
                CreateNewGUIObject()
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ")
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Each column is read into its backing field in turn; if one read throws, the error is logged,
    ''' the remaining fields keep their defaults and AcceptChanges is skipped.
    ''' </summary>
    Sub New(articleRow As DataRow)
        MyBase.New(articleRow)
        Try
            With articleRow
                ' Backing fields are set directly, bypassing the setters, so no change
                ' notifications fire and the stateID setter's eager state lookup does not run;
                ' state is fetched later by its getter.
                _stockLocationID = If(IsDBNull(.Item("StockLocationID")), Nothing, .Item("StockLocationID"))

                _articleID = If(IsDBNull(.Item("ArticleID")), Nothing, .Item("ArticleID"))

                _articleLotNumberID = If(IsDBNull(.Item("ArticleLotNumberID")), Nothing, .Item("ArticleLotNumberID"))

                _description = If(IsDBNull(.Item("Description")), String.Empty, .Item("Description"))

                _stock = If(IsDBNull(.Item("Stock")), Nothing, .Item("Stock"))

                _quantity = If(IsDBNull(.Item("Quantity")), Nothing, .Item("Quantity"))

                _productionReturn = If(IsDBNull(.Item("ProductionReturn")), False, .Item("ProductionReturn"))

                ' A missing IncomingDate becomes the minimum Date value, not the 1900-01-01
                ' default used by the field initializer and CreateNewGUIObject.
                _incomingDate = If(IsDBNull(.Item("IncomingDate")), New Date(), .Item("IncomingDate"))

                _stateID = If(IsDBNull(.Item("StateID")), Nothing, .Item("StateID"))

                _palletLocked = If(IsDBNull(.Item("PalletLocked")), False, .Item("PalletLocked"))

                ' Called only after every column has been copied, so it covers the complete loaded
                ' row.
                AcceptChanges()
            End With

        Catch ex As Exception
            LogManager.logError(ex, "Error creating articleObject. ")
        End Try
    End Sub


    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    ''' <summary>
    ''' Prepares an unsaved record: clears the article, zeroes stock, marks the object modified and
    ''' stamps both create and modify time with the current time.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        articleID = Nothing
        ' Writes the field and raises the stock notification by hand, because the setter would
        ' skip notifying when stock is already 0.
        _stock = 0
        OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(stock)))
        MyBase._isModified = True
        incomingDate = New Date(1900, 1, 1)
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub


    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim errorMessage As String = ""
            ' Only the description is validated; an empty result means no error.
            If String.IsNullOrEmpty(description) Then errorMessage = errorMessage & "Lagerort Bezeichnung darf nicht leer sein."
            Return errorMessage
        End Get
    End Property
    Public Overrides Property filterColumns As New Dictionary(Of String, String) From {{NameOf(stockLocationID), NameOf(stockLocationID)}, {NameOf(description), "Beschreibung"}, {NameOf(stock), "Lagerbestand"}, {"articleNo", "articleNo"}, {"internalBarcode", "Interner Barcode"}}

    ''' <summary>
    ''' Deleted is not in this list, which inDeletedState relies on.
    ''' </summary>
    Protected Overrides ReadOnly Property suppressDefaultState As List(Of State.DefaultStates) = New List(Of State.DefaultStates) From {State.DefaultStates.Closed, State.DefaultStates.Open, State.DefaultStates.Notification, State.DefaultStates.Locked, State.DefaultStates.Preliminary}

    ''' <summary>
    ''' Empty handler; the real BegunEdit work happens in handleBeginEdit.
    ''' </summary>
    Private Sub catchChangeEdit() Handles Me.BegunEdit, Me.CanceledEdit
    End Sub

#Region "Properties"

    Private _stockLocationID As Integer?
    Public Property stockLocationID As Integer?
        Get
            Return _stockLocationID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_stockLocationID, value) Then
                _stockLocationID = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(stockLocationID)))
            End If
        End Set
    End Property
    Private _articleID As Integer?
    Public Property articleID As Integer?
        Get
            Return _articleID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_articleID, value) Then
                _articleID = value
                ' Drops the cached article so the getter loads the one matching the new ID on its
                ' next read.
                _article = Nothing
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(articleID)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(article)))
            End If
        End Set
    End Property

    Private _article As Article
    Public Property article As Article
        Get
            ' Lazy load: with _articleID = 5 and no cached article, the article is fetched and
            ' assigned through the setter, which copies its ID back into _articleID and notifies.
            ' A negative ID yields Nothing. If the load returns Nothing, the setter sees no
            ' change, _articleID stays 5 and the next read tries again.
            If (IsNothing(_article) OrElse Not _article.ID.HasValue) AndAlso _articleID.HasValue Then
                Try
                    Me.article = If(_articleID < 0, Nothing, ObjectCreationManager.getObjectByID(_articleID, GetType(Article), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving Article using ID " & _articleID & ". ")
                End Try
            ElseIf (Not IsNothing(_article)) AndAlso _article.ID.HasValue AndAlso (Not _articleID.HasValue) Then
                _article = Nothing
            End If
            Return _article
        End Get
        Set(value As Article)
            If Not Object.Equals(_article, value) Then
                _article = value
                ' Assigning an article also sets articleID, and Nothing clears it.
                If Not IsNothing(value) Then _articleID = value.ID Else _articleID = Nothing
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(articleID)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(article)))
            End If
        End Set
    End Property
    Private _articleLotNumberID As Integer?
    Public Property articleLotNumberID As Integer?
        Get
            Return _articleLotNumberID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_articleLotNumberID, value) Then
                _articleLotNumberID = value
                _articleLotNumber = Nothing
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(articleLotNumberID)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(articleLotNumber)))
            End If
        End Set
    End Property

    Private _articleLotNumber As ArticleLotNumber
    Public Property articleLotNumber As ArticleLotNumber
        Get
            If (IsNothing(_articleLotNumber) OrElse Not _articleLotNumber.ID.HasValue) And _articleLotNumberID.HasValue Then
                Try
                    ' Unlike the article getter, the loaded lot number goes into the field
                    ' directly, so no notification fires on lazy load.
                    _articleLotNumber = If(_articleLotNumberID < 0, Nothing, ObjectCreationManager.getObjectByID(_articleLotNumberID, GetType(ArticleLotNumber), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving articleLotNumber using ID " & _articleLotNumberID & ". ")
                End Try
            End If
            Return _articleLotNumber
        End Get
        Set(value As ArticleLotNumber)
            If Not Object.Equals(_articleLotNumber, value) Then
                _articleLotNumber = value
                ' Clearing the lot number also clears its ID.
                _articleLotNumberID = If(IsNothing(value), New Integer?, value.ID)
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(articleLotNumberID)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(articleLotNumber)))
            End If
        End Set
    End Property
    Private _description As String
    Public Property description As String
        Get
            Return _description
        End Get
        Set(value As String)
            If Not Object.Equals(_description, value) Then
                _description = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(description)))
            End If
        End Set
    End Property

    ReadOnly Property stockAvailable As Boolean
        Get
            ' True only for stock strictly above zero; zero or negative stock counts as
            ' unavailable.
            Return _stock > 0
        End Get
    End Property
    Private _stock As Decimal
    Public Property stock As Decimal
        Get
            Return _stock
        End Get
        Set(value As Decimal)
            ' Besides stock, the article and lot number notifications are raised so bindings that
            ' show those objects refresh on stock changes.
            If Not Object.Equals(_stock, value) Then
                _stock = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(stock)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(article)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(articleLotNumber)))
            End If
        End Set
    End Property
    Private _quantity As Decimal
    Public Property quantity As Decimal
        Get
            Return _quantity
        End Get
        Set(value As Decimal)
            If Not Object.Equals(_quantity, value) Then
                _quantity = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(quantity)))
            End If
        End Set
    End Property

    Private _incomingDate As Date = New Date(1900, 1, 1)
    Public Property incomingDate As Date
        Get
            Return _incomingDate
        End Get
        Set(value As Date)
            If Not Object.Equals(_incomingDate, value) Then
                _incomingDate = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(incomingDate)))
            End If
        End Set
    End Property

    Private _productionReturn As Boolean
    Public Property productionReturn As Boolean
        Get
            Return _productionReturn
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_productionReturn, value) Then
                _productionReturn = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(productionReturn)))
            End If
        End Set
    End Property
    Private _palletLocked As Boolean
    Public Property palletLocked As Boolean
        Get
            Return _palletLocked
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_palletLocked, value) Then
                _palletLocked = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(palletLocked)))
            End If
        End Set
    End Property

    Private _stateID As Integer?
    Public Property stateID As Integer?
        Get
            Return _stateID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_stateID, value) Then
                _stateID = value
                Try
                    ' Loads the state at once via the state setter, which then overwrites _stateID
                    ' with the loaded state's ID. A negative ID sets state to Nothing, leaving
                    ' _stateID unchanged. A failed load is logged and the old state object stays.
                    state = If(_stateID < 0, Nothing, ObjectCreationManager.getObjectByID(_stateID, GetType(State), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving state using ID " & _stateID & ". ")
                End Try

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(stateID)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty State rather than Nothing; the getter's ID check lets it replace this
    ''' placeholder once a stateID is known.
    ''' </summary>
    Private _state As New State
    Public Property state As State
        Get
            If (IsNothing(_state) OrElse Not _state.ID.HasValue) And _stateID.HasValue Then
                ' A failed load is not caught here, unlike in the stateID setter, so exceptions
                ' reach the caller.
                Me.state = ObjectCreationManager.getObjectByID(_stateID, GetType(State), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)
            End If
            Return _state
        End Get
        Set(value As State)
            If Not Object.Equals(value, _state) Then
                _state = value
                ' Setting state to Nothing leaves _stateID as it was, so if an ID is still stored
                ' the getter loads that state again on the next read.
                If Not IsNothing(_state) Then
                    _stateID = _state.ID
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(stateID)))
                End If
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(state)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The quantity when the current edit began, so a stock-taking correction can book the
    ''' difference.
    ''' </summary>
    Public Property previousQuantity As Decimal

    Private Sub handleBeginEdit() Handles Me.BegunEdit
        ' Runs on every BegunEdit, so previousQuantity holds the quantity as it was when the
        ' latest edit began.
        previousQuantity = quantity
    End Sub
    Private Sub handleCancelEdit() Handles Me.CanceledEdit
    End Sub
#End Region

    Public Overrides ReadOnly Property translatedDocumentName As String
        Get
            ' For a description "Regal A" and ID 12 this gives the translated table name followed
            ' by "Regal A (ID:12)"; without an ID the parentheses read "(ID:)".
            Return translatedTableName & " " & description & " (ID:" & stockLocationID & ")"
        End Get
    End Property
End Class
