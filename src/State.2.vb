' Provides the State entity: a named, coloured status that belongs to a state group such as
' "Request" or "StockRotation". It maps table rows into fields, tracks edits through the
' BaseClassData change-notification members, and validates itself through Error. Its shared
' getters keep one cache of every State across all groups and look up a group's entry by enum
' name, creating the entry when it is missing. Display text comes from the German StateTranslation
' table, and the colour is kept both as a string and as a lazily built WPF Brush.
Imports System.ComponentModel

<Serializable()>
Partial Public Class State
    Inherits BaseClassData

    ''' <summary>
    ''' Keys are enum member names, which are the same strings the shared getters store in
    ''' stateText. Lookups use the default case-sensitive comparer, so a stateText of "open" is not
    ''' translated and is shown as-is.
    ''' </summary>
    Public Shared StateTranslation As New Dictionary(Of String, String) From {
        {DefaultStates.None.ToString, ""},
        {DefaultStates.Open.ToString, "Offen"},
        {DefaultStates.Closed.ToString, "Geschlossen"},
        {DefaultStates.Locked.ToString, "Gesperrt"},
        {DefaultStates.Preliminary.ToString, "Vorläufig"},
        {DefaultStates.Notification.ToString, "Hinweis"},
        {StockRotation.StockRotationTypes.IncomingStock.ToString, "Eingang -> Lager"},
        {StockRotation.StockRotationTypes.StockToProduction.ToString, "Lager -> Produktion"},
        {StockRotation.StockRotationTypes.IncomingToProduction.ToString, "Eingang -> Produktion"},
        {StockRotation.StockRotationTypes.ProductionReturn.ToString, "Produktion -> Lager (zurück)"},
        {StockRotation.StockRotationTypes.StockTaking.ToString, "Inventur"}
    }

    Public Overrides ReadOnly Property tableName As String
        Get
            Return "State"
        End Get
    End Property

    ''' <summary>
    ''' With False this gives the same blank object as the parameterless constructor. A failure
    ''' while initialising is logged, not thrown, so the caller still gets an instance.
    ''' </summary>
    Public Sub New(createNewGuiObject As Boolean)
        If createNewGuiObject Then
            Try
                CreateNewGUIObject()
            Catch ex As Exception
                logManager.logError(ex, "Error creating new GUI object. ", True)
            End Try
        End If
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Fields are assigned directly instead of through the properties, so no PropertyChanged events
    ''' fire while loading. DBNull becomes Nothing for IDs, numbers and dates, and String.Empty for
    ''' text columns.
    ''' </summary>
    Public Sub New(stateRow As DataRow)
        Try
            With stateRow
                _stateID = If(IsDBNull(.Item("StateID")), Nothing, .Item("StateID"))
                _stateText = If(IsDBNull(.Item("StateText")), String.Empty, .Item("StateText"))
                _groupOrder = If(IsDBNull(.Item("GroupOrder")), Nothing, .Item("GroupOrder"))
                _stateGroup = If(IsDBNull(.Item("StateGroup")), String.Empty, .Item("StateGroup"))
                _stateColor = If(IsDBNull(.Item("StateColor")), String.Empty, .Item("StateColor"))
                _modifyTime = If(IsDBNull(.Item("ModifyTime")), Nothing, .Item("ModifyTime"))
                _createTime = If(IsDBNull(.Item("CreateTime")), Nothing, .Item("CreateTime"))

                _modifiedByString = If(IsDBNull(.Item("ModifiedBy")), String.Empty, .Item("ModifiedBy"))
                _createdByString = If(IsDBNull(.Item("CreatedBy")), String.Empty, .Item("CreatedBy"))
            End With
            ' Runs only after every column has been read. If a column is missing, the exception
            ' skips this call and leaves the object partly filled; the error is logged.
            AcceptChanges()
        Catch ex As Exception
            logManager.logError(ex, "Error creating State object. ", True)
        End Try
    End Sub

    Public Overrides Function Save() As Integer?
        ' Hands the instance to the base Save overload, which returns the saved ID or Nothing.
        Return Save(CType(Me, BaseClassData))
    End Function

    ''' <summary>
    ''' Marks the object as modified and clears the ID so that it counts as new, then stamps both
    ''' timestamps with the current local time.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject()
        _isModified = True

        stateID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    ''' <summary>
    ''' Excluded from serialization, so a deserialized State has no ID.
    ''' </summary>
    <NonSerialized>
    Private _stateID As Integer?
    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _stateID
        End Get
    End Property
    ''' <summary>
    ''' States carry no reference. The getter always returns Nothing, and the setter discards its
    ''' value.
    ''' </summary>
    Public Overrides Property referencedID As Integer?
        Get
            Return Nothing
        End Get
        Set(value As Integer?)
        End Set
    End Property

    ''' <summary>
    ''' Backed by the same field as stateGroup, so setting either one changes both. Each setter
    ''' raises an event only for its own property name.
    ''' </summary>
    Public Overrides Property referencedTable As String
        Get
            Return _stateGroup
        End Get
        Set(value As String)
            If Not String.Equals(_stateGroup, value) Then
                _stateGroup = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(referencedTable)))
            End If
        End Set
    End Property
    Public Overrides Property referencedObject As BaseClassData
        Get
            Return Nothing
        End Get
        Set(value As BaseClassData)
        End Set
    End Property
    ''' <summary>
    ''' Returns one line per failed rule, and an empty string when the object is valid. It also
    ''' raises PropertyChanged for each failing field so that bound views refresh. A groupOrder of
    ''' Nothing passes, because Nothing &lt; 0 evaluates to Nothing, which If treats as False.
    ''' </summary>
    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim returnError As String = ""
            If String.IsNullOrEmpty(stateText) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(stateText)))
                returnError &= "StateText cannot be empty." & Environment.NewLine
            End If
            If groupOrder < 0 Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(groupOrder)))
                returnError &= "GroupOrder cannot be below 0." & Environment.NewLine
            End If
            If String.IsNullOrEmpty(stateGroup) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(stateGroup)))
                returnError &= "StateGroup cannot be empty." & Environment.NewLine
            End If
            Return returnError
        End Get
    End Property

    Public Property stateID As Integer?
        Get
            Return _stateID
        End Get
        Set(value As Integer?)
            If Not Equals(_stateID, value) Then
                _stateID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(stateID)))
            End If
        End Set
    End Property

    <NonSerialized>
    Private Shared _stateAutoCompleteList As List(Of State)
    ''' <summary>
    ''' Fills the shared cache on first use, or again when it is empty, and returns a new list of
    ''' stateText values on every call.
    ''' </summary>
    Public ReadOnly Property stateAutoCompleteStringList
        Get
            Dim autoCompleteList As New List(Of String)
            If IsNothing(_stateAutoCompleteList) OrElse _stateAutoCompleteList.Count = 0 Then
                _stateAutoCompleteList = ObjectCreationManager.getListByFilter("Customer", "stateGroup", GetType(State), RootNameSpace, "").Cast(Of State).ToList
            End If
            For Each customer As State In _stateAutoCompleteList
                autoCompleteList.Add(customer.stateText)
            Next
            Return autoCompleteList
        End Get
    End Property

    <NonSerialized>
    Private Shared _stateList As List(Of State)

    ''' <summary>
    ''' All groups are cached together and filtered per call. Of the states saved after the first
    ''' load, only those getState creates are added to this cache. The result is never Nothing: an
    ''' empty list comes back when nothing matches or loading fails.
    ''' </summary>
    Public Shared ReadOnly Property getFullStateList(stateGroupName As String) As List(Of State)
        Get
            Try
                If IsNothing(_stateList) OrElse _stateList.Count = 0 Then
                    _stateList = ObjectCreationManager.getObjectList(GetType(State), Nothing, True, False, True).Cast(Of State).ToList
                End If
                ' The group filter runs over the full cached list on every call. Callers get a new
                ' List, but its elements are the cached State objects themselves.
                Dim tmpList As List(Of State) = _stateList.FindAll(Function(x) x.stateGroup = stateGroupName)
                If Not IsNothing(tmpList) AndAlso tmpList.Count > 0 Then
                    Return tmpList
                Else
                    logManager.logDebug("No states found for stategroup " & stateGroupName & ".", True, Nothing)
                End If
            Catch ex As Exception
                logManager.logError(ex, stateGroupName & "StateList could not be retrieved: ", True)
            End Try
            Return New List(Of State)
        End Get
    End Property

    ''' <summary>
    ''' Matches stateText against the enum name regardless of case. When no match is found, it
    ''' returns a new unsaved State whose groupOrder is the enum's numeric value. Unlike getState,
    ''' nothing is saved or added to the cache here.
    ''' </summary>
    Public Shared ReadOnly Property getRequestState(stateEnum As Request.RequestState) As State
        Get
            Dim tmpStateGroup As String = "Request"
            ' A negative enum value means no state, so Nothing is returned before any lookup.
            If stateEnum < 0 Then Return Nothing
            Dim returnState As State = Nothing
            Dim tmpList As List(Of State) = getFullStateList(tmpStateGroup)
            If Not IsNothing(tmpList) Then
                returnState = tmpList.Find(Function(x) String.Equals(x.stateText, stateEnum.ToString, StringComparison.CurrentCultureIgnoreCase))
                If IsNothing(returnState) Then
                    returnState = New State With {._beginEdit = True, .stateText = stateEnum.ToString, .stateGroup = tmpStateGroup, .groupOrder = stateEnum}
                End If
            End If
            If IsNothing(returnState) Then
                'State was not created earlier, create it.
                returnState = New State With {._beginEdit = True, .stateText = stateEnum.ToString, .stateGroup = tmpStateGroup, .groupOrder = stateEnum}
            End If
            Return returnState
        End Get
    End Property
    ''' <summary>
    ''' Works the same way as getRequestState, but for the "StockRotation" group. A missing entry
    ''' comes back unsaved and is not cached.
    ''' </summary>
    Public Shared ReadOnly Property getStockRotationState(stateEnum As StockRotation.StockRotationTypes) As State
        Get
            Dim tmpStateGroup As String = "StockRotation"
            If stateEnum < 0 Then Return Nothing
            Dim returnState As State = Nothing
            Dim tmpList As List(Of State) = getFullStateList(tmpStateGroup)
            If Not IsNothing(tmpList) Then
                returnState = tmpList.Find(Function(x) String.Equals(x.stateText, stateEnum.ToString, StringComparison.CurrentCultureIgnoreCase))
                If IsNothing(returnState) Then
                    returnState = New State With {._beginEdit = True, .stateText = stateEnum.ToString, .stateGroup = tmpStateGroup, .groupOrder = stateEnum}
                End If
            End If
            If IsNothing(returnState) Then
                'State was not created earlier, create it.
                returnState = New State With {._beginEdit = True, .stateText = stateEnum.ToString, .stateGroup = tmpStateGroup, .groupOrder = stateEnum}
            End If
            Return returnState
        End Get
    End Property

    ''' <summary>
    ''' For a missing entry, this getter saves a new row and caches it when the save returns an ID.
    ''' DefaultStates.None gets special handling: an existing state with empty text is reused and
    ''' renamed to "None" instead of creating a second row.
    ''' </summary>
    Public Shared ReadOnly Property getState(stateEnum As DefaultStates, stateGroup As String) As State
        Get
            If stateEnum < 0 Then Return Nothing
            Dim returnState As State = Nothing
            Dim tmpList As List(Of State) = getFullStateList(stateGroup)
            If Not IsNothing(tmpList) Then
                returnState = tmpList.Find(Function(x) String.Equals(x.stateText, stateEnum.ToString, StringComparison.CurrentCultureIgnoreCase))
                If IsNothing(returnState) Then
                    If stateEnum = DefaultStates.None Then
                        ' Rows loaded with a DBNull text hold String.Empty, so this finds a legacy
                        ' blank "None" row in the group.
                        returnState = tmpList.Find(Function(x) String.Equals(x.stateText, "", StringComparison.CurrentCultureIgnoreCase))
                        If IsNothing(returnState) Then
                            returnState = New State With {._beginEdit = True, .stateText = stateEnum.ToString, .stateGroup = stateGroup, .groupOrder = stateEnum}
                            returnState.Save()
                            ' The created state is added only if Save produced an ID and the cache
                            ' has been loaded. A failed save leaves the cache unchanged but still
                            ' returns the unsaved object.
                            If returnState.ID.HasValue AndAlso Not IsNothing(_stateList) Then _stateList.Add(returnState)
                        Else
                            ' BeginEdit is called before the rename so that the change is tracked
                            ' and saved. The state is already in _stateList, so it is not added
                            ' again.
                            returnState.BeginEdit()
                            returnState.stateText = DefaultStates.None.ToString
                            returnState.Save()
                        End If

                    End If
                    If IsNothing(returnState) Then
                        returnState = New State With {._beginEdit = True, .stateText = stateEnum.ToString, .stateGroup = stateGroup, .groupOrder = stateEnum}
                        returnState.Save()
                        If returnState.ID.HasValue AndAlso Not IsNothing(_stateList) Then _stateList.Add(returnState)
                    End If
                End If
            End If
            ' Serves as a fallback so that callers receive a State object whenever the enum value
            ' is non-negative.
            If IsNothing(returnState) Then
                'State was not created earlier, create it.
                returnState = New State With {._beginEdit = True, .stateText = stateEnum.ToString, .stateGroup = stateGroup, .groupOrder = stateEnum}
            End If
            Return returnState
        End Get
    End Property

    Public Property stateGroup As String
        Get
            Return _stateGroup
        End Get
        Set(value As String)
            If Not String.Equals(_stateGroup, value) Then
                _stateGroup = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(stateGroup)))
            End If
        End Set
    End Property

    Public Property groupOrder As Nullable(Of Integer)
        Get
            Return _groupOrder
        End Get
        Set(value As Nullable(Of Integer))
            If Not Equals(_groupOrder, value) Then
                _groupOrder = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(groupOrder)))
            End If
        End Set
    End Property

    Public Property stateText() As String
        Get
            Return _stateText
        End Get
        Set(value As String)
            If Not String.Equals(_stateText, value) Then
                _stateText = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(stateText)))
                ' stateTextTranslated is derived from stateText, so bindings to it need their own
                ' notification.
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(stateTextTranslated)))
            End If
        End Set
    End Property
    ''' <summary>
    ''' "Open" becomes "Offen" through the table. "None" maps to an empty string, skips the first
    ''' branch, is rejected by the second and shows " - ". An untranslated custom text such as
    ''' "Versand" is returned unchanged. An empty text also shows " - ".
    ''' </summary>
    Public ReadOnly Property stateTextTranslated As String
        Get
            If StateTranslation.ContainsKey(stateText) AndAlso Not String.IsNullOrEmpty(StateTranslation(stateText)) Then
                Return StateTranslation(stateText)
            End If
            If Not String.IsNullOrEmpty(stateText) AndAlso Not stateText.Equals(DefaultStates.None.ToString) Then
                Return stateText
            End If
            Return " - "
        End Get
    End Property
    <NonSerialized>
    Private _stateColorBrush As System.Windows.Media.Brush
    Public Property stateColorBrush() As System.Windows.Media.Brush
        Get
            Try

                ' The brush is built from the colour string only once and then cached until
                ' stateColor changes. An unparsable string is logged, and Nothing is returned, so
                ' the conversion is retried on each read.
                If IsNothing(_stateColorBrush) AndAlso Not String.IsNullOrEmpty(_stateColor) Then
                    Dim bc As New System.Windows.Media.BrushConverter
                    _stateColorBrush = bc.ConvertFromString(_stateColor)
                End If
            Catch ex As Exception
                logManager.logError(ex, "Invalid Color Conversion: " & _stateColor & Environment.NewLine, True)
            End Try
            Return _stateColorBrush
        End Get
        Set(value As System.Windows.Media.Brush)
            If Not Equals(_stateColorBrush, value) Then
                _stateColorBrush = value
                ' Setting Nothing clears only the cached brush and keeps the colour string, so the
                ' next read rebuilds the brush from that string.
                If Not IsNothing(_stateColorBrush) Then
                    Dim bc As New System.Windows.Media.BrushConverter
                    _stateColor = bc.ConvertToString(_stateColorBrush)
                    OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(stateColor)))
                End If
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(stateColorBrush)))
            End If
        End Set
    End Property

    Public Property stateColor() As String
        Get
            Return _stateColor
        End Get
        Set(value As String)
            If Not Equals(_stateColor, value) Then
                _stateColor = value
                ' The cached brush is dropped so that the next stateColorBrush read converts the
                ' new string.
                _stateColorBrush = Nothing
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(stateColor)))
            End If
        End Set
    End Property

    Public ReadOnly Property hasColor As Boolean
        Get
            ' Reading stateColorBrush triggers the lazy conversion, so a colour string that cannot
            ' be converted yields False here.
            If IsNothing(Me.stateColorBrush) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property


End Class
