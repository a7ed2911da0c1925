Imports System.ComponentModel
Imports System.Reflection

''' <summary>
''' Base of every object that maps one database row (table tableName, key column tableName & "ID").
''' Changes count as modifications only while the object is in edit mode (BeginEdit); CancelEdit
''' restores the values from the start of the edit. Saving goes through the database object of the
''' object's RootNameSpace (BaseDB.WriteObject/WriteObjects).
''' </summary>
<Serializable>
Public MustInherit Class BaseClassData
    Implements INotifyPropertyChanged, IDataErrorInfo, IEditableObject, IDisposable, ICloneable

#Region "Events"
    <NonSerialized>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    <NonSerialized>
    Public Event BegunEdit()
    <NonSerialized>
    Public Event CanceledEdit()
    <NonSerialized>
    Public Event AcceptedChanges()
#End Region

#Region "Fields"
    Protected _isModified As Boolean
    Protected _beginEdit As Boolean
    Protected _createTime As Date
    Protected _modifyTime As Date
    Protected _createdByString As String = String.Empty
    Protected _modifiedByString As String = String.Empty
    Protected _rootNameSpace As String

    Private _isDeleted As Boolean
    Private _isTempObject As Boolean
    Private _rerunCounter As Integer
    Private _referencedID As Integer?
    Private _referencedTable As String
    Private _referencedObject As BaseClassData
    Private _instanceKey As String = Guid.NewGuid.ToString("N")

    <NonSerialized>
    Private _editedByObject As Object
    <NonSerialized>
    Private _editSnapshot As Dictionary(Of FieldInfo, Object)
    Private _modifiedBeforeEdit As Boolean

    ''' <summary>
    ''' Base fields that belong to the row's data and are saved, restored and copied together with
    ''' the fields of the derived classes.
    ''' </summary>
    Private Shared ReadOnly baseDataFieldNames As String() = {"_createTime", "_modifyTime", "_createdByString", "_modifiedByString", "_isDeleted"}
    Private Shared ReadOnly dataFieldCache As New Dictionary(Of Type, List(Of FieldInfo))
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads the columns every table has (CreateTime, ModifyTime, CreatedBy, ModifiedBy). The derived
    ''' class reads its own columns and then calls AcceptChanges.
    ''' </summary>
    Public Sub New(row As DataRow)
        If IsNothing(row) Then Return
        With row
            If .Table.Columns.Contains("CreateTime") AndAlso Not IsDBNull(.Item("CreateTime")) Then _createTime = .Item("CreateTime")
            If .Table.Columns.Contains("ModifyTime") AndAlso Not IsDBNull(.Item("ModifyTime")) Then _modifyTime = .Item("ModifyTime")
            If .Table.Columns.Contains("CreatedBy") AndAlso Not IsDBNull(.Item("CreatedBy")) Then _createdByString = .Item("CreatedBy")
            If .Table.Columns.Contains("ModifiedBy") AndAlso Not IsDBNull(.Item("ModifiedBy")) Then _modifiedByString = .Item("ModifiedBy")
        End With
    End Sub
#End Region

