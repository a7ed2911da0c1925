Imports System.ComponentModel
Imports System.Text.RegularExpressions

''' <summary>
''' The lot (Charge) of a pallet of a lot article, with its expiry date. It is booked in with the
''' incoming stock movement and booked out (outgoingDate, outgoingStockRotation) when the pallet
''' goes to production or its stock is cleared.
''' A lot number starts with L. In the known format the L is followed by the year code letter
''' (one of SystemOptionsManager.LotNumberYearCode) and the day of the year: "LB123" is day 123
''' of the year coded B. lotNumberValue and yearLotLetterIndex are read from that format and are
''' Nothing for lot numbers in any other format.
''' </summary>
<Serializable>
Public Class ArticleLotNumber
    Inherits ArticleTrackingNumber

    Public Const LOTNUMBER_PREFIX As String = "L"

    Public Overrides ReadOnly Property tableName As String
        Get
            Return "ArticleLotNumber"
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _articleLotNumberID
        End Get
    End Property

    Private _articleLotNumberID As Integer?
    Private _lotNumber As String = String.Empty

    Sub New()
        MyBase.New()
    End Sub

    Sub New(createNewGuiObject As Boolean)
        MyBase.New()
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject()
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ")
            End Try
        End If
    End Sub

    Sub New(articleLotNumberRow As DataRow)
        MyBase.New(articleLotNumberRow)
        Try
            With articleLotNumberRow
                ' Fields are set directly, so no PropertyChanged events fire while loading. The
                ' article and the stock movements are loaded when they are first read.
                _articleLotNumberID = If(IsDBNull(.Item("ArticleLotNumberID")), Nothing, .Item("ArticleLotNumberID"))
                _lotNumber = If(IsDBNull(.Item("LotNumber")), String.Empty, .Item("LotNumber"))
                _articleID = If(IsDBNull(.Item("ArticleID")), Nothing, .Item("ArticleID"))
                _incomingStockRotationID = If(IsDBNull(.Item("IncomingStockRotationID")), Nothing, .Item("IncomingStockRotationID"))
                _outgoingStockRotationID = If(IsDBNull(.Item("OutgoingStockRotationID")), Nothing, .Item("OutgoingStockRotationID"))
                _expirationDate = If(IsDBNull(.Item("ExpirationDate")), Nothing, .Item("ExpirationDate"))
                _outgoingDate = If(IsDBNull(.Item("OutgoingDate")), Nothing, .Item("OutgoingDate"))

                AcceptChanges()
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating ArticleLotNumberObject. ")
        End Try
    End Sub

    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        MyBase._isModified = True
        articleLotNumberID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    ''' <summary>
    ''' An empty string means the record is valid. Only a missing lot number is an error here, so
    ''' lots stored in another format can still be booked out.
    ''' </summary>
    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim errorMessage As String = ""
            If String.IsNullOrEmpty(lotNumber) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(lotNumber)))
                errorMessage &= "Chargennummer darf nicht leer sein." & Environment.NewLine
            End If
            Return errorMessage
        End Get
    End Property

    ''' <summary>
    ''' Returns "" for a usable lot number, else the warning to show. A lot number is required,
    ''' starts with L and holds only letters and digits: "LB123" is valid, "B123", "L B12" and
    ''' "L-123" are not. Case does not matter.
    ''' </summary>
    Public Shared Function checkIsValidLotNumber(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then
            Return "Bitte die Chargennummer angeben."
        End If
        If Not text.StartsWith(LOTNUMBER_PREFIX, StringComparison.OrdinalIgnoreCase) Then
            Return "Chargennummer '" & text & "' ist ungültig: sie muss mit '" & LOTNUMBER_PREFIX & "' beginnen."
        End If
        If Not text.All(Function(c) Char.IsLetterOrDigit(c)) Then
            Return "Chargennummer '" & text & "' ist ungültig: sie darf nur Buchstaben und Ziffern enthalten."
        End If
        Return ""
    End Function

#Region "Properties"

    Public Property articleLotNumberID As Integer?
        Get
            Return _articleLotNumberID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_articleLotNumberID, value) Then
                _articleLotNumberID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(articleLotNumberID)))
            End If
        End Set
    End Property

    Public Property lotNumber As String
        Get
            Return _lotNumber
        End Get
        Set(value As String)
            If Not Object.Equals(_lotNumber, value) Then
                _lotNumber = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(lotNumber)))
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(lotNumberValue)))
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(yearLotLetterIndex)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is an alias for lotNumber.
    ''' </summary>
    Public Overrides Property trackingNumber As String
        Get
            Return lotNumber
        End Get
        Set(value As String)
            lotNumber = value
            OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(trackingNumber)))
        End Set
    End Property

    ''' <summary>
    ''' L, the year code letter and the day number, ignoring case.
    ''' </summary>
    Private Shared ReadOnly knownLotNumberFormat As New Regex("^L([A-Z])(\d+)$", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' The day number of a lot number in the known format: "LB123" gives 123. The lowest one is
    ''' the oldest lot of a year.
    ''' </summary>
    Public ReadOnly Property lotNumberValue As Integer?
        Get
            Dim lotMatch As Match = knownLotNumberFormat.Match(If(_lotNumber, String.Empty))
            Dim dayNumber As Integer
            If lotMatch.Success AndAlso Integer.TryParse(lotMatch.Groups(2).Value, dayNumber) Then
                Return dayNumber
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The position of the lot number's year letter in SystemOptionsManager.LotNumberYearCodeArray
    ''' (oldest year first): with the year code "A,B,C", "LB123" gives 1. Nothing when the letter is
    ''' not in the year code.
    ''' </summary>
    Public ReadOnly Property yearLotLetterIndex As Integer?
        Get
            Dim lotMatch As Match = knownLotNumberFormat.Match(If(_lotNumber, String.Empty))
            If lotMatch.Success Then
                Dim letterIndex As Integer = Array.FindIndex(SystemOptionsManager.LotNumberYearCodeArray, Function(x) String.Equals(x.Trim, lotMatch.Groups(1).Value, StringComparison.OrdinalIgnoreCase))
                If letterIndex >= 0 Then
                    Return letterIndex
                End If
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' A lot stored without expiry reads as a date before 1900.
    ''' </summary>
    Public Property expirationDate As Date
        Get
            Return _expirationDate.GetValueOrDefault
        End Get
        Set(value As Date)
            If Not Object.Equals(_expirationDate, value) Then
                _expirationDate = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(expirationDate)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' When the lot was booked out. Before 1950 (never set, or stored as the null date 1900-01-01)
    ''' the lot is still in stock.
    ''' </summary>
    Public Property outgoingDate As Date
        Get
            Return _outgoingDate.GetValueOrDefault
        End Get
        Set(value As Date)
            If Not Object.Equals(_outgoingDate, value) Then
                _outgoingDate = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(outgoingDate)))
            End If
        End Set
    End Property

    Private _article As Article
    Public Property article As Article
        Get
            If (IsNothing(_article) OrElse Not _article.ID.HasValue) AndAlso _articleID.HasValue Then
                Try
                    _article = If(_articleID < 0, Nothing, ObjectCreationManager.getObjectByID(_articleID, GetType(Article), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving Article using ID " & _articleID & ". ")
                End Try
            End If
            Return _article
        End Get
        Set(value As Article)
            If Not Object.Equals(_article, value) Then
                _article = value
                _articleID = If(IsNothing(value), New Integer?, value.ID)
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(articleID)))
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(article)))
            End If
        End Set
    End Property

    Public Property incomingStockRotationID As Integer?
        Get
            Return _incomingStockRotationID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_incomingStockRotationID, value) Then
                _incomingStockRotationID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(incomingStockRotationID)))
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(incomingStockRotation)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The movement that booked the lot in. It is loaded by incomingStockRotationID on first read.
    ''' </summary>
    Private _incomingStockRotation As StockRotation
    Public Property incomingStockRotation As StockRotation
        Get
            If (IsNothing(_incomingStockRotation) OrElse Not _incomingStockRotation.ID.HasValue) AndAlso _incomingStockRotationID.HasValue Then
                Try
                    _incomingStockRotation = ObjectCreationManager.getObjectByID(_incomingStockRotationID, GetType(StockRotation), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving incoming StockRotation using ID " & _incomingStockRotationID & ". ")
                End Try
            End If
            Return _incomingStockRotation
        End Get
        Set(value As StockRotation)
            If Not Object.Equals(_incomingStockRotation, value) Then
                _incomingStockRotation = value
                _incomingStockRotationID = If(IsNothing(value), New Integer?, value.ID)
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(incomingStockRotationID)))
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(incomingStockRotation)))
            End If
        End Set
    End Property

    Public Property outgoingStockRotationID As Integer?
        Get
            Return _outgoingStockRotationID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_outgoingStockRotationID, value) Then
                _outgoingStockRotationID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(outgoingStockRotationID)))
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(outgoingStockRotation)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The movement that booked the lot out. It is loaded by outgoingStockRotationID on first read.
    ''' </summary>
    Private _outgoingStockRotation As StockRotation
    Public Property outgoingStockRotation As StockRotation
        Get
            If (IsNothing(_outgoingStockRotation) OrElse Not _outgoingStockRotation.ID.HasValue) AndAlso _outgoingStockRotationID.HasValue Then
                Try
                    _outgoingStockRotation = ObjectCreationManager.getObjectByID(_outgoingStockRotationID, GetType(StockRotation), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving outgoing StockRotation using ID " & _outgoingStockRotationID & ". ")
                End Try
            End If
            Return _outgoingStockRotation
        End Get
        Set(value As StockRotation)
            If Not Object.Equals(_outgoingStockRotation, value) Then
                _outgoingStockRotation = value
                _outgoingStockRotationID = If(IsNothing(value), New Integer?, value.ID)
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(outgoingStockRotationID)))
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(outgoingStockRotation)))
            End If
        End Set
    End Property

#End Region

End Class
