' Represents a row of the State table: a text, the group it belongs to, an order within that group
' and an optional color, with setters that raise PropertyChanged only when the value really
' changes. Instances are either built from a DataRow and then marked unchanged, or created blank
' for the GUI; Error validates them before Save. The shared lookups load every state once into the
' shared _stateList cache, filter it by group and match on an enum value's name, building a new
' State when nothing matches; getState also saves such new states and adds them to the cache.
' stateTextTranslated turns stored English names into German display text, and stateColor and
' stateColorBrush keep a color string and a WPF brush in step.
Imports System.Xml.Serialization
Imports System.ComponentModel


<Serializable()>
Public Class State
    Inherits BaseClassData

    ''' <summary>
    ''' The member names are what gets stored in stateText, and their numeric values become
    ''' groupOrder for new states, so Open gives stateText "Open" with groupOrder 1 and Deleted
    ''' gives groupOrder 6.
    ''' </summary>
    Enum DefaultStates
        None
        Open
        Closed
        Locked
        Preliminary
        Notification
        Deleted
    End Enum

    ''' <summary>
    ''' Translates english state texts to German, used as Dictionary.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared StateTranslation As New Dictionary(Of String, String) From {
    {DefaultStates.None.ToString, ""},
    {DefaultStates.Open.ToString, "Offen"},
    {DefaultStates.Closed.ToString, "Geschlossen"},
    {DefaultStates.Locked.ToString, "Gesperrt"},
    {DefaultStates.Preliminary.ToString, "Vorläufig"},
    {DefaultStates.Notification.ToString, "Hinweis"},
    {DefaultStates.Deleted.ToString, "Gelöscht"},
    {StockRotation.StockRotationTypes.IncomingStock.ToString, "Eingang -> Lager"},
    {StockRotation.StockRotationTypes.StockToProduction.ToString, "Lager -> Produktion"},
    {StockRotation.StockRotationTypes.IncomingToProduction.ToString, "Eingang -> Produktion"},
    {StockRotation.StockRotationTypes.ProductionReturn.ToString, "Produktion -> Lager (zurück)"},
    {StockRotation.StockRotationTypes.StockTaking.ToString, "Inventur"}
}

    Public Overrides ReadOnly Property tableName As String
        Get
            ' Names the database table that the base class uses for this type.
            Return "State"
        End Get
    End Property

    ''' <summary>
    ''' Exposes the nullable key; Nothing means the object has not been saved yet.
    ''' </summary>
    Public Overrides ReadOnly Property ID() As Integer?
        Get
            Return _stateID
        End Get
    End Property

    ''' <summary>
    ''' Passing True prepares a blank object for editing through CreateNewGUIObject; a failure there
    ''' is logged and not rethrown, so the object still exists.
    ''' </summary>
    Public Sub New(createNewGuiObject As Boolean)
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject()
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ", True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Leaves every field at its initializer, which is what the shared lookups build on when they
    ''' use With {._beginEdit = True}.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Takes a DataRow to create a state object, then accepts changes.
    ''' </summary>
    ''' <param name="stateRow"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal stateRow As DataRow)

        ' Any missing column or bad cast ends up in the catch, so a partly filled object can come
        ' back and AcceptChanges is skipped.
        Try
            With stateRow
                ' A DB null stays Nothing here because _stateID is nullable.
                _stateID = If(IsDBNull(.Item("StateID")), Nothing, .Item("StateID"))
                _stateText = If(IsDBNull(.Item("StateText")), String.Empty, .Item("StateText"))
                ' _groupOrder is a plain Integer, so a DB null turns into 0 rather than Nothing.
                _groupOrder = If(IsDBNull(.Item("GroupOrder")), Nothing, .Item("GroupOrder"))
                _stateGroup = If(IsDBNull(.Item("StateGroup")), String.Empty, .Item("StateGroup"))
                _stateColor = If(IsDBNull(.Item("StateColor")), String.Empty, .Item("StateColor"))

                _modifyTime = If(IsDBNull(.Item("ModifyTime")), Nothing, .Item("ModifyTime"))
                _createTime = If(IsDBNull(.Item("CreateTime")), Nothing, .Item("CreateTime"))
                _modifiedByString = If(IsDBNull(.Item("ModifiedBy")), String.Empty, .Item("ModifiedBy"))
                _createdByString = If(IsDBNull(.Item("CreatedBy")), String.Empty, .Item("CreatedBy"))
            End With

            'accept changes
            AcceptChanges()

        Catch ex As Exception
            ' The error is logged and swallowed, so callers always get an instance back.
            LogManager.logError(ex, "Error creating State object. ", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Insert or updates the object in the database as long as it is valid. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Save() As Integer?
        ' Hands itself to the base Save overload; the result is the nullable ID after saving.
        Return Save(Me)
    End Function

    ''' <summary>
    ''' Marks the object modified with no ID and fresh timestamps; resetAll is ignored here.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        _isModified = True
        stateID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub
#Region "Copy Function"

    ''' <summary>
    ''' States reference no other record, so this always returns Nothing and ignores any value it is
    ''' given.
    ''' </summary>
    Public Overrides Property referencedID As Integer?
        Get
            Return Nothing
        End Get
        Set(value As Integer?)
        End Set
    End Property

    ''' <summary>
    ''' Maps the generic reference slot onto the state group, so writing referencedTable changes
    ''' stateGroup, though the change is announced under the name referencedTable.
    ''' </summary>
    Public Overrides Property referencedTable As String
        Get
            Return _stateGroup
        End Get
        Set(value As String)
            If Not String.Equals(_stateGroup, value) Then
                _stateGroup = value

                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs("referencedTable"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Like referencedID, this always returns Nothing and any assignment is discarded.
    ''' </summary>
    Public Overrides Property referencedObject As BaseClassData
        Get
            Return Nothing
        End Get
        Set(value As BaseClassData)
        End Set
    End Property

    ''' <summary>
    ''' Builds one line per failed rule, and an empty string means the object is valid; raising
    ''' PropertyChanged for each failing property lets bound views refresh their validation for it.
    ''' </summary>
    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim errorString As String = ""

            If String.IsNullOrEmpty(stateText) Then
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs("stateText"))
                errorString &= "StateText cannot be empty." & Environment.NewLine
            End If

            ' A groupOrder of Nothing makes this comparison Nothing, which counts as False, so no
            ' error is added.
            If groupOrder < 0 Then
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs("groupOrder"))
                errorString &= "GroupOrder cannot be below 0." & Environment.NewLine
            End If

            If String.IsNullOrEmpty(stateGroup) Then
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs("stateGroup"))
                errorString &= "StateGroup cannot be empty." & Environment.NewLine
            End If

            Return errorString
        End Get
    End Property

    ''' <summary>
    ''' Unlike ID, this can also be set; CreateNewGUIObject uses it to clear the key.
    ''' </summary>
    Public Property stateID As Integer? 'make nullable integer
        Get
            Return _stateID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(_stateID, value) Then
                _stateID = value
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs("stateID"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Process-wide cache of every State row, shared by all the lookup properties and left out of
    ''' both XML and binary serialization.
    ''' </summary>
    <XmlIgnore>
    <NonSerialized>
    Public Shared _stateList As List(Of State)
    ''' <summary>
    ''' RNS only matters on the call that fills the cache; after that the cached list is filtered
    ''' and RNS is ignored.
    ''' </summary>
    <XmlIgnore>
    Public Shared ReadOnly Property getFullStateList(StateGroup As String, RNS As String) As List(Of State)
        Get
            Try
                ' The list is reloaded only when it is missing or empty, so rows added to the
                ' database by other means stay unseen until then.
                If IsNothing(_stateList) OrElse _stateList.Count = 0 Then
                    _stateList = ObjectCreationManager.getObjectList(GetType(State),
                                                                     RNS, False, False, True).Cast(Of State).ToList
                End If


                ' Groups are matched by exact string equality, so "Request" and "request" count as
                ' different groups.
                Dim tmpStateList As List(Of State) = _stateList.FindAll(Function(x) x.stateGroup = StateGroup)

                ' An empty group is only logged at debug level, and the caller still gets an empty
                ' list.
                If Not IsNothing(tmpStateList) AndAlso tmpStateList.Count > 0 Then
                    Return tmpStateList
                Else
                    LogManager.logDebug("No states found for stategroup " & StateGroup & ".", True, Nothing)
                End If
            Catch ex As Exception
                LogManager.logError(ex, StateGroup & "StateList could not be retrieved: ", True, False)
            End Try

            ' Both the error path and the no-match path return a fresh empty list, never Nothing.
            Return New List(Of State)
        End Get
    End Property

    <XmlIgnore>
    Public Shared ReadOnly Property getRequestState(stateEnum As Request.RequestState) As State
        Get
            ' The group name is the literal "Request" taken from the type name, so Request states
            ' must be stored under exactly that group.
            Dim resolvedStateType As String = NameOf(Request)
            ' A negative enum value has no state and yields Nothing.
            If stateEnum < 0 Then
                Return Nothing
            Else
                Dim tmpState As State = Nothing
                Dim stateList As List(Of State) = getFullStateList(resolvedStateType, Configs.BrisaTecConfig.RootNameSpace)

                If Not IsNothing(stateList) Then
                    ' The match ignores case, so a stored "open" satisfies RequestState.Open.
                    tmpState = stateList.Find(Function(x) (String.Equals(x.stateText, stateEnum.ToString, StringComparison.CurrentCultureIgnoreCase)))

                    If IsNothing(tmpState) Then
                        ' The replacement is only built in memory and never saved, so each call
                        ' with a missing state returns a new, unrelated object with no ID.
                        tmpState = New State With {._beginEdit = True} 'create new state object

                        tmpState.stateText = stateEnum.ToString
                        tmpState.stateGroup = resolvedStateType
                        tmpState.groupOrder = stateEnum
                    End If
                End If

                ' Ensures a non-null result even if the list itself were absent.
                If IsNothing(tmpState) Then
                    tmpState = New State With {._beginEdit = True} 'create new state object

                    tmpState.stateText = stateEnum.ToString
                    tmpState.stateGroup = resolvedStateType
                    tmpState.groupOrder = stateEnum
                End If

                Return tmpState
            End If
        End Get
    End Property

    <XmlIgnore>
    Public Shared ReadOnly Property getStockRotationState(stateEnum As StockRotation.StockRotationTypes) As State
        Get
            ' Same lookup as getRequestState, but in the group "StockRotation"; unmatched types
            ' again come back as unsaved objects.
            Dim resolvedStateType As String = NameOf(StockRotation)
            If stateEnum < 0 Then
                Return Nothing
            Else
                Dim tmpState As State = Nothing
                Dim stateList As List(Of State) = getFullStateList(resolvedStateType, Configs.BrisaTecConfig.RootNameSpace)

                If Not IsNothing(stateList) Then
                    tmpState = stateList.Find(Function(x) (String.Equals(x.stateText, stateEnum.ToString, StringComparison.CurrentCultureIgnoreCase)))

                    If IsNothing(tmpState) Then
                        tmpState = New State With {._beginEdit = True} 'create new state object

                        tmpState.stateText = stateEnum.ToString
                        tmpState.stateGroup = resolvedStateType
                        tmpState.groupOrder = stateEnum
                    End If
                End If

                If IsNothing(tmpState) Then
                    tmpState = New State With {._beginEdit = True} 'create new state object

                    tmpState.stateText = stateEnum.ToString
                    tmpState.stateGroup = resolvedStateType
                    tmpState.groupOrder = stateEnum
                End If

                Return tmpState
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike the two lookups above, this uses the default root namespace and saves any state it
    ''' has to create, so the database gains the missing row.
    ''' </summary>
    <XmlIgnore>
    Public Shared ReadOnly Property getState(stateEnum As State.DefaultStates, stateGroup As String) As State
        Get
            Dim resolvedStateType As String = stateGroup
            If stateEnum < 0 Then
                Return Nothing
            Else
                Dim tmpState As State = Nothing
                Dim stateList As List(Of State) = getFullStateList(resolvedStateType, ObjectCreationManager.defaultRootNameSpace)

                If Not IsNothing(stateList) Then
                    ' The first attempt matches the enum name; for None it looks for "None".
                    tmpState = stateList.Find(Function(x) (String.Equals(x.stateText, stateEnum.ToString, StringComparison.CurrentCultureIgnoreCase)))

                    If IsNothing(tmpState) Then
                        ' check old deprecated none state
                        If stateEnum = State.DefaultStates.None Then
                            ' Older data stored the None state with an empty text, so that row is
                            ' looked for next.
                            tmpState = stateList.Find(Function(x) (String.Equals(x.stateText, "", StringComparison.CurrentCultureIgnoreCase)))

                            If IsNothing(tmpState) Then
                                ' With neither form present, a None row is created and saved right
                                ' away.
                                tmpState = New State With {._beginEdit = True} 'create new state object

                                tmpState.stateText = stateEnum.ToString
                                tmpState.stateGroup = resolvedStateType
                                tmpState.groupOrder = stateEnum

                                tmpState.Save()
                                ' The new state joins the shared cache only once the save has
                                ' given it an ID, so later calls find it without a database round
                                ' trip.
                                If tmpState.ID.HasValue Then _stateList?.Add(tmpState)
                            Else
                                ' update
                                tmpState.BeginEdit(tmpState)
                                ' Renames an old empty-text row to "None" and saves it, so later
                                ' lookups succeed on the first attempt.
                                tmpState.stateText = State.DefaultStates.None.ToString
                                tmpState.Save()
                            End If
                        End If


                        ' Covers every enum value other than None, plus the case where the None
                        ' branch produced nothing; the new row is saved and cached in the same
                        ' way.
                        If IsNothing(tmpState) Then
                            tmpState = New State With {._beginEdit = True} 'create new state object

                            tmpState.stateText = stateEnum.ToString
                            tmpState.stateGroup = resolvedStateType
                            tmpState.groupOrder = stateEnum

                            tmpState.Save()
                            If tmpState.ID.HasValue Then _stateList?.Add(tmpState)
                        End If

                    End If
                End If

                ' Reached only when the list is absent; this object is not saved.
                If IsNothing(tmpState) Then
                    tmpState = New State With {._beginEdit = True} 'create new state object

                    tmpState.stateText = stateEnum.ToString
                    tmpState.stateGroup = resolvedStateType
                    tmpState.groupOrder = stateEnum
                End If

                Return tmpState
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shared cache for autocomplete, filled from a separate query.
    ''' </summary>
    <XmlIgnore>
    <NonSerialized>
    Public Shared _stateAutoCompleteList As List(Of State)
    ''' <summary>
    ''' Lists the texts of states loaded with the filter value "Customer" on the stateGroup field;
    ''' it returns a List(Of String) typed as Object, and once the cache holds any entries it is not
    ''' queried again.
    ''' </summary>
    <XmlIgnore>
    Public ReadOnly Property stateAutoCompleteStringList() As Object
        Get
            If IsNothing(_stateAutoCompleteList) OrElse _stateAutoCompleteList.Count = 0 Then
                _stateAutoCompleteList = ObjectCreationManager.getListByFilter("Customer",
                                                                           NameOf(stateGroup),
                                                                           GetType(State),
                                                                           RootNameSpace, False).Cast(Of State).ToList
            End If

            Dim tmpStringList As New List(Of String)
            For Each stateItem As State In _stateAutoCompleteList
                tmpStringList.Add(stateItem.stateText)
            Next

            Return tmpStringList
        End Get
    End Property

    ''' <summary>
    ''' The text and group start empty rather than Nothing, so the String.IsNullOrEmpty checks and
    ''' the translation lookup behave the same way on fresh objects.
    ''' </summary>
    Private _stateText As String = String.Empty
    Private _stateGroup As String = String.Empty
    ''' <summary>
    ''' Nullable in its property but stored as a plain Integer, which is why it defaults to 0.
    ''' </summary>
    Private _groupOrder As Integer
    Private _stateID As Integer? 'nullable integer
    ''' <summary>
    ''' The color is kept as text, the form BrushConverter reads and writes, for example "#FFFF0000"
    ''' or "Red".
    ''' </summary>
    Private _stateColor As String
    ''' <summary>
    ''' A cached conversion of _stateColor, rebuilt lazily by the stateColorBrush getter.
    ''' </summary>
    <XmlIgnore>
    Private _stateColorBrush As System.Windows.Media.Brush

    Public Property stateGroup As String
        Get
            Return _stateGroup
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_stateGroup, value) Then
                _stateGroup = value
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs("stateGroup"))
            End If
        End Set
    End Property
    Public Property groupOrder As Integer?
        Get
            Return _groupOrder
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(_groupOrder, value) Then
                _groupOrder = value
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs("groupOrder"))
            End If
        End Set
    End Property

    Public Property stateText As String
        Get
            Return _stateText
        End Get
        Set(ByVal value As String)
            ' This is an ordinal, case-sensitive comparison, so a change of case alone still
            ' raises the notifications.
            If Not String.Equals(_stateText, value) Then
                _stateText = value
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs("stateText"))
                ' The translated text depends on stateText, so bindings to it are told to refresh
                ' as well.
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs("stateTextTranslated"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' For display only; it is not written to XML.
    ''' </summary>
    <XmlIgnore>
    Public ReadOnly Property stateTextTranslated As String
        Get
            ' "Open" gives "Offen" and "StockTaking" gives "Inventur"; "None" maps to an empty
            ' string, so it fails this test and falls through.
            If StateTranslation.ContainsKey(stateText) AndAlso
                    Not String.IsNullOrEmpty(StateTranslation(stateText)) Then
                Return StateTranslation(stateText)
            Else
                ' Texts without a translation, such as a custom "Archived", are shown unchanged.
                If Not String.IsNullOrEmpty(stateText) AndAlso Not stateText.Equals(DefaultStates.None.ToString) Then
                    Return stateText
                Else
                    ' An empty text or "None" shows as " - ".
                    Return " - "
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' The brush is derived from _stateColor on demand and cached, so it does not need to be stored
    ''' separately.
    ''' </summary>
    <XmlIgnore>
    Public Property stateColorBrush As System.Windows.Media.Brush
        Get
            'check for valid color (set state color)
            Try
                ' Converts only when nothing is cached, so an invalid color string is retried and
                ' logged again on each read.
                If IsNothing(_stateColorBrush) AndAlso Not String.IsNullOrEmpty(_stateColor) Then 'only convert if needed
                    'convert string into brush
                    Dim converter As New System.Windows.Media.BrushConverter
                    _stateColorBrush = converter.ConvertFromString(_stateColor)
                End If
            Catch ex As Exception
                ' On a failed conversion the brush stays Nothing, and hasColor then reports False.
                LogManager.logError(ex, "Invalid Color Conversion: " & _stateColor & Environment.NewLine, True, False)
            End Try

            ' May be Nothing when no color is set or the string could not be converted.
            Return _stateColorBrush
        End Get
        Set(ByVal value As System.Windows.Media.Brush)
            ' Assigning a brush writes its string form back into _stateColor, so the value that is
            ' saved follows the UI.
            If Not Object.Equals(_stateColorBrush, value) Then
                _stateColorBrush = value

                'convert and save to _stateColor
                If Not IsNothing(_stateColorBrush) Then
                    Dim brushConverter As New System.Windows.Media.BrushConverter
                    ' Turns a SolidColorBrush into its hex form, such as "#FF00FF00".
                    _stateColor = brushConverter.ConvertToString(_stateColorBrush)

                    Me.OnPropertyChanged(Me, New PropertyChangedEventArgs("stateColor"))
                End If

                ' Setting Nothing keeps the old _stateColor, so the next read rebuilds a brush
                ' from that string.
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs("stateColorBrush"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writing the string clears the cached brush, so the next read of stateColorBrush converts the
    ''' new value.
    ''' </summary>
    Public Property stateColor As String
        Get
            Return _stateColor
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_stateColor, value) Then
                _stateColor = value
                ' Without this reset the getter would keep returning the old brush, because it
                ' only converts when the cache is empty.
                _stateColorBrush = Nothing
                Me.OnPropertyChanged(Me, New PropertyChangedEventArgs("stateColor"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reading this runs the stateColorBrush getter, so it may trigger the conversion and report
    ''' False for unparsable colors.
    ''' </summary>
    <XmlIgnore>
    Public ReadOnly Property hasColor As Boolean
        Get
            If IsNothing(stateColorBrush) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

#End Region

End Class