#Region "Overridable members"
    ''' <summary>
    ''' The table name, which is also the prefix of the key column (e.g. StockLocation / StockLocationID).
    ''' </summary>
    Public MustOverride ReadOnly Property tableName As String

    Public MustOverride ReadOnly Property ID As Integer?

    ''' <summary>
    ''' Validation text; an empty string means the object is valid.
    ''' </summary>
    Public Overridable ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable Function Save() As Integer?
        Return Save(Me)
    End Function

    ''' <summary>
    ''' Prepares a new object: no ID, modified, both times set to now.
    ''' </summary>
    Public Overridable Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        _isModified = True
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    ''' <summary>
    ''' The object (table and ID) on whose behalf this object was saved (set by BaseDB.getID).
    ''' </summary>
    Public Overridable Property referencedTable As String
        Get
            Return _referencedTable
        End Get
        Set(value As String)
            _referencedTable = value
        End Set
    End Property

    Public Overridable Property referencedID As Integer?
        Get
            Return _referencedID
        End Get
        Set(value As Integer?)
            _referencedID = value
        End Set
    End Property

    Public Overridable Property referencedObject As BaseClassData
        Get
            Return _referencedObject
        End Get
        Set(value As BaseClassData)
            _referencedObject = value
        End Set
    End Property

    ''' <summary>
    ''' Only classes that allow it can be deleted (BaseDB.DeleteObject refuses the others).
    ''' </summary>
    Public Overridable ReadOnly Property canMoveOrDelete As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Default states that are hidden for this class.
    ''' </summary>
    Protected Overridable ReadOnly Property suppressDefaultState As List(Of State.DefaultStates)
        Get
            Return New List(Of State.DefaultStates)
        End Get
    End Property

    ''' <summary>
    ''' True when the object's state is the Deleted state of its class.
    ''' </summary>
    Public Overridable ReadOnly Property inDeletedState As Boolean
        Get
            Dim stateProperty As PropertyInfo = Me.GetType.GetProperty("state", GetType(State))
            If IsNothing(stateProperty) Then Return False
            Dim currentState As State = stateProperty.GetValue(Me)
            If IsNothing(currentState) OrElse Not currentState.ID.HasValue Then Return False
            Dim deletedState As State = State.getState(State.DefaultStates.Deleted, Me.GetType.Name)
            Return Not IsNothing(deletedState) AndAlso deletedState.ID.HasValue AndAlso deletedState.ID.Value = currentState.ID.Value
        End Get
    End Property

    ''' <summary>
    ''' Key = property/column name, value = the header shown for filtering.
    ''' </summary>
    Public Overridable Property filterColumns As New Dictionary(Of String, String)

    ''' <summary>
    ''' The root namespace (database) the object belongs to; the default one when none was set.
    ''' </summary>
    Public Overridable Property RootNameSpace As String
        Get
            If String.IsNullOrEmpty(_rootNameSpace) Then Return ObjectCreationManager.defaultRootNameSpace
            Return _rootNameSpace
        End Get
        Set(value As String)
            _rootNameSpace = value
        End Set
    End Property

    Public Overridable ReadOnly Property translatedDocumentName As String
        Get
            Return translatedTableName & " (ID:" & ID & ")"
        End Get
    End Property

    Public Overridable ReadOnly Property translatedFullDocumentName As String
        Get
            Return translatedDocumentName
        End Get
    End Property
#End Region

#Region "Properties"
    Public ReadOnly Property translatedTableName As String
        Get
            Return DBs.DataBaseManager.translateTableName(tableName, RootNameSpace)
        End Get
    End Property

    ''' <summary>
    ''' Schema of the object's table, e.g. "[dbo]".
    ''' </summary>
    Public ReadOnly Property dbScheme As String
        Get
            Return DBs.DataBaseManager.getDBScheme(tableName, RootNameSpace)
        End Get
    End Property

    Public Property createTime As Date
        Get
            Return _createTime
        End Get
        Set(value As Date)
            If Not Object.Equals(_createTime, value) Then
                _createTime = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(createTime)))
            End If
        End Set
    End Property

    Public Property modifyTime As Date
        Get
            Return _modifyTime
        End Get
        Set(value As Date)
            If Not Object.Equals(_modifyTime, value) Then
                _modifyTime = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(modifyTime)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' CreatedBy/ModifiedBy hold "host\windowsUserName".
    ''' </summary>
    Public ReadOnly Property createdByString As String
        Get
            Return _createdByString
        End Get
    End Property

    Public Property createdBy As Users
        Get
            Return findUser(_createdByString)
        End Get
        Set(value As Users)
            Dim newValue As String = If(IsNothing(value), String.Empty, Environment.MachineName & "\" & value.windowsUserName)
            If Not String.Equals(_createdByString, newValue) Then
                _createdByString = newValue
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(createdBy)))
            End If
        End Set
    End Property

    Public ReadOnly Property modifiedBy As Users
        Get
            Return findUser(_modifiedByString)
        End Get
    End Property

    Public ReadOnly Property modifiedByHost As String
        Get
            If String.IsNullOrEmpty(_modifiedByString) OrElse Not _modifiedByString.Contains("\") Then Return String.Empty
            Return _modifiedByString.Substring(0, _modifiedByString.IndexOf("\"))
        End Get
    End Property

    Private Function findUser(userString As String) As Users
        If String.IsNullOrEmpty(userString) Then Return Nothing
        Return ACLManager.getUserObjectByWindowsUsername(RootNameSpace, userString.Substring(userString.IndexOf("\") + 1))
    End Function

    Public ReadOnly Property isModified As Boolean
        Get
            Return _isModified
        End Get
    End Property

    Public ReadOnly Property editMode As Boolean
        Get
            Return _beginEdit
        End Get
    End Property

    Public ReadOnly Property isDeleted As Boolean
        Get
            Return _isDeleted
        End Get
    End Property

    Public Property isTempObject As Boolean
        Get
            Return _isTempObject
        End Get
        Set(value As Boolean)
            _isTempObject = value
        End Set
    End Property

    ''' <summary>
    ''' The owner given to BeginEdit.
    ''' </summary>
    Public ReadOnly Property editedByObject As Object
        Get
            Return _editedByObject
        End Get
    End Property

    ''' <summary>
    ''' How often the object has been written since its last AcceptChanges (BaseDB logs a save loop).
    ''' </summary>
    Public Property rerunCounter As Integer
        Get
            Return _rerunCounter
        End Get
        Friend Set(value As Integer)
            _rerunCounter = value
        End Set
    End Property

    Default Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Validation is reported for the whole object through [Error].
            Return String.Empty
        End Get
    End Property
#End Region

#Region "Change notification and editing"
    ''' <summary>
    ''' Raises PropertyChanged; in edit mode the object counts as modified from then on.
    ''' </summary>
    Protected Sub OnPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If _beginEdit Then _isModified = True
        RaiseEvent PropertyChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Starts an edit owned by editor and remembers the current values. A second call while the
    ''' object is in edit mode is ignored.
    ''' </summary>
    Public Sub BeginEdit(Optional editor As Object = Nothing)
        If _beginEdit Then Return
        RaiseEvent BegunEdit()
        _editSnapshot = New Dictionary(Of FieldInfo, Object)
        For Each field As FieldInfo In dataFields()
            _editSnapshot.Add(field, field.GetValue(Me))
        Next
        _modifiedBeforeEdit = _isModified
        _editedByObject = editor
        _beginEdit = True
    End Sub

    ''' <summary>
    ''' Ends the edit and restores the values from its start.
    ''' </summary>
    Public Sub CancelEdit(Optional editor As Object = Nothing)
        If Not _beginEdit Then Return
        If Not IsNothing(_editSnapshot) Then
            For Each entry As KeyValuePair(Of FieldInfo, Object) In _editSnapshot
                entry.Key.SetValue(Me, entry.Value)
            Next
        End If
        _isModified = _modifiedBeforeEdit
        endEditMode()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
        RaiseEvent CanceledEdit()
    End Sub

    ''' <summary>
    ''' Begins an edit for editor. If the object is already edited by another owner, the edit is
    ''' taken over only with takeOverEdit, otherwise False is returned. With reloadFirst the values
    ''' are read from the database before.
    ''' </summary>
    Public Function BeginNestedEdit(editor As Object, reloadFirst As Boolean, takeOverEdit As Boolean) As Boolean
        If _beginEdit AndAlso Not ReferenceEquals(_editedByObject, editor) Then
            If Not takeOverEdit Then Return False
            _editedByObject = editor
        End If
        If reloadFirst AndAlso ID.HasValue AndAlso Not reloadDataFromDataBase(True, _beginEdit) Then Return False
        BeginEdit(editor)
        Return True
    End Function

    Private Sub IEditableObject_BeginEdit() Implements IEditableObject.BeginEdit
        BeginEdit(Nothing)
    End Sub

    Private Sub IEditableObject_CancelEdit() Implements IEditableObject.CancelEdit
        CancelEdit(Nothing)
    End Sub

    Private Sub IEditableObject_EndEdit() Implements IEditableObject.EndEdit
        ' A committed grid row stays in edit mode; the edit ends with Save (AcceptChanges) or CancelEdit.
    End Sub

    ''' <summary>
    ''' Marks the current values as saved and ends the edit.
    ''' </summary>
    Public Sub AcceptChanges()
        _isModified = False
        _rerunCounter = 0
        endEditMode()
        RaiseEvent AcceptedChanges()
    End Sub

    ''' <summary>
    ''' Takes the values BaseDB.writeThatObject has written into the audit columns.
    ''' </summary>
    Friend Sub setSavedValues(savedCreateTime As Date, savedCreatedBy As String, savedModifyTime As Date, savedModifiedBy As String)
        _createTime = savedCreateTime
        _createdByString = savedCreatedBy
        _modifyTime = savedModifyTime
        _modifiedByString = savedModifiedBy
    End Sub

    Private Sub endEditMode()
        _beginEdit = False
        _editedByObject = Nothing
        _editSnapshot = Nothing
    End Sub

    ''' <summary>
    ''' Instance fields holding the row's data: all fields of the derived classes (events excluded)
    ''' and the base fields in baseDataFieldNames. Fields are used instead of properties so that no
    ''' getter (lazy loading, WPF brushes) runs.
    ''' </summary>
    Private Function dataFields() As List(Of FieldInfo)
        SyncLock dataFieldCache
            Dim fields As List(Of FieldInfo) = Nothing
            If dataFieldCache.TryGetValue(Me.GetType, fields) Then Return fields
            fields = New List(Of FieldInfo)
            Dim currentType As Type = Me.GetType
            While Not IsNothing(currentType) AndAlso currentType IsNot GetType(BaseClassData)
                For Each field As FieldInfo In currentType.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    If Not GetType([Delegate]).IsAssignableFrom(field.FieldType) Then fields.Add(field)
                Next
                currentType = currentType.BaseType
            End While
            For Each fieldName As String In baseDataFieldNames
                fields.Add(GetType(BaseClassData).GetField(fieldName, BindingFlags.Instance Or BindingFlags.NonPublic))
            Next
            dataFieldCache.Add(Me.GetType, fields)
            Return fields
        End SyncLock
    End Function
#End Region

#Region "Saving and loading"
    ''' <summary>
    ''' Writes obj (insert or update) if it is valid and returns its ID; Nothing if it was not saved.
    ''' </summary>
    Protected Function Save(obj As BaseClassData) As Integer?
        If IsNothing(obj) Then Return Nothing
        Dim errorText As String = obj.Error
        If Not String.IsNullOrEmpty(errorText) Then
            LogManager.logError(Nothing, obj.translatedDocumentName & " kann nicht gespeichert werden: " & errorText, True, False)
            Return Nothing
        End If
        Dim dataBase As DBs.IObjectDataBase = DBs.DataBaseManager.DataBase(obj.RootNameSpace)
        Return dataBase.WriteObject(obj, False)
    End Function

    ''' <summary>
    ''' Writes all objects of the list, by default in one transaction. True when all were saved.
    ''' </summary>
    Public Shared Function SaveObjects(objectList As List(Of BaseClassData), Optional allInOneTransaction As Boolean = True) As Boolean
        If IsNothing(objectList) OrElse objectList.Count = 0 Then Return False
        Dim dataBase As DBs.IObjectDataBase = DBs.DataBaseManager.DataBase(objectList(0).RootNameSpace)
        Return dataBase.WriteObjects(objectList, allInOneTransaction)
    End Function

    ''' <summary>
    ''' Deletes the object: a saved object is removed from the database at once. Refused (False)
    ''' when the class does not allow deleting.
    ''' </summary>
    Public Function Delete() As Boolean
        If Not canMoveOrDelete Then
            LogManager.logError(Nothing, translatedDocumentName & " kann nicht gelöscht werden.", True, False)
            Return False
        End If
        _isDeleted = True
        _isModified = True
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(isDeleted)))
        If Not ID.HasValue Then Return True
        Dim dataBase As DBs.IObjectDataBase = DBs.DataBaseManager.DataBase(RootNameSpace)
        Return dataBase.WriteObject(Me, False).HasValue
    End Function

    ''' <summary>
    ''' Reads the object's row again. force: also while in edit mode (the edit is ended);
    ''' keepEditMode: stay in edit mode with the reloaded values as the new starting point.
    ''' </summary>
    Public Function reloadDataFromDataBase(Optional force As Boolean = True, Optional keepEditMode As Boolean = False) As Boolean
        If Not ID.HasValue Then Return False
        If _beginEdit AndAlso Not force Then Return False
        Dim loadedObject As BaseClassData = ObjectCreationManager.getObjectByID(ID, Me.GetType, RootNameSpace, ObjectCreationManager.LoadSource.SQLDataBaseOnly, IsolationLevel.ReadCommitted)
        If IsNothing(loadedObject) Then Return False
        Dim editor As Object = _editedByObject
        Dim wasEditing As Boolean = _beginEdit
        CancelEdit(editor)
        replaceAllValues(loadedObject, True)
        _isModified = False
        If wasEditing AndAlso keepEditMode Then BeginEdit(editor)
        Return True
    End Function

    ''' <summary>
    ''' Copies the values of src (same class) into this instance, so one instance per ID is kept.
    ''' An object in edit mode is only overwritten with force. reloadPositions also relinks the
    ''' referenced objects to the cached instances.
    ''' </summary>
    Public Sub replaceAllValues(src As BaseClassData, Optional force As Boolean = False, Optional reloadPositions As Boolean = False)
        If IsNothing(src) OrElse src.GetType IsNot Me.GetType Then Return
        If Not ReferenceEquals(src, Me) Then
            If _beginEdit AndAlso Not force Then Return
            For Each field As FieldInfo In dataFields()
                field.SetValue(Me, field.GetValue(src))
            Next
            If Not String.IsNullOrEmpty(src._rootNameSpace) Then _rootNameSpace = src._rootNameSpace
        End If
        If reloadPositions Then reLinkPositions()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
    End Sub

    ''' <summary>
    ''' Replaces referenced objects by the cached instances with the same ID (e.g. after reading a
    ''' temp file).
    ''' </summary>
    Public Sub reLinkPositions()
        For Each field As FieldInfo In dataFields()
            If GetType(BaseClassData).IsAssignableFrom(field.FieldType) Then
                Dim referenced As BaseClassData = field.GetValue(Me)
                If Not IsNothing(referenced) AndAlso referenced.ID.HasValue Then
                    Try
                        Dim cached As BaseClassData = ObjectCreationManager.getObjectByID(referenced.ID, referenced.GetType, referenced.RootNameSpace, ObjectCreationManager.LoadSource.LocalObjectListOnly)
                        If Not IsNothing(cached) Then field.SetValue(Me, cached)
                    Catch ex As Exception
                        LogManager.logDebug("Could not relink " & referenced.translatedDocumentName & ": " & ex.Message, True, Nothing)
                    End Try
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes all event subscribers of this instance.
    ''' </summary>
    Public Sub resetEventHandler()
        Dim currentType As Type = Me.GetType
        While Not IsNothing(currentType)
            For Each field As FieldInfo In currentType.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                If GetType([Delegate]).IsAssignableFrom(field.FieldType) Then field.SetValue(Me, Nothing)
            Next
            currentType = currentType.BaseType
        End While
    End Sub
#End Region

#Region "Clone, Dispose, Equals, ToString"
    ''' <summary>
    ''' The same instance, or the same row: same class and same ID (ObjectCreationManager.doReplaceObjects
    ''' finds the cached instance of a loaded object this way).
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If ReferenceEquals(Me, obj) Then Return True
        Dim other As BaseClassData = TryCast(obj, BaseClassData)
        Return Not IsNothing(other) AndAlso other.GetType Is Me.GetType AndAlso ID.HasValue AndAlso other.ID.HasValue AndAlso ID.Value = other.ID.Value
    End Function

    ''' <summary>
    ''' Only the class counts, because a new object gets its ID when it is saved.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.GetType.GetHashCode
    End Function

    ''' <summary>
    ''' A shallow copy without subscribers and not in edit mode.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim copy As BaseClassData = DirectCast(Me.MemberwiseClone(), BaseClassData)
        copy.resetEventHandler()
        copy.endEditMode()
        copy._instanceKey = Guid.NewGuid.ToString("N")
        Return copy
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        resetEventHandler()
        endEditMode()
    End Sub

    ''' <summary>
    ''' "tableName.ID" (False), the key of a saved object. With True, or without an ID, an instance
    ''' key is added after "#": "tableName.ID#key".
    ''' </summary>
    Public Overloads Function ToString(withInstanceKey As Boolean) As String
        If withInstanceKey OrElse Not ID.HasValue Then
            Return tableName & "." & ID & "#" & _instanceKey
        End If
        Return tableName & "." & ID
    End Function
#End Region

End Class
