' Represents a type record (text, group, one-letter token, colour) loaded from a database row, and
' supplies shared lookups that fetch type lists by root namespace or type group through
' ObjectCreationManager. The colour is held twice: `_typeColor` is the stored string and
' `_typeColorBrush` is a WPF brush cache derived from it. `typeColor` clears the cache, and
' `isValidColor` or the `typeColorBrush` getter refill it. The lookup properties log failures and
' return empty lists or dictionaries instead of throwing. `getUNCType` and `getStockRotationType`
' map an enum to a token and build an unsaved object when no stored type matches.
Imports System.ComponentModel

<Serializable()> Partial Public Class ObjectType : Inherits BaseClassData

    ''' <summary>
    ''' One-letter token per UNCTypes value; getUNCType compares these, ignoring case, against the
    ''' typeToken of each type in the UNCPath group.
    ''' </summary>
    Public Shared uncTypeTokens As New Dictionary(Of UNCTypes, String) From {
        {UNCTypes.Printer, "P"},
        {UNCTypes.File, "F"},
        {UNCTypes.Report, "R"},
        {UNCTypes.Image, "I"},
        {UNCTypes.Directory, "D"}}

    ''' <summary>
    ''' One-letter token per StockRotationTypes value, used by getStockRotationType in the same way
    ''' for the StockRotation group.
    ''' </summary>
    Public Shared stockRotationTypeTokens As New Dictionary(Of StockRotationTypes, String) From {
        {StockRotationTypes.Incoming, "E"},
        {StockRotationTypes.StorageToProduction, "L"},
        {StockRotationTypes.ProductionToStorage, "P"},
        {StockRotationTypes.StorageToStorage, "U"},
        {StockRotationTypes.Archive, "A"},
        {StockRotationTypes.Transport, "T"},
        {StockRotationTypes.Delete, "X"}}

    Public Overrides ReadOnly Property tableName As String
        Get
            Return DBs.BrisaTecDB.TAB.ObjectType
        End Get
    End Property

    ''' <summary>
    ''' Returns the backing field, so a type that has not been stored yet has no value; Error and
    ''' showCancelButton use this to recognise unsaved objects.
    ''' </summary>
    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _objectTypeID
        End Get
    End Property

    ''' <summary>
    ''' When the flag is set, the object is initialised as new through CreateNewGUIObject; any
    ''' exception there is logged and not rethrown.
    ''' </summary>
    Public Sub New(createNewGuiObject As Boolean)
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject()
            Catch ex As Exception
                logError(ex, "Error creating new GUI object. ", True, False)
            End Try
        End If
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' DBNull ID becomes Nothing and DBNull strings become String.Empty. If reading a column
    ''' throws, the error is logged, fields already assigned keep their values and later ones stay
    ''' unset.
    ''' </summary>
    Public Sub New(objectTypeRow As DataRow)
        MyBase.New(objectTypeRow)
        Try
            With objectTypeRow
                _objectTypeID = If(IsDBNull(.Item("ObjectTypeID")), Nothing, .Item("ObjectTypeID"))
                _typeText = If(IsDBNull(.Item("TypeText")), String.Empty, .Item("TypeText"))
                _typeGroup = If(IsDBNull(.Item("TypeGroup")), String.Empty, .Item("TypeGroup"))
                _typeToken = If(IsDBNull(.Item("TypeToken")), String.Empty, .Item("TypeToken"))
                _typeColor = If(IsDBNull(.Item("TypeColor")), String.Empty, .Item("TypeColor"))
            End With
        Catch ex As Exception
            logError(ex, "Error creating ObjectTypeObject. ", True, False)
        End Try
    End Sub

    Public Overrides Function Save() As Integer?
        ' Passes itself to the base class's Save, which returns the resulting ID.
        Return MyBase.Save(Me)
    End Function

    ''' <summary>
    ''' Marks the object modified, clears the ID through the property so bound views are notified,
    ''' and stamps create and modify time with the same current time.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        _isModified = True
        objectTypeID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub
    ''' <summary>
    ''' Messages are appended with no separator, so an empty result means valid. PropertyChanged is
    ''' raised for the offending property so bound controls re-query their state.
    ''' </summary>
    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim error_msg As String = ""

            ' The name is required only while the object is unsaved. Because the typeText getter
            ' falls back to typeToken, a new type with a token but no text passes this check.
            If Not ID.HasValue AndAlso String.IsNullOrEmpty(typeText) Then
                error_msg += "Die Bezeichnung muss gesetzt sein"
                OnPropertyChanged(Me, New PropertyChangedEventArgs("typeText"))
            End If
            ' isValidColor also parses the colour and caches the brush as a side effect.
            If Not isValidColor Then
                error_msg += "Der Farbcode " & typeColor & " ist kein gültiger Hexwert für eine Farbe."
                OnPropertyChanged(Me, New PropertyChangedEventArgs("typeColor"))
            End If

            Return error_msg
        End Get
    End Property

    Public Property objectTypeID As Integer?
        Get
            Return _objectTypeID
        End Get
        Set(ByVal value As Integer?)
            ' Object.Equals compares the nullable values, so setting the same ID raises no events.
            ' A real change also notifies translatedDocumentName.
            If Not Object.Equals(_objectTypeID, value) Then
                _objectTypeID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("objectTypeID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property typeText As String
        Get
            ' Falls back to the token when no text is set: text "" and token "P" reads as "P". The
            ' setter compares against the raw field, not this fallback.
            If String.IsNullOrEmpty(_typeText) Then
                Return _typeToken
            Else
                Return _typeText
            End If
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_typeText, value) Then
                _typeText = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("typeText"))
            End If
        End Set
    End Property
    Public ReadOnly Property typeTextTranslated As String
        Get
            ' For StockRotation types, typeText is matched against enum member names, e.g.
            ' "Archive" against StockRotationTypes.Archive. On a match with a non-empty
            ' description, the description is returned. A typeText holding anything else,
            ' including a description, goes to GermanDictionary.translate.
            If typeGroup = "StockRotation" Then
                For Each stockRotationType As StockRotationTypes In [Enum].GetValues(GetType(StockRotationTypes))
                    If typeText = stockRotationType.ToString() AndAlso Not String.IsNullOrEmpty(stockRotationType.GetDescription()) Then
                        Return stockRotationType.GetDescription()
                    End If
                Next
            End If

            Return GermanDictionary.translate(typeText)
        End Get
    End Property


    Public Property typeGroup As String
        Get
            Return _typeGroup
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_typeGroup, value) Then
                _typeGroup = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("typeGroup"))
            End If
        End Set
    End Property

    Public Property typeToken As String
        Get
            Return _typeToken
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_typeToken, value) Then
                _typeToken = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("typeToken"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' An empty colour counts as valid. Otherwise the string is parsed with BrushConverter; a
    ''' non-null brush is cached and gives True. A parse exception is logged and gives False.
    ''' </summary>
    Public ReadOnly Property isValidColor As Boolean
        Get
            Try
                If Not String.IsNullOrEmpty(typeColor) Then
                    Dim convertFromString = New System.Windows.Media.BrushConverter().ConvertFromString(_typeColor)
                    _typeColorBrush = CType(convertFromString, System.Windows.Media.Brush)
                    If Not IsNothing(_typeColorBrush) Then
                        Return True
                    End If
                Else
                    Return True
                End If
            Catch ex As Exception
                logError(ex, "Invalid Color Conversion: " & _typeColor & Environment.NewLine, True, False)
            End Try
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Cached brush for _typeColor; typeColor's setter resets it to Nothing so the next read
    ''' re-parses.
    ''' </summary>
    Private _typeColorBrush As System.Windows.Media.Brush

    Public Property typeColorBrush As System.Windows.Media.Brush
        Get
            Try
                ' Parses lazily only when no brush is cached and a colour string exists. On
                ' failure it returns White without caching, so each later read parses and logs
                ' again.
                If IsNothing(_typeColorBrush) AndAlso Not String.IsNullOrEmpty(_typeColor) Then
                    Dim convertFromString = New System.Windows.Media.BrushConverter().ConvertFromString(_typeColor)
                    _typeColorBrush = CType(convertFromString, System.Windows.Media.Brush)
                End If
            Catch ex As Exception
                logError(ex, "Invalid Color Conversion: " & _typeColor & Environment.NewLine, True, False)
                Return System.Windows.Media.Brushes.White
            End Try
            Return _typeColorBrush
        End Get
        Set(ByVal value As System.Windows.Media.Brush)
            ' Assigning a brush writes its converter string form back into _typeColor. Assigning
            ' Nothing clears only the cache, so the next get rebuilds the brush from the unchanged
            ' string.
            If Not Object.Equals(_typeColorBrush, value) Then
                _typeColorBrush = value
                If Not IsNothing(_typeColorBrush) Then
                    _typeColor =
                        New System.Windows.Media.BrushConverter().ConvertToString(_typeColorBrush)
                    OnPropertyChanged(Me, New PropertyChangedEventArgs("typeColor"))
                End If

                OnPropertyChanged(Me, New PropertyChangedEventArgs("typeColorBrush"))
            End If
        End Set
    End Property

    Private _typeColor As String

    Public Property typeColor As String
        Get
            Return _typeColor
        End Get
        Set(ByVal value As String)
            ' Stored upper-case, so "#ff0000" is kept as "#FF0000". Any change drops the cached
            ' brush and notifies both colour properties.
            If Not Object.Equals(_typeColor, value) Then
                If Not IsNothing(value) Then
                    _typeColor = value.ToUpper
                Else
                    _typeColor = Nothing
                End If

                _typeColorBrush = Nothing
                OnPropertyChanged(Me, New PropertyChangedEventArgs("typeColor"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("typeColorBrush"))
            End If
        End Set
    End Property

    Public ReadOnly Property hasColor As Boolean
        Get
            ' Reading typeColorBrush triggers the lazy parse. It is False for an empty colour, but
            ' True for an unparsable one because that path returns White.
            Return Not IsNothing(typeColorBrush)
        End Get
    End Property

    Public ReadOnly Property showCancelButton As Boolean
        Get
            ' True only for an unsaved type, one without an ID.
            If Not ID.HasValue Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Loads every ObjectType for the given root namespace. An empty result is logged as an error,
    ''' and on any path that does not return the loaded list a new empty list is returned, never
    ''' Nothing.
    ''' </summary>
    Public Shared ReadOnly Property getFullTypeList(ByVal RNS As String) As List(Of ObjectType)
        Get
            Try
                Dim thisTypeList = ObjectCreationManager.getObjectList(GetType(ObjectType), RNS, False, False, True).Cast(Of ObjectType).ToList()
                If Not IsNothing(thisTypeList) AndAlso thisTypeList.Count > 0 Then
                    Return thisTypeList
                Else
                    logError(Nothing, "No types found for RNS " & RNS & ".", True, False)
                End If
            Catch ex As Exception
                logError(ex,
                         RNS & "RNS: Typelist could not be retrieved: ", True, False)
            End Try

            Return New List(Of ObjectType)
        End Get

    End Property

    Public Shared ReadOnly Property getTypeListForTypeGroup(ByVal TypeGroup As String,
                                                            Optional ByVal RootNameSpace As String = Nothing,
                                                            Optional ByVal useSQLQuery As Boolean = False) As List(Of ObjectType)
        Get
            Try
                ' An empty or missing namespace falls back to the configured root namespace before
                ' filtering on the typeGroup property.
                If String.IsNullOrEmpty(RootNameSpace) Then
                    RootNameSpace = Configs.BrisaTecConfig.RootNameSpace
                End If
                Dim thisTypeList = ObjectCreationManager.getListByFilter(TypeGroup, "typeGroup", GetType(ObjectType),
                                                                         RootNameSpace, useSQLQuery).Cast(Of ObjectType) _
                    .ToList()
                If Not IsNothing(thisTypeList) AndAlso thisTypeList.Count > 0 Then
                    Return thisTypeList
                Else
                    ' An empty group is only a debug message here, unlike getFullTypeList, which
                    ' logs it as an error.
                    logDebug("No types found for typegroup " & TypeGroup & ".", True, Nothing)
                End If
            Catch ex As Exception
                logError(ex,
                         "TypeList could not be retrieved: " & TypeGroup, True, False)
            End Try

            Return New List(Of ObjectType)
        End Get

    End Property

    Public Shared ReadOnly Property typeListsPerGroup(Optional RNS As String = Nothing) As Dictionary(Of String, List(Of ObjectType))
        Get
            Try
                Dim typeLists As New Dictionary(Of String, List(Of ObjectType))

                ' Without a namespace, the default comes from a freshly constructed ObjectType's
                ' RootNameSpace.
                If IsNothing(RNS) Then
                    RNS = New ObjectType().RootNameSpace
                End If

                Dim allTypes = ObjectCreationManager.getObjectList(GetType(ObjectType), RNS, False, False, True).Cast(Of ObjectType).ToList()

                For Each objectTypeObject As ObjectType In allTypes
                    ' Types whose group is Nothing are skipped. Rows loaded with a DBNull group
                    ' carry String.Empty, so they are collected under the "" key.
                    If Not IsNothing(objectTypeObject.typeGroup) Then
                        If Not typeLists.ContainsKey(objectTypeObject.typeGroup) Then
                            typeLists.Add(objectTypeObject.typeGroup, New List(Of ObjectType))
                        End If

                        typeLists(objectTypeObject.typeGroup).Add(objectTypeObject)
                    End If
                Next

                For Each groupName As String In {"Article",
                    "CostType",
                    "ExternalArticle",
                    "UNCPath",
                    "Customer",
                    "CustomerMed",
                    "StockRotation",
                    "Appointment",
                    "OpenItemCred"}
                    ' Only for the configured root namespace, each listed group is added as an
                    ' empty list when no type exists for it, so those groups appear even with no
                    ' entries.
                    If Object.Equals(RNS, Configs.BrisaTecConfig.RootNameSpace) AndAlso Not typeLists.ContainsKey(groupName) Then
                        typeLists.Add(groupName, New List(Of ObjectType))
                    End If
                Next
                ' The groups are rebuilt in key order. Any exception falls through to the empty
                ' dictionary below.
                Return typeLists.OrderBy(Function(x) x.Key).ToDictionary(Function(x) x.Key, Function(x) x.Value)
            Catch ex As Exception
                logError(ex,
                         "Failed to retrieve TypeList for all typegroups for RNS " & RNS, True, False)
            End Try
            Return New Dictionary(Of String, List(Of ObjectType))
        End Get

    End Property

    Public Shared ReadOnly Property getUNCType(ByVal UNCType As UNCTypes) As ObjectType
        Get
            ' Item throws KeyNotFoundException for a value missing from uncTypeTokens; this
            ' happens before the try-free lookup below and is not caught here.
            Dim thisUNCName = uncTypeTokens.Item(UNCType)
            Dim resultType As ObjectType = Nothing
            ' The UNCPath table-name constant doubles as the type group name, and the lookup
            ' always uses the configured root namespace.
            Dim typeList = getTypeListForTypeGroup(DBs.BrisaTecDB.TAB.UNCPath,
                                                   Configs.BrisaTecConfig.RootNameSpace)
            If Not IsNothing(typeList) AndAlso typeList.Count > 0 Then
                resultType = typeList.Find(Function(x As ObjectType) _
                                               String.Equals(x.typeToken, thisUNCName, StringComparison.CurrentCultureIgnoreCase))
                ' No stored type has the token. A new, unsaved type is built with _beginEdit set
                ' first, the token, the group and the enum description as text; it is not saved
                ' here.
                If IsNothing(resultType) Then
                    resultType = New ObjectType() With {
                            ._beginEdit = True,
                            .typeToken = thisUNCName,
                            .typeGroup = DBs.BrisaTecDB.TAB.UNCPath,
                            .typeText = UNCType.GetDescription
                        }
                End If
            Else
                resultType = New ObjectType() With {
                        ._beginEdit = True,
                        .typeToken = thisUNCName,
                        .typeGroup = DBs.BrisaTecDB.TAB.UNCPath,
                        .typeText = UNCType.GetDescription
                    }
            End If
            Return resultType
        End Get
    End Property

    Public Shared ReadOnly Property getStockRotationType(ByVal stockRotationType As StockRotationTypes) As ObjectType
        Get
            ' Same lookup as getUNCType, but with stockRotationTypeTokens and the StockRotation
            ' group; an unmapped value throws KeyNotFoundException.
            Dim thisStockRotationType = stockRotationTypeTokens.Item(stockRotationType)
            Dim resultType As ObjectType = Nothing
            Dim typeList = getTypeListForTypeGroup(DBs.BrisaTecDB.TAB.StockRotation,
                                                   Configs.BrisaTecConfig.RootNameSpace)
            ' Tokens are compared case-insensitively, so a stored "e" matches Incoming's "E".
            If Not IsNothing(typeList) AndAlso typeList.Count > 0 Then
                resultType = typeList.Find(Function(x As ObjectType) _
                                               String.Equals(x.typeToken, thisStockRotationType,
                                                             StringComparison.CurrentCultureIgnoreCase))
                If IsNothing(resultType) Then
                    resultType = New ObjectType() With {
                            ._beginEdit = True,
                            .typeToken = thisStockRotationType,
                            .typeGroup = DBs.BrisaTecDB.TAB.StockRotation,
                            .typeText = stockRotationType.GetDescription()
                        }
                End If
            Else
                ' Only an empty group is logged. A group that exists but lacks this token creates
                ' the new object silently.
                logDebug(
                    "StockRotationType " & stockRotationType.ToString() & " not found, creating new one..", True, Nothing)
                resultType = New ObjectType() With {
                        ._beginEdit = True,
                        .typeToken = thisStockRotationType,
                        .typeGroup = DBs.BrisaTecDB.TAB.StockRotation,
                        .typeText = stockRotationType.GetDescription()
                    }
            End If
            Return resultType
        End Get
    End Property

    ''' <summary>
    ''' Maps each article type to a one-letter token. Any value not listed falls into Case Else and
    ''' returns an empty string.
    ''' </summary>
    Public Shared ReadOnly Property getArticleTypeToken(ByVal articleType As ArticleTypes) As String
        Get
            Dim result As String = ""
            Select Case articleType
                Case ObjectType.ArticleTypes.Artikel
                    result = "D"
                Case ObjectType.ArticleTypes.Seriennummer
                    result = "S"
                Case ObjectType.ArticleTypes.KeinLager
                    result = "V"
                Case ObjectType.ArticleTypes.Text
                    result = "T"
                Case ObjectType.ArticleTypes.Chargen
                    result = "L"
                Case ObjectType.ArticleTypes.StücklisteOhneLager
                    result = "P"
                Case ObjectType.ArticleTypes.Arbeitszeit
                    result = "W"
                Case ObjectType.ArticleTypes.Rezept
                    result = "R"
                Case ObjectType.ArticleTypes.Zuzahlung
                    result = "C"
                Case ObjectType.ArticleTypes.Eigenanteil
                    result = "E"
                Case ObjectType.ArticleTypes.EigenanteilFix
                    result = "F"
                Case Else
            End Select

            Return result
        End Get
    End Property

End Class
