Imports BrisaTec.DBs

''' <summary>
''' An article of the stock: number, description and a one-letter type token. Lot articles
''' (token L) carry a lot number on every stock location. The stock is not stored on the article;
''' it is the sum over the locations that hold it.
''' </summary>
<Serializable>
Public Class Article
    Inherits BaseClassData

    ''' <summary>
    ''' The type letters, as ObjectType.getArticleTypeToken gives them for ObjectType.ArticleTypes.
    ''' </summary>
    Enum TypeToken
        D
        S
        V
        T
        L
        P
        W
        R
        C
        E
        F
    End Enum

    Public Overrides ReadOnly Property tableName As String
        Get
            Return BrisaTecDB.TAB.Article
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _articleID
        End Get
    End Property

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

    Sub New(articleRow As DataRow)
        MyBase.New(articleRow)
        Try
            With articleRow
                ' Fields are set directly, so no PropertyChanged events fire while loading. The
                ' State is loaded when it is first read.
                _articleID = If(IsDBNull(.Item("ArticleID")), Nothing, .Item("ArticleID"))
                _articleNo = If(IsDBNull(.Item("ArticleNo")), String.Empty, .Item("ArticleNo"))
                _description = If(IsDBNull(.Item("Description")), String.Empty, .Item("Description"))
                _articleTypeToken = If(IsDBNull(.Item("ArticleTypeToken")), String.Empty, .Item("ArticleTypeToken"))
                _stateID = If(IsDBNull(.Item("StateID")), Nothing, .Item("StateID"))
                _quantityUnit = If(IsDBNull(.Item("QuantityUnit")), String.Empty, .Item("QuantityUnit"))

                AcceptChanges()
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating articleObject. ")
        End Try
    End Sub

    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        ' A new object counts as modified from the start, before the user edits anything.
        MyBase._isModified = True
        articleID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim errorMessage As String = ""
            ' An empty result means the object is valid.
            If String.IsNullOrEmpty(articleNo) Then errorMessage = errorMessage & "Artikelnummer darf nicht leer sein."
            Return errorMessage
        End Get
    End Property

#Region "Properties"

    Private _articleID As Integer?
    Public Property articleID As Integer?
        Get
            Return _articleID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_articleID, value) Then
                _articleID = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(articleID)))
            End If
        End Set
    End Property

    Private _articleNo As String = String.Empty
    Public Property articleNo As String
        Get
            Return _articleNo
        End Get
        Set(value As String)
            If Not Object.Equals(_articleNo, value) Then
                _articleNo = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(articleNo)))
            End If
        End Set
    End Property

    Private _description As String = String.Empty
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

    ''' <summary>
    ''' One letter of TypeToken, for example "L" for a lot article.
    ''' </summary>
    Private _articleTypeToken As String = String.Empty
    Public Property articleTypeToken As String
        Get
            Return _articleTypeToken
        End Get
        Set(value As String)
            If Not Object.Equals(_articleTypeToken, value) Then
                _articleTypeToken = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(articleTypeToken)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(isLotNumberArticle)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Articles of type L (ObjectType.ArticleTypes.Chargen) are stored with a lot number.
    ''' </summary>
    Public ReadOnly Property isLotNumberArticle As Boolean
        Get
            Return String.Equals(_articleTypeToken, TypeToken.L.ToString, StringComparison.OrdinalIgnoreCase)
        End Get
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
                    state = If(_stateID < 0, Nothing, ObjectCreationManager.getObjectByID(_stateID, GetType(State), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving state using ID " & _stateID & ". ")
                End Try

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(stateID)))
            End If
        End Set
    End Property

    Private _state As State
    Public Property state As State
        Get
            If (IsNothing(_state) OrElse Not _state.ID.HasValue) And _stateID.HasValue Then
                Me.state = ObjectCreationManager.getObjectByID(_stateID, GetType(State), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)
            End If
            Return _state
        End Get
        Set(value As State)
            If Not Object.Equals(value, _state) Then
                _state = value
                ' Assigning Nothing keeps the old stateID.
                If Not IsNothing(_state) Then
                    _stateID = _state.ID
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(stateID)))
                End If
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(state)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The stock locations that hold this article, read from the database on every access. Empty
    ''' for an unsaved article.
    ''' </summary>
    Public ReadOnly Property stockLocationList As List(Of StockLocation)
        Get
            If _articleID.HasValue Then
                Try
                    Return ObjectCreationManager.getListByFilter("ArticleID = " & _articleID.Value, GetType(StockLocation), RootNameSpace).Cast(Of StockLocation).ToList
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving stock locations of article " & _articleNo & ". ")
                End Try
            End If
            Return New List(Of StockLocation)
        End Get
    End Property

    ''' <summary>
    ''' Pallets in stock: the sum of the locations' stock.
    ''' </summary>
    Public ReadOnly Property stock As Decimal
        Get
            Return stockLocationList.Sum(Function(x) x.stock)
        End Get
    End Property

    ''' <summary>
    ''' Pieces in stock: the sum of the locations' quantity.
    ''' </summary>
    Public ReadOnly Property totalQuantity As Decimal
        Get
            Return stockLocationList.Sum(Function(x) x.quantity)
        End Get
    End Property

    ReadOnly Property stockAvailable As Boolean
        Get
            Return stock > 0
        End Get
    End Property

    Private _quantityUnit As String = String.Empty
    ''' <summary>
    ''' The unit the stock is counted in (column "Einheit" of the inventory list).
    ''' </summary>
    Public Property quantityUnit As String
        Get
            Return _quantityUnit
        End Get
        Set(value As String)
            If Not Object.Equals(_quantityUnit, value) Then
                _quantityUnit = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(quantityUnit)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The German name of this article's type (column "Artikelgruppe" of the inventory list).
    ''' </summary>
    Public ReadOnly Property articleTypeTranslated As String
        Get
            Return Article.articleTypeTranslated(articleTypeToken)
        End Get
    End Property

    ''' <summary>
    ''' Last change of the article, as the inventory list shows it.
    ''' </summary>
    Public ReadOnly Property lastChangedFormatted As String
        Get
            Return modifyTime.ToString("dd.MM.yyyy HH:mm")
        End Get
    End Property

    ''' <summary>
    ''' The colour of the article's state behind its number in the inventory list; transparent for
    ''' a state without colour.
    ''' </summary>
    Public ReadOnly Property articleStateTranslatedBackgroundBrush As System.Windows.Media.Brush
        Get
            If Not IsNothing(state) AndAlso state.hasColor Then Return state.stateColorBrush
            Return System.Windows.Media.Brushes.Transparent
        End Get
    End Property

    Public ReadOnly Property articleStateTranslatedForegroundBrush As System.Windows.Media.Brush
        Get
            Return System.Windows.Media.Brushes.Black
        End Get
    End Property

#End Region

#Region "Shared helpers"

    ''' <summary>
    ''' The German name of an article type token, from the Description of the matching
    ''' ObjectType.ArticleTypes member: "L" gives "Chargen". An unknown token is returned as it is.
    ''' </summary>
    Public Shared ReadOnly Property articleTypeTranslated(token As String) As String
        Get
            For Each articleType As ObjectType.ArticleTypes In [Enum].GetValues(GetType(ObjectType.ArticleTypes))
                If Not String.IsNullOrEmpty(token) AndAlso String.Equals(ObjectType.getArticleTypeToken(articleType), token, StringComparison.OrdinalIgnoreCase) Then
                    Return articleType.GetDescription()
                End If
            Next
            Return token
        End Get
    End Property

    ''' <summary>
    ''' The type token for a type text: the token letter itself, the German type name
    ''' (articleTypeTranslated) or the ObjectType.ArticleTypes member name, ignoring case and
    ''' surrounding blanks. "Chargen", "l" and "L" all give "L". Unknown text gives "".
    ''' </summary>
    Public Shared Function getTypeToken(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return String.Empty
        Dim typeText As String = text.Trim
        For Each token As TypeToken In [Enum].GetValues(GetType(TypeToken))
            If String.Equals(typeText, token.ToString, StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(typeText, articleTypeTranslated(token.ToString), StringComparison.CurrentCultureIgnoreCase) Then
                Return token.ToString
            End If
        Next
        For Each articleType As ObjectType.ArticleTypes In [Enum].GetValues(GetType(ObjectType.ArticleTypes))
            If String.Equals(typeText, articleType.ToString, StringComparison.CurrentCultureIgnoreCase) Then
                Return ObjectType.getArticleTypeToken(articleType)
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Makes an imported description one clean line: line breaks, tabs and other control
    ''' characters become <paramref name="replacement"/>, and blanks at both ends are removed.
    ''' "Schraube" + CRLF + "M8" with " " gives "Schraube M8".
    ''' </summary>
    Public Shared Function sanitizeDescription(text As String, replacement As String) As String
        If IsNothing(text) Then Return String.Empty
        Dim result As New System.Text.StringBuilder
        For Each c As Char In text.Replace(vbCrLf, replacement)
            If Char.IsControl(c) Then
                result.Append(replacement)
            Else
                result.Append(c)
            End If
        Next
        Return result.ToString.Trim
    End Function

#End Region

End Class
