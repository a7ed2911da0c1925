' Keeps one shared cache of BaseClassData objects, keyed by root namespace and then by type, and
' fills it from local DataTables or the database through DataBaseManager. The public lookups
' (getObjectByID, getObjectList, both getListByFilter overloads, GetObjectsByQuery) fall back to
' defaultRootNameSpace when given an empty namespace. Most loading runs through LoadObjectByID and
' LoadObjectList. These build objects with a (DataRow) constructor on the requested type, set its
' public RootNameSpace property by reflection and merge the objects into RNSObjectDictionary under
' AddToDictionary; row-to-object loops hold DataBaseManager.ConnectionLock, taken before
' AddToDictionary where both are held. Every path that adds to the cache first asks
' doNotSaveInRNSObjectList, and two Shared events tell listeners about added or refreshed objects.
' The remaining helpers turn an object back into a DataRow, find a type by table name, check
' search fields and test for numeric types.
Imports System.Reflection
Imports System.Windows
Imports BrisaTec.Configs
Imports BrisaTec.DBs

''' <summary>
''' Every member is Shared, so the cache, its lock, the default namespace and the events exist once
''' per application domain and are seen by all callers and threads.
''' </summary>
Public Class ObjectCreationManager

#Region "Private variables"

    ''' <summary>
    ''' Cache keyed by root namespace, then by object type, holding the loaded objects. It is empty
    ''' until LoadObjectByID or LoadObjectList first runs.
    ''' </summary>
    Private Shared RNSObjectDictionary As New Dictionary(Of String, Dictionary(Of Type, List(Of BaseClassData)))
#End Region

#Region "Public types/events"
    ''' <summary>
    ''' Raised by addObjectToList when it adds an object (or when asked to raise anyway), by
    ''' CreateObjectByDataRow before it updates the cache, and by invokeObjectAddedOrChanged; as a
    ''' Shared event its handlers stay attached until removed.
    ''' </summary>
    Public Shared Event ObjectAddedOrChanged(ByVal addedOrChangedObject As BaseClassData)
    ''' <summary>
    ''' Raised once at the end of each CreateObjectsByDataRows call with the objects whose namespace
    ''' already had a cache entry, even when that list is empty; an exception inside that call skips
    ''' the event.
    ''' </summary>
    Public Shared Event ObjectListAddedOrChanged(ByVal addedOrChangedObject As List(Of BaseClassData))
    ''' <summary>
    ''' Used wherever a root namespace argument is null or empty; as a public mutable field,
    ''' changing it redirects every later call that omits the namespace.
    ''' </summary>
    Public Shared defaultRootNameSpace As String = BrisaTecConfig.RootNameSpace

    ''' <summary>
    ''' Chooses which stores a by-ID lookup consults: All tries the cache, then the local table,
    ''' then a database read by ID; LocalTablesAndObjectList does the same without the database
    ''' read; LocalTablesOnly reads only the local table, though getObjectByID still prefers a
    ''' cached instance afterwards; LocalObjectListOnly answers from the cache alone;
    ''' SQLDataBaseOnly reads the row by ID and does not cache the result.
    ''' </summary>
    Public Enum LoadSource
        All
        LocalTablesAndObjectList
        LocalTablesOnly
        LocalObjectListOnly
        SQLDataBaseOnly
    End Enum

    Public Delegate Sub getTypeByTableNameDelegate(tableName As String)

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Runs once before the first use of any Shared member and sets defaultRootNameSpace according
    ''' to the entry module's name; each assigning branch uses the configured root namespace, and
    ''' the first branch keeps the field's initializer value. Exceptions are caught and dropped, so
    ''' type initialisation cannot fail here, which would otherwise make every member of the class
    ''' unusable.
    ''' </summary>
    Shared Sub New()
        Try
            ' GetEntryAssembly returns Nothing when the process was not started from a managed
            ' executable, which lands in the Else branch.
            Dim exeAssembly As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
            If Not IsNothing(exeAssembly) AndAlso Not IsNothing(exeAssembly.ManifestModule) AndAlso exeAssembly.ManifestModule.Name = "NormelixBDE.exe" Then
            ElseIf Not IsNothing(exeAssembly) AndAlso Not IsNothing(exeAssembly.ManifestModule) AndAlso exeAssembly.ManifestModule.Name = "BrisaTec.exe" Then
                defaultRootNameSpace = BrisaTecConfig.RootNameSpace
            Else
                defaultRootNameSpace = BrisaTecConfig.RootNameSpace
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Getter a rowObject by ObjectID
    ''' </summary>
    ''' <param name="objectID">The Primary Key of the row</param>
    ''' <returns></returns>
    Public Shared Function getObjectByID(objectID As Nullable(Of Integer), T As Type, RNS As String, Optional ByVal loadSource As LoadSource = LoadSource.All, Optional ByVal isoLevel As IsolationLevel = IsolationLevel.ReadCommitted) As Object
        ' The result comes from the cache when it holds an object with this ID, and from
        ' LoadObjectByID otherwise; LocalObjectListOnly consults only the cache and
        ' SQLDataBaseOnly only LoadObjectByID. A Nothing ID returns Nothing at once, without
        ' logging.
        If IsNothing(objectID) OrElse Not objectID.HasValue Then
            Return Nothing
        End If

        If IsNothing(T) Then
            ' objectID has a value at this point, so the If always yields objectID.Value.
            LogManager.logError(Nothing, "Error in getObjectByID: Could not load Object with ID " & If(objectID.HasValue, objectID.Value, Nothing) & " - objectType is nothing ")
            Return Nothing
        End If

        ' With no namespace given, a throwaway instance of the type is created through its
        ' parameterless constructor to read its public RootNameSpace; a missing constructor, an
        ' abstract type or a failing getter is swallowed and leaves the namespace empty for the
        ' default below.
        If String.IsNullOrEmpty(RNS) Then
            Try
                ' Create Instance based on Type to determine RNS
                Dim classInstanceObj As Object = Activator.CreateInstance(T)

                Dim rootNamespaceProperty As System.Reflection.PropertyInfo = T.GetProperty("RootNameSpace", BindingFlags.Instance Or BindingFlags.Public)
                If Not IsNothing(rootNamespaceProperty) Then
                    ' GetValue returns Object and is converted to String by late binding; a
                    ' Nothing value keeps RNS empty, so defaultRootNameSpace is used.
                    RNS = rootNamespaceProperty.GetValue(classInstanceObj)
                End If
            Catch ex As Exception

            End Try
        End If

        If String.IsNullOrEmpty(RNS) Then
            RNS = defaultRootNameSpace
        End If

        Dim listbaseClassData As BaseClassData = Nothing

        ' Cached objects are matched by ID with Find, which returns the first match; objects whose
        ' ID is empty never match.
        Select Case loadSource
            Case LoadSource.LocalObjectListOnly
                If RNSObjectDictionary.ContainsKey(RNS) AndAlso RNSObjectDictionary(RNS).ContainsKey(T) Then
                    Return RNSObjectDictionary(RNS)(T).Find(Function(x As BaseClassData) If(x.ID.HasValue, x.ID.Equals(objectID), False))
                Else
                    Return Nothing
                End If
            Case LoadSource.SQLDataBaseOnly
                ' Returns the freshly read object without looking at or adding to the cache,
                ' unless DataBaseManager.forceOfflineMode makes LoadObjectByID treat the request
                ' as All.
                Return LoadObjectByID(T, objectID.Value, RNS, loadSource, isoLevel)
            Case Else
                ' LoadObjectByID runs first and may add the object to the cache; the cache is then
                ' searched again so the caller gets the instance other code already holds. When
                ' LoadObjectByID meets a cached object that is not older than the row, it returns
                ' its newly built copy, and this second lookup hands back the cached instance
                ' instead. For a table excluded by doNotSaveInRNSObjectList nothing is cached, and
                ' the loaded object is returned.
                listbaseClassData = LoadObjectByID(T, objectID.Value, RNS, loadSource, isoLevel)

                Try
                    If RNSObjectDictionary.ContainsKey(RNS) AndAlso RNSObjectDictionary(RNS).ContainsKey(T) Then
                        Dim cachedObject As BaseClassData = RNSObjectDictionary(RNS)(T).Find(Function(x As BaseClassData) If(x.ID.HasValue, x.ID.Equals(objectID), False))
                        If IsNothing(cachedObject) Then
                            Return listbaseClassData
                        Else
                            Return cachedObject
                        End If
                    Else
                        ' If nothing is cached for this namespace and type and the load returned
                        ' Nothing, control falls through to the final Return Nothing.
                        If Not IsNothing(listbaseClassData) Then
                            Return listbaseClassData
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure in the lookup is logged and the method returns Nothing.
                    LogManager.logError(ex, "Could not retrieve Object " & T.Name & " based on ID " & If(objectID.HasValue, objectID.Value, Nothing) & ". ")
                End Try
        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the List of DataRowsObjects if possible or creates a new one from the Local Tables, if it is searched
    ''' for the first time.
    ''' </summary>
    ''' <param name="T">The Type of Datarows in the Objectlist </param>
    ''' <returns>Returns empty List if Local tables are not set properly</returns>
    Public Shared Function getObjectList(ByVal T As Type, RNS As String, Optional ByVal doInitialize As Boolean = False, Optional ByVal scrollFurther As Boolean = False, Optional ByVal readAllObjects As Boolean = False) As List(Of BaseClassData)
        ' Create Instance based on Type
        If String.IsNullOrEmpty(RNS) Then
            ' An empty namespace falls back to the default before LoadObjectList is asked to load
            ' or page in rows.
            RNS = defaultRootNameSpace
        End If
        ' LoadObjectList returns an empty list when the cache already holds objects of this type
        ' and no flag is set, so its result alone cannot be returned here.
        Dim loadedList As List(Of BaseClassData) = LoadObjectList(T, RNS, doInitialize, scrollFurther, readAllObjects)

        ' When the cache has this type, a new List of the cached instances is returned, so callers
        ' can add or remove entries without touching the cache, while the objects themselves are
        ' shared. Otherwise, for instance for a table that is never cached or after a failed load,
        ' the freshly loaded list is returned.
        If RNSObjectDictionary.ContainsKey(RNS) AndAlso RNSObjectDictionary(RNS).ContainsKey(T) Then
            Return RNSObjectDictionary(RNS)(T).Cast(Of BaseClassData)().ToList()
        Else
            Return loadedList
        End If
    End Function

    ''' <summary>
    ''' Gets the List of rowsObjects of a specific table that match parameters
    ''' </summary>
    ''' <param name="filterValue">The value of the filter</param>
    ''' <param name="columnName">The column name that should be looked up</param>
    ''' <param name="T">The type of object whose table should be looked up</param>
    ''' <returns>Returns empty List if Local tables are not set properly</returns>
    Public Shared Function getListByFilter(ByVal filterValue As String, ByVal columnName As String, T As Type, RNS As String, Optional ByVal useSQLQuery As Boolean = False) As List(Of BaseClassData)
        ' Builds a filter expression for one column and matches it against the table definition or
        ' the database. Matching rows become objects that are merged into the cache, so the caller
        ' receives cached instances.
        If String.IsNullOrEmpty(RNS) Then
            RNS = defaultRootNameSpace
        End If

        ' A missing column or value returns an empty list, whereas the overload taking a whole
        ' filter string returns Nothing for an empty filter.
        If String.IsNullOrEmpty(columnName) Or String.IsNullOrEmpty(filterValue) Then
            Return New List(Of BaseClassData)
        End If
        Try
            Dim loadedBaseClassDataList As New List(Of BaseClassData)
            ' Duplicates, differences and intersections below are all judged by
            ' CompareBaseClassData, not by reference.
            Dim compareRowsClass As New CompareBaseClassData(Of BaseClassData)

            ' Create Instance based on Type
            Dim baseClassDataObj As BaseClassData = TryCast(Activator.CreateInstance(T), BaseClassData)
            ' If the type is not a BaseClassData, TryCast gives Nothing and reading tableName
            ' throws; the catch then logs, and an empty list is returned.
            Dim tableName As String = baseClassDataObj.tableName
            ' Determine whether to search numeric or string.
            Dim query As String = ""
            Dim filterValueInt As Integer
            ' The definition serves both to check the column's data type and as the table the
            ' local filter runs against.
            Dim currentTable As DataTable = DataBaseManager.getTableDef(tableName, RNS)
            If IsNothing(currentTable) Then
                LogManager.logError(Nothing, "Table '" & tableName & "' does not exist.")
                Return loadedBaseClassDataList
            End If
            ' filterValue may be passed with "*" as wildcard, or numeric value otherwise.
            ' Gegencheck auf numerischen Typen durchführen.
            If Integer.TryParse(filterValue, filterValueInt) AndAlso currentTable.Columns(columnName).DataType.IsNumericType() Then
                query = columnName & " = " & filterValue
            Else
                If filterValue.Contains("*") Then
                    query = columnName & " LIKE '" & filterValue.Replace("'", "''") & "'"
                Else
                    If filterValue = "NULL" Then
                        query = columnName & " IS NULL"
                    Else
                        query = columnName & " = '" & filterValue.Replace("'", "''") & "'"
                    End If
                End If
            End If

            Dim rowView As System.Data.DataView
            ' useSQLQuery sends the expression straight to getRowsByFilter; a Nothing result table
            ' gives an empty list.
            If useSQLQuery Then
                Dim resultTable As DataTable = DataBaseManager.getRowsByFilter(baseClassDataObj.tableName, query, RNS)
                If Not IsNothing(resultTable) Then
                    rowView = resultTable.AsDataView()
                Else
                    Return New List(Of BaseClassData)
                End If
            Else
                ' Otherwise the expression runs as a DataView RowFilter over the table definition.
                ' Only when it matches no rows is the same expression sent to getRowsByFilter; a
                ' Nothing result there keeps the empty view, which leads to an empty list.
                rowView = New DataView(currentTable)
                rowView.RowFilter = query
                If IsNothing(rowView) OrElse rowView.Count = 0 Then
                    Dim resultTable As DataTable = DataBaseManager.getRowsByFilter(baseClassDataObj.tableName, query, RNS)
                    If Not IsNothing(resultTable) Then
                        rowView = resultTable.AsDataView()
                    End If
                End If
            End If

            If Not IsNothing(rowView) AndAlso rowView.Count > 0 Then
                ' Rows are turned into objects while holding DataBaseManager.ConnectionLock.
                ' LoadObjectByID takes AddToDictionary inside it, so the two locks nest in the
                ' order ConnectionLock, then AddToDictionary.
                SyncLock DataBaseManager.ConnectionLock
                    If BrisaTecConfig.LogConnectionLocks Then
                        LogManager.logDebug("ConnectionLock getListByFilter " & baseClassDataObj.tableName)
                    End If
                    For Each rowItem As DataRowView In rowView
                        ' Rows without a column named after the table plus ID are skipped; for
                        ' table Orders the column must be OrdersID.
                        If rowItem.Row.Table.Columns.Contains(baseClassDataObj.tableName & "ID") Then
                            Dim loadedObject As BaseClassData
                            ' Database rows are built directly with the (DataRow) constructor and
                            ' get the namespace set. Local rows go through LoadObjectByID with
                            ' LoadSource.All, which returns a cached instance when one exists and
                            ' caches new ones.
                            If useSQLQuery Then
                                loadedObject = DirectCast(Activator.CreateInstance(T, rowItem.Row), BaseClassData)
                                Dim rootNamespaceProperty As System.Reflection.PropertyInfo = T.GetProperty("RootNameSpace", BindingFlags.Instance Or BindingFlags.Public)
                                If Not IsNothing(rootNamespaceProperty) Then
                                    rootNamespaceProperty.SetValue(loadedObject, RNS)
                                End If
                            Else
                                loadedObject = LoadObjectByID(T, CInt(rowItem(baseClassDataObj.tableName & "ID")), RNS)
                            End If
                            ' Rows that repeat an ID add a single object, because the comparer
                            ' finds the earlier one.
                            If Not IsNothing(loadedObject) AndAlso Not loadedBaseClassDataList.Contains(loadedObject, compareRowsClass) Then
                                loadedBaseClassDataList.Add(loadedObject)
                            End If
                        End If
                    Next
                    If BrisaTecConfig.LogConnectionLocks Then
                        LogManager.logDebug("END ConnectionLock getListByFilter " & baseClassDataObj.tableName)
                    End If
                End SyncLock

                ' Only objects not yet cached are added to the cache, and the result list is
                ' rebuilt from cached instances.
                SyncLock AddToDictionary
                    If RNSObjectDictionary.ContainsKey(RNS) AndAlso RNSObjectDictionary(RNS).ContainsKey(T) Then
                        ' The difference holds the loaded objects the cache does not yet contain.
                        Dim loadedBaseClassDataListDifference As List(Of BaseClassData) = loadedBaseClassDataList.Except(RNSObjectDictionary(RNS)(T), compareRowsClass).ToList()

                        If useSQLQuery Then
                            ' For database rows, objects the cache already holds (loaded minus
                            ' difference) go to doReplaceObjects, which copies their values into
                            ' the cached instances when the new modifyTime is later.
                            doReplaceObjects(loadedBaseClassDataList.Except(loadedBaseClassDataListDifference, compareRowsClass).ToList(), T, RNS)
                        End If

                        If Not DataBaseManager.doNotSaveInRNSObjectList(tableName, RNS) Then
                            RNSObjectDictionary(RNS)(T).AddRange(loadedBaseClassDataListDifference)
                        End If

                        Dim loadedBaseClassDataListCopy As List(Of BaseClassData) = loadedBaseClassDataList
                        ' Intersect yields elements of its first sequence, so the result consists
                        ' of cached instances in cache order. Example: loaded IDs 5, 7, 9 with
                        ' cached IDs 7, 3 adds 5 and 9, which makes the cache 7, 3, 5, 9 and
                        ' returns 7, 5, 9. For a table excluded by doNotSaveInRNSObjectList
                        ' nothing is added, and only 7 is returned.
                        loadedBaseClassDataList = RNSObjectDictionary(RNS)(T).Intersect(loadedBaseClassDataListCopy, compareRowsClass).ToList()

                    ElseIf RNSObjectDictionary.ContainsKey(RNS) Then
                        If Not DataBaseManager.doNotSaveInRNSObjectList(tableName, RNS) Then
                            ' The loaded list itself becomes the cache list for this type, so the
                            ' returned list and the cache share one List instance, and changes the
                            ' caller makes to it show up in the cache.
                            RNSObjectDictionary(RNS).Add(T, loadedBaseClassDataList)
                        End If
                    Else
                        If Not DataBaseManager.doNotSaveInRNSObjectList(tableName, RNS) Then
                            ' The same sharing as above applies, with a new namespace entry
                            ' created around the list.
                            RNSObjectDictionary.Add(RNS, New Dictionary(Of Type, List(Of BaseClassData))() From {{T, loadedBaseClassDataList}})
                        End If
                    End If
                End SyncLock
            End If

            Return loadedBaseClassDataList
        Catch ex As Exception
            LogManager.logError(ex, "Could not retrieve ObjectList " & T.Name & ". ")
        End Try
        ' Reached only after an exception has been logged.
        Return New List(Of BaseClassData)
    End Function
    ''' <summary>
    ''' Gets the List of rowsObjects of a specific table that match parameters
    ''' </summary>
    ''' <param name="filterString">The value of the filter</param>
    ''' <param name="RNS">The root namespace whose database should be used</param>
    ''' <param name="T">The type of object whose table should be looked up</param>
    ''' <returns>Returns empty List if Local tables are not set properly</returns>
    Public Shared Function getListByFilter(ByVal filterString As String, T As Type, RNS As String) As List(Of BaseClassData)
        ' Unlike the column overload, this one only reads from the database and never adds to the
        ' cache. Rows whose ID is cached come back as the cached instance, the rest as new
        ' uncached objects.
        If String.IsNullOrEmpty(RNS) Then
            RNS = defaultRootNameSpace
        End If

        ' An empty filter string returns Nothing, not an empty list.
        If String.IsNullOrEmpty(filterString) Then
            Return Nothing
        End If
        Try
            Dim loadedBaseClassDataList As New List(Of BaseClassData)
            ' Create Instance based on Type
            Dim baseClassDataObj As BaseClassData = TryCast(Activator.CreateInstance(T), BaseClassData)

            Dim resultTable As New DataTable
            ' The filter string is handed to getRowsByFilter unchanged, with 0 and 5000 as further
            ' arguments, so its syntax and quoting are up to the caller.
            resultTable = DataBaseManager.getRowsByFilter(baseClassDataObj.tableName, filterString, RNS, 0, 5000)

            If Not IsNothing(resultTable) AndAlso resultTable.Rows.Count > 0 Then
                ' Looked up once for the loop; a type without a public instance RootNameSpace
                ' property keeps whatever namespace its constructor set.
                Dim rootNamespaceProperty As System.Reflection.PropertyInfo = T.GetProperty("RootNameSpace", BindingFlags.Instance Or BindingFlags.Public)

                SyncLock DataBaseManager.ConnectionLock
                    If BrisaTecConfig.LogConnectionLocks Then
                        LogManager.logDebug("ConnectionLock getListByFilter2 " & baseClassDataObj.tableName)
                    End If
                    For Each row As DataRow In resultTable.Rows
                        ' Requires a public constructor taking a DataRow; without one,
                        ' CreateInstance throws, and the whole call returns an empty list.
                        Dim createdObject As Object = Activator.CreateInstance(T, row)
                        If Not IsNothing(rootNamespaceProperty) Then
                            rootNamespaceProperty.SetValue(createdObject, RNS)
                        End If

                        If RNSObjectDictionary.ContainsKey(RNS) AndAlso RNSObjectDictionary(RNS).ContainsKey(T) Then
                            ' Nullable(Of Integer).Equals matches only when the boxed cell is an
                            ' Integer of the same value, so an ID column stored as another numeric
                            ' type never finds the cached object, and the new instance is used.
                            Dim baseClassDataList As BaseClassData = RNSObjectDictionary(RNS)(T).Find(Function(x As BaseClassData) If(x.ID.HasValue, x.ID.Equals(row(baseClassDataObj.tableName & "ID")), False))
                            If IsNothing(baseClassDataList) Then
                                loadedBaseClassDataList.Add(createdObject)
                            Else
                                loadedBaseClassDataList.Add(baseClassDataList)
                            End If
                        Else
                            loadedBaseClassDataList.Add(createdObject)
                        End If
                    Next
                    If BrisaTecConfig.LogConnectionLocks Then
                        LogManager.logDebug("END ConnectionLock getListByFilter2 " & baseClassDataObj.tableName)
                    End If
                End SyncLock
            End If


            Return loadedBaseClassDataList
        Catch ex As Exception
            LogManager.logError(ex, "Could not retrieve ObjectList " & T.Name & " based on filter " & filterString & ". ")
        End Try
        Return New List(Of BaseClassData)
    End Function

    ''' <summary>
    ''' Executes the Command or/and return newly inserted IDs (@@Identity)
    ''' </summary>
    ''' <param name="query"></param>
    ''' <param name="RNS"></param>
    ''' <returns></returns>
    Public Shared Function ExecuteCommandAndReturnIDs(ByVal query As String, RNS As String, Optional ByVal isoLevel As IsolationLevel = IsolationLevel.ReadCommitted) As List(Of Integer)
        ' Runs the query and collects the first column of every returned row as integers. A
        ' failure to find a connection string is logged and gives an empty list.
        Dim loadedResults As New List(Of Integer)
        If String.IsNullOrEmpty(RNS) Then
            RNS = defaultRootNameSpace
        End If
        Dim LoadedConnectionString As String = ""

        If LoadedConnectionString = "" Then
            Try
                ' Retrieve ConnectionString by RootNameSpace
                LoadedConnectionString = Configs.ConfigManager.getConfig(RNS).IConnectionString
                If String.IsNullOrEmpty(LoadedConnectionString) Then
                    LoadedConnectionString = Configs.ConfigManager.getConfig(RNS).IWiWaConnectionString
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Could not retrieve default connectionstring ExecuteCommandAndReturnID and query = " & query)
                Return loadedResults
            End Try
        End If

        ' A Nothing result table yields an empty list.
        Dim resultTable As DataTable = DataBaseManager.ExecuteCommandAndReturnSingleTable(query, LoadedConnectionString, True, isoLevel)

        If Not IsNothing(resultTable) Then

            For Each row As DataRow In resultTable.Rows
                ' DBNull cells are skipped; other cells are converted to text and parsed, so a
                ' cell holding 17 adds 17, while non-integer text throws a FormatException that
                ' this method does not catch.
                If Not IsDBNull(row(0)) Then
                    loadedResults.Add(Integer.Parse(row(0)))
                End If
            Next
        End If

        Return loadedResults
    End Function

    ''' <summary>
    ''' Returns objects based on the passing Query and type
    ''' </summary>
    ''' <param name="ResultType">Type of Object that will be returned (e.g. Order, Mandate). Single Type only currently possible.</param>
    ''' <param name="query">Select Query that is used to find the relevant Objects in Database. Should only return IDColumn. </param>
    ''' <param name="ConnectionString"></param>
    ''' <returns>Returns the list of objects found by the query</returns>
    Public Shared Function GetObjectsByQuery(ByVal ResultType As Type, ByVal query As String, RNS As String, Optional ByVal ConnectionString As String = "", Optional ByVal isoLevel As IsolationLevel = IsolationLevel.ReadCommitted) As List(Of BaseClassData)
        ' Runs the query, reads an ID from the first column of each row and resolves it through
        ' getObjectByID with LoadSource.All, so objects come back in row order and as cached
        ' instances where possible. Every early exit returns the empty list, never Nothing.
        Dim loadedResults As New List(Of BaseClassData)
        If String.IsNullOrEmpty(RNS) Then
            RNS = defaultRootNameSpace
        End If
        If IsNothing(ResultType) Then
            LogManager.logError(Nothing, "Cannot perform SQL query search, resulttype not set.")
            Return loadedResults
        End If
        ' Abstract types are refused because getObjectByID and LoadObjectByID must instantiate the
        ' type.
        If ResultType.IsAbstract Then
            LogManager.logError(Nothing, "Cannot read object for query search " & query & " because resultType " & ResultType.ToString() & " is abstract.")
            Return loadedResults
        End If

        ' An empty connection string is replaced from the namespace's configuration, as in
        ' ExecuteCommandAndReturnIDs.
        If ConnectionString = "" Then
            Try
                ' Retrieve ConnectionString by RootNameSpace
                ConnectionString = Configs.ConfigManager.getConfig(RNS).IConnectionString
                If String.IsNullOrEmpty(ConnectionString) Then
                    ConnectionString = Configs.ConfigManager.getConfig(RNS).IWiWaConnectionString
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Could not retrieve default connectionstring for GetObjectsByQuery search")
                Return loadedResults
            End Try
        End If

        Dim resultTable As DataTable = DataBaseManager.ExecuteCommandAndReturnSingleTable(query, ConnectionString, True, isoLevel)

        If Not IsNothing(resultTable) Then
            Dim nullResultCount As Boolean = False
            Dim resultCount As Integer = 0
            ' Above 5000 rows, a modal WPF message box asks whether to continue and blocks this
            ' call until the user answers; No returns the empty list, and Yes loads every row.
            If resultTable.Rows.Count > 5000 Then
                LogManager.logDebug("More than 5000 results for Query:" & query)
                If MessageBox.Show("Mehr als 5000 Ergebnisse für " & ResultType.Name & " gefunden (" & resultTable.Rows.Count & "). Wollen Sie fortfahren? Dies wird vermutlich eine sehr lange Zeit in Anspruch nehmen.", "Fortfahren?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                    Return loadedResults
                End If
            End If
            ' Each row costs one getObjectByID call. A repeated ID adds the same instance again,
            ' since no duplicate check is made, and rows whose object cannot be loaded only count
            ' toward the debug message below.
            For Each row As DataRow In resultTable.Rows
                If Not IsDBNull(row(0)) Then
                    Dim loadedObj As BaseClassData = ObjectCreationManager.getObjectByID(Integer.Parse(row(0)), ResultType, RNS)
                    If Not IsNothing(loadedObj) Then
                        loadedResults.Add(loadedObj)
                        resultCount += 1
                    Else
                        nullResultCount = True
                    End If
                End If
            Next
            ' A single debug line is written however many rows failed to load.
            If nullResultCount Then
                LogManager.logDebug("At least one result returned nothing while performing query search")
            End If
        End If
        Return loadedResults
    End Function

#Region "Load Objects"
    ''' <summary>
    ''' Gets the object by id either from the RNSObjectDictionary or from the DB
    ''' </summary>
    ''' <param name="T">The type(class) of the object, e.g. Position</param>
    ''' <param name="ID">The ID which the object should have(PK)</param>
    ''' <returns>Returns a BaseClassData instance(e.g. Position object instance)</returns>
    Private Shared Function LoadObjectByID(ByVal T As Type, ByVal ID As Integer, RNS As String, Optional ByVal loadSource As LoadSource = LoadSource.All, Optional ByVal isoLevel As IsolationLevel = IsolationLevel.ReadCommitted) As BaseClassData
        ' Determine if object can be loaded by only SQL or if objects could already be found in local tables
        Dim loadSQLOnly As Boolean = True
        ' loadSQLOnly only decides whether the cache is searched before any table is read. It
        ' becomes False for LocalTablesOnly and SQLDataBaseOnly and stays True for the other
        ' sources.
        Select Case loadSource
            Case LoadSource.LocalTablesOnly
                loadSQLOnly = False
            Case LoadSource.SQLDataBaseOnly
                loadSQLOnly = False
            Case LoadSource.All, LoadSource.LocalTablesAndObjectList

        End Select

        If String.IsNullOrEmpty(RNS) Then
            RNS = defaultRootNameSpace
        End If

        ' Fix to load delivery tables!
        SyncLock AddToDictionary
            ' Recreates the cache under the writers' lock if the field is ever Nothing.
            If IsNothing(RNSObjectDictionary) Then
                RNSObjectDictionary = New Dictionary(Of String, Dictionary(Of Type, List(Of BaseClassData)))
            End If
        End SyncLock
        ' In forced offline mode, a SQLDataBaseOnly request is handled as All: cache first, then
        ' the local table, then the getRowByID fallback, and the result is cached.
        If DataBaseManager.forceOfflineMode Then
            loadSQLOnly = True
            If loadSource = LoadSource.SQLDataBaseOnly Then
                loadSource = LoadSource.All
            End If
        End If
        Try
            ' A Nothing type goes to the catch, which logs 'No Type given' and returns Nothing.
            If IsNothing(T) Then
                Throw New Exception("Parameter <T> (type) is nothing.")
            End If
            ' Stuff used for object that is not directly read into SQL db but already exists in local tableView
            If loadSQLOnly And (RNSObjectDictionary.ContainsKey(RNS) AndAlso RNSObjectDictionary(RNS).ContainsKey(T)) And (Not loadSource = LoadSource.LocalTablesOnly And Not loadSource = LoadSource.SQLDataBaseOnly) Then
                Dim existingBaseClassData As BaseClassData = RNSObjectDictionary(RNS)(T).Find(Function(x As BaseClassData) (If(x.ID.HasValue, x.ID.Equals(ID), False)))
                If Not IsNothing(existingBaseClassData) Then
                    Return existingBaseClassData
                ElseIf loadSource = LoadSource.LocalObjectListOnly Then
                    Return Nothing
                End If
            End If
            ' Stuff for creating BaseClassData including row loading
            Dim loadedObject As BaseClassData = TryCast(Activator.CreateInstance(T), BaseClassData)

            If Not IsNothing(loadedObject) Then
                ' SQLDataBaseOnly reads the row by ID directly, without looking at the local
                ' table.
                If loadSource = LoadSource.SQLDataBaseOnly Then
                    Dim row As DataRow = DataBaseManager.getRowByID(loadedObject.tableName, ID, isoLevel, RNS)
                    If Not IsNothing(row) Then
                        loadedObject = DirectCast(Activator.CreateInstance(T, row), BaseClassData)
                    End If
                Else
                    Dim currentTable As DataTable = DataBaseManager.getTable(loadedObject.tableName, RNS)

                    ' When the local table is missing or empty, the row is read from the database
                    ' unless only local tables were requested.
                    If Not IsNothing(currentTable) AndAlso currentTable.Rows.Count > 0 Then
                        Dim rowArray As DataRow()
                        ' The row is found by the first primary key column, or by the table name
                        ' plus ID when no key is defined; for ID 42 in Orders without a key, the
                        ' expression is OrdersID = 42.
                        If currentTable.PrimaryKey.Count > 0 Then
                            rowArray = currentTable.Select(currentTable.PrimaryKey(0).ColumnName & " = " & ID)
                        Else
                            rowArray = currentTable.Select(currentTable.TableName & "ID = " & ID)
                        End If

                        ' Create Object by DataRow
                        If Not IsNothing(rowArray) AndAlso rowArray.Count = 1 Then
                            ' rowArray is a DataRow array, which converts to the Object array
                            ' CreateInstance expects and so becomes the argument list itself; with
                            ' exactly one element, this calls the same (DataRow) constructor as
                            ' the other paths.
                            loadedObject = DirectCast(Activator.CreateInstance(T, rowArray), BaseClassData)
                        ElseIf Not loadSource = LoadSource.LocalTablesAndObjectList And Not loadSource = LoadSource.LocalTablesOnly Then
                            ' Retrieve Data from DataBase by ID
                            Dim row As DataRow = DataBaseManager.getRowByID(loadedObject.tableName, ID, isoLevel, RNS)
                            If Not IsNothing(row) Then
                                loadedObject = DirectCast(Activator.CreateInstance(T, row), BaseClassData)
                            End If
                        End If
                    ElseIf Not loadSource = LoadSource.LocalTablesAndObjectList And Not loadSource = LoadSource.LocalTablesOnly Then
                        Dim row As DataRow = DataBaseManager.getRowByID(loadedObject.tableName, ID, isoLevel, RNS)
                        If Not IsNothing(row) Then
                            loadedObject = DirectCast(Activator.CreateInstance(T, row), BaseClassData)
                        End If
                    End If
                End If

                If IsNothing(loadedObject) Then
                    Return Nothing
                End If

                ' Every loaded object is tagged with the namespace it was loaded for; types
                ' without a public RootNameSpace property are left as built.
                Dim rootNamespaceProperty As System.Reflection.PropertyInfo = T.GetProperty("RootNameSpace", BindingFlags.Instance Or BindingFlags.Public)
                If Not IsNothing(rootNamespaceProperty) Then
                    rootNamespaceProperty.SetValue(loadedObject, RNS)
                End If

                If loadSource = LoadSource.SQLDataBaseOnly Then
                    If loadedObject.ID Is Nothing Then
                        Return Nothing
                    End If
                    ' Catalouge request should only return object if it does not exist in local cache -> it's not needed, causes high memory consumption on larger retrieve
                    Return loadedObject
                End If

                ' Add new loaded BaseClassData to External Dictionary
                SyncLock AddToDictionary
                    ' An uncached object is added only if it has an ID and its table is not
                    ' excluded. A cached object is refreshed only when both modifyTimes are set
                    ' and the cached one is older.
                    If RNSObjectDictionary.ContainsKey(RNS) AndAlso RNSObjectDictionary(RNS).ContainsKey(T) Then
                        ' Check if BaseClassData was already added to Object List, if so do not add it and replaceAllValues instead
                        Dim existingBaseClassData As BaseClassData = RNSObjectDictionary(RNS)(T).Find(Function(x As BaseClassData) (If(x.ID.HasValue, x.ID.Equals(ID), False)))
                        If IsNothing(existingBaseClassData) Then
                            If loadedObject.ID.HasValue Then
                                ' Only cache if value is set
                                If Not DataBaseManager.doNotSaveInRNSObjectList(loadedObject.tableName, RNS) Then
                                    RNSObjectDictionary(RNS)(T).Add(loadedObject)
                                End If
                            End If
                        ElseIf Not IsNothing(existingBaseClassData) AndAlso Not IsNothing(loadedObject) AndAlso
                            Not IsNothing(existingBaseClassData.modifyTime) AndAlso Not IsNothing(loadedObject.modifyTime) AndAlso
                            existingBaseClassData.modifyTime < loadedObject.modifyTime Then
                            ' Example: a cached modifyTime of 10:00 against a loaded one of 10:05
                            ' copies the loaded values into the cached instance in place, so every
                            ' holder sees them, and that cached instance becomes the result. If
                            ' the cached object is as new or newer, it is left alone, and the
                            ' freshly built object is returned instead.
                            RNSObjectDictionary(RNS)(T)(RNSObjectDictionary(RNS)(T).IndexOf(existingBaseClassData)).replaceAllValues(loadedObject)
                            loadedObject = RNSObjectDictionary(RNS)(T)(RNSObjectDictionary(RNS)(T).IndexOf(existingBaseClassData))
                        End If
                    Else
                        ' The first object of a type, or of a namespace, starts a new list, again
                        ' only when it has an ID.
                        If loadedObject.ID.HasValue Then
                            If RNSObjectDictionary.ContainsKey(RNS) Then
                                If Not DataBaseManager.doNotSaveInRNSObjectList(loadedObject.tableName, RNS) Then
                                    RNSObjectDictionary(RNS).Add(T, New List(Of BaseClassData) From {loadedObject})
                                End If
                            Else
                                If Not DataBaseManager.doNotSaveInRNSObjectList(loadedObject.tableName, RNS) Then
                                    RNSObjectDictionary.Add(RNS, New Dictionary(Of Type, List(Of BaseClassData))() From {{T, New List(Of BaseClassData) From {loadedObject}}})
                                End If
                            End If
                        End If
                    End If

                End SyncLock
            End If

            ' Return added or retrieved baseClassData
            If loadedObject.ID Is Nothing Then
                ' Objects without an ID are never returned, whether they came from a row or are
                ' still the parameterless instance.
                Return Nothing
            Else
                Return loadedObject
            End If
        Catch ex As Exception
            ' Failures are logged with the type name, or 'No Type given' when the type was
            ' Nothing, and end in Nothing.
            LogManager.logError(ex, "Could not load object list by ID for type " & If(IsNothing(T), "No Type given", T.Name) & " for ID " & ID)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates a List<> of BaseClassData  objects based on the type,
    ''' i.e. a List of Position objects
    ''' </summary>
    ''' <param name="T">The type of the list, i.e. class Position </param>
    ''' <returns>Returns list of BaseClassData</returns>
    Public Shared Function LoadObjectList(ByVal T As Type, RNS As String, Optional ByVal doInitialize As Boolean = False, Optional ByVal scrollFurther As Boolean = False, Optional ByVal readAllObjects As Boolean = False) As List(Of BaseClassData)
        ' Loads one page of the type's table, or up to 10000 rows when readAllObjects is set,
        ' turns each row into an object and caches those not yet cached. The freshly built objects
        ' are returned, not the cached instances.
        If String.IsNullOrEmpty(RNS) Then
            RNS = defaultRootNameSpace
        End If

        SyncLock AddToDictionary
            If IsNothing(RNSObjectDictionary) Then
                RNSObjectDictionary = New Dictionary(Of String, Dictionary(Of Type, List(Of BaseClassData)))
            End If
        End SyncLock
        ' Check for table existence
        Try
            ' Create Instance based on type
            Dim templateObject As BaseClassData = TryCast(Activator.CreateInstance(T), BaseClassData)
            Dim compareRowsClass As New CompareBaseClassData(Of BaseClassData)
            If Not IsNothing(templateObject) Then
                Dim chunkCount As Integer = 1
                ' Pages are 200 rows, and the page number comes from how many objects are cached;
                ' Math.Round rounds halves to even. 450 cached gives 2.25, page 2; 500 gives 2.5,
                ' also page 2; 100 gives 0.5, rounded to 0 and raised to 1. scrollFurther adds one
                ' page, so 450 cached becomes page 3, but 100 cached stays page 1.
                Dim chunkSize As Integer = 200
                If RNSObjectDictionary.ContainsKey(RNS) AndAlso RNSObjectDictionary(RNS).ContainsKey(T) Then

                    Dim currentListCount As Integer = RNSObjectDictionary(RNS)(T).Count
                    If currentListCount > 0 Then
                        ' Make chunk size larger if the list has already been loaded before
                        chunkCount = Math.Round(currentListCount / chunkSize, 0)
                        If chunkCount = 0 Then
                            chunkCount = 1
                        ElseIf scrollFurther Then
                            chunkCount += 1
                        End If
                    End If

                    ' With objects already cached and no flag set, nothing is read and an empty
                    ' list comes back; getObjectList then supplies the cached objects, so a direct
                    ' caller must not read the empty list as an empty table.
                    If RNSObjectDictionary(RNS)(T).Count > 0 AndAlso Not doInitialize AndAlso Not scrollFurther AndAlso Not readAllObjects Then
                        Return New List(Of BaseClassData)
                    End If
                End If

                Dim currentTable As DataTable
                If readAllObjects Then
                    ' readAllObjects ignores the page and passes 10000 as the last getTable
                    ' argument.
                    currentTable = DirectCast(DataBaseManager.getTable(templateObject.tableName, RNS, , , 10000), DataTable)
                Else
                    ' The page gives the last two getTable arguments: page 3 passes (3 - 1) * 200
                    ' = 400 and 200.
                    currentTable = DirectCast(DataBaseManager.getTable(templateObject.tableName, RNS, , (chunkCount - 1) * chunkSize, chunkSize), DataTable)
                End If

                ' A missing table is logged, with a note when the namespace has no cache entry at
                ' all, and gives an empty list.
                If IsNothing(currentTable) Then
                    LogManager.logError(Nothing, "Did not find table subset for table " & templateObject.tableName & " in RNS " & RNS & " (maybe table does not exist)." &
                                        If(RNSObjectDictionary.ContainsKey(RNS), "", " - RNSObjectDictionary does NOT contain RNS " & RNS & "!"))
                    Return New List(Of BaseClassData)
                End If

                Dim loadedObjectList As New List(Of BaseClassData)
                Dim rootNamespaceProperty As System.Reflection.PropertyInfo = T.GetProperty("RootNameSpace", BindingFlags.Instance Or BindingFlags.Public)

                SyncLock DataBaseManager.ConnectionLock
                    If BrisaTecConfig.LogConnectionLocks Then
                        LogManager.logDebug("ConnectionLock LoadObjectList " & templateObject.tableName)
                    End If

                    ' Every row becomes an object through the (DataRow) constructor, without an ID
                    ' check or a cache lookup, so objects already cached are built again here.
                    For Each row As DataRow In currentTable.Rows
                        Dim baseClassDataObject As Object = Activator.CreateInstance(T, row)
                        If Not IsNothing(rootNamespaceProperty) Then
                            rootNamespaceProperty.SetValue(baseClassDataObject, RNS)
                        End If
                        loadedObjectList.Add(baseClassDataObject)
                    Next
                    If BrisaTecConfig.LogConnectionLocks Then
                        LogManager.logDebug("END ConnectionLock LoadObjectList " & templateObject.tableName)
                    End If
                End SyncLock

                ' Add the List to the RNS-to-Object-Type Dictionary
                SyncLock AddToDictionary

                    ' Except --> only add missing values (instead of looping => performance (50% less than before))
                    If RNSObjectDictionary.ContainsKey(RNS) AndAlso RNSObjectDictionary(RNS).ContainsKey(T) Then
                        ' Replace loaded list with Difference of Object List and newly loaded List (currentTable)
                        Dim loadedObjectListDifference As List(Of BaseClassData) = loadedObjectList.Except(RNSObjectDictionary(RNS)(T), compareRowsClass).ToList()

                        ' Only add difference to Dictionary
                        If Not DataBaseManager.doNotSaveInRNSObjectList(templateObject.tableName, RNS) AndAlso loadedObjectListDifference.Count > 0 Then
                            RNSObjectDictionary(RNS)(T).AddRange(loadedObjectListDifference)
                        End If

                    ElseIf RNSObjectDictionary.ContainsKey(RNS) Then
                        ' Add the List to the RNS-Object-Dictionary
                        If Not DataBaseManager.doNotSaveInRNSObjectList(templateObject.tableName, RNS) Then
                            ' The loaded list itself becomes the cache list, so the returned list
                            ' and the cache share one instance.
                            RNSObjectDictionary(RNS).Add(T, loadedObjectList)
                        End If
                    Else
                        ' Add the List to the RNS-Object-Dictionary
                        If Not DataBaseManager.doNotSaveInRNSObjectList(templateObject.tableName, RNS) Then
                            RNSObjectDictionary.Add(RNS, New Dictionary(Of Type, List(Of BaseClassData)) From {{T, loadedObjectList}})
                        End If
                    End If
                    ' Every branch returns the freshly built list; for IDs that were already
                    ' cached, these are new objects, not the cached instances. Returning inside
                    ' SyncLock releases the lock.
                    Return loadedObjectList
                End SyncLock
            End If
            Return New List(Of BaseClassData)
        Catch ex As Exception
            ' Failures are logged and end in an empty list.
            LogManager.logError(ex, "Could not load object list for type " & T.Name & Environment.NewLine)
            Return New List(Of BaseClassData)
        End Try
    End Function

#End Region

#Region "replace/add object in dictionary/objectslist"

    ''' <summary>
    ''' SQL texts keyed by QueryEnum. Each selects a single ID column, the shape GetObjectsByQuery
    ''' reads from the first column, and several contain the token [MINYEAR] in the stored text.
    ''' </summary>
    Private Shared preDefinedQueries As New Dictionary(Of QueryEnum, String) From
        {
            {QueryEnum.DeliverableMandateIDs,
             "SELECT MandateID FROM Mandate as M " &
             "WHERE EXISTS (SELECT 1 FROM MandatePosition MP " &
             "WHERE M.MandateID = MP.MandateID AND MP.Cancellation = 'false' " &
             " AND MP.DeliverableAmount > MP.BookedAmount AND MP.InvoicedAmount < MP.Amount ) "
            },
            {QueryEnum.InvoiceableMandateIDs,
             "SELECT MandateID FROM Mandate as M " &
             " WHERE EXISTS (SELECT 1 FROM MandatePosition MP " &
             "WHERE M.MandateID = MP.MandateID AND MP.Cancellation = 'false' " &
             " AND MP.BookedAmount > MP.InvoicedAmount AND MP.Amount > 0 AND MP.InvoicedAmount < MP.Amount) "
            },
            {QueryEnum.DelayedOrderIDs,
             "SELECT OrdersID FROM Orders As O " & vbNewLine &
             "                 WHERE O.DeliveryComplete = 'false' AND  YEAR(o.documentdate) >= [MINYEAR] AND (" & vbNewLine &
             "                 (Year(O.fixedDate) >= [MINYEAR] And O.fixedDate < DateAdd(DD, 1, CAST(CURRENT_TIMESTAMP As Date))) " &
             "Or (O.DocumentDate < DateAdd(DD, -14, CAST(CURRENT_TIMESTAMP As Date))))" & vbNewLine &
             "                  And EXISTS (SELECT 1 FROM OrdersPosition OP WHERE O.OrdersID = OP.OrdersID And OP.Cancellation = 'false' " &
             "AND OP.DeliveredAmount < OP.Amount ) " & vbNewLine &
             vbTab & vbTab & vbTab & vbTab & "  And ( Transmitted = 1 Or YEAR(documentPrinted) > 1900) "
            },
            {QueryEnum.DelayedMandateIDs,
             "SELECT MandateID FROM Mandate as M " & vbNewLine &
             "        WHERE  YEAR(M.fixedDate) > [MINYEAR] AND M.fixedDate <  DATEADD(DD, 1, CAST(CURRENT_TIMESTAMP AS DATE))" & vbNewLine &
             "        AND EXISTS (SELECT 1 FROM MandatePosition MP " & vbNewLine &
             "        WHERE M.MandateID = MP.MandateID AND MP.Cancellation = 'false' AND MP.Amount > MP.BookedAmount) "
            },
            {QueryEnum.DelayedOpenItemCredIDs,
             "SELECT OpenItemCredID FROM OpenItemCred as O " & vbNewLine &
             "        WHERE Closed = 'false' AND YEAR(O.netTarget) > [MINYEAR] AND O.netTarget <  DATEADD(DD, 1, CAST(CURRENT_TIMESTAMP AS DATE))"
            },
            {QueryEnum.DueMandateTemplateIDs,
             "SELECT MandateTemplateID FROM MandateTemplate as P " &
             " WHERE IsInactive = 'false'" &
             " AND EXISTS(SELECT 1 FROM Offer as O WHERE O.MandateTemplateID = P.MandateTemplateID) " &
             "  AND (( NOT DayInterval is NULL AND DATEADD(DD,Dayinterval , LastPayDate) <  CAST(CURRENT_TIMESTAMP AS DATE)) " &
             " OR  ( Not MonthInterval Is NULL And DateAdd(MM, MonthInterval , LastPayDate) <  CAST(CURRENT_TIMESTAMP As Date)))"
            },
            {QueryEnum.ReservedMandateIDsByArticleIDs,
             "SELECT mp.MandateID FROM dbo.MandatePosition AS MP" & vbNewLine &
             "         WHERE (DropShipment = 'False') AND (Cancellation = 'False')" & vbNewLine &
             "         GROUP BY ArticleID, MandateID" & vbNewLine &
             "         HAVING (SUM(Amount - BookedAmount) > 0) "
            },
            {QueryEnum.ReservedMandatePositionsByArticleIDs,
             "SELECT mp.MandatePositionID FROM dbo.MandatePosition AS MP" & vbNewLine &
             "         WHERE (DropShipment = 'False') AND (Cancellation = 'False') AND " &
             "NOT EXISTS(SELECT 1 FROM RelOrderMandate WHERE MandatePositionID = mp.MandatePositionID) " & vbNewLine &
             "         GROUP BY ArticleID, MandatePositionID" & vbNewLine &
             "         HAVING (SUM(Amount - BookedAmount) > 0 AND SUM(Amount - BookedAmount) > SUM(DeliverableAmount)) "
            }
        }

    ''' <summary>
    ''' Keys of preDefinedQueries, which has exactly one entry for each of the eight members.
    ''' </summary>
    Public Enum QueryEnum
        DeliverableMandateIDs
        InvoiceableMandateIDs
        DelayedOrderIDs
        DelayedMandateIDs
        DelayedOpenItemCredIDs
        DueMandateTemplateIDs
        ReservedMandateIDsByArticleIDs
        ReservedMandatePositionsByArticleIDs
    End Enum
    ''' <summary>
    ''' Lock object held by LoadObjectByID, LoadObjectList, getListByFilter, addObjectToList and
    ''' CreateObjectsByDataRows while they change the cache.
    ''' </summary>
    Public Shared AddToDictionary = New Object()
    ''' <summary>
    ''' Replaces objects in working list with newly searched objects
    ''' </summary>
    ''' <param name="objectsToReplace"></param>
    Public Shared Sub doReplaceObjects(objectsToReplace As List(Of BaseClassData), T As Type, RNS As String, Optional ByVal force As Boolean = False)
        ' Each object is matched to a cached one with Equals, and its values are copied over
        ' through replaceAllValues when force is set, or when both modifyTimes are set and the
        ' cached one is older; AndAlso binds tighter than OrElse, so force skips the time checks.
        ' Unmatched objects are ignored and nothing is added. No lock is taken here, and
        ' getListByFilter calls this inside AddToDictionary. The namespace must already have a
        ' cache entry, because only the type is checked.
        For Each baseClassDataObj As BaseClassData In objectsToReplace
            ' If returned BaseClassData also exist in WorkList replace their values with the new ones
            If RNSObjectDictionary(RNS).ContainsKey(T) Then
                Dim foundBaseClassData As BaseClassData = RNSObjectDictionary(RNS)(T).Find(Function(y As BaseClassData) y.Equals(baseClassDataObj))

                If Not IsNothing(foundBaseClassData) AndAlso Not IsNothing(baseClassDataObj) AndAlso
                    (force OrElse Not IsNothing(foundBaseClassData.modifyTime) AndAlso
                     Not IsNothing(baseClassDataObj.modifyTime) AndAlso
                     foundBaseClassData.modifyTime < baseClassDataObj.modifyTime) Then
                    foundBaseClassData.replaceAllValues(baseClassDataObj, force)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The namespace is used as given, without falling back to defaultRootNameSpace; an object
    ''' without an ID is ignored, with no event even when raiseEventEvenIfAlreadyAdded is set.
    ''' </summary>
    Public Shared Sub addObjectToList(ByVal objectToAdd As BaseClassData, RNS As String, raiseEventEvenIfAlreadyAdded As Boolean)
        If IsNothing(objectToAdd) Then Return
        If objectToAdd.ID.HasValue Then
            Dim baseClassDataType As Type = objectToAdd.GetType
            Dim [raiseEvent] As Boolean = False
            SyncLock AddToDictionary
                If RNSObjectDictionary.ContainsKey(RNS) AndAlso RNSObjectDictionary(RNS).ContainsKey(baseClassDataType) Then
                    ' An ID already cached leaves the cache unchanged; the event then fires only
                    ' when raiseEventEvenIfAlreadyAdded is set and carries the passed object
                    ' rather than the cached one.
                    If IsNothing(RNSObjectDictionary(RNS)(baseClassDataType).Find(Function(x As BaseClassData) If(x.ID.HasValue, x.ID.Equals(objectToAdd.ID), False))) AndAlso Not DataBaseManager.doNotSaveInRNSObjectList(objectToAdd.tableName, RNS) Then
                        RNSObjectDictionary(RNS)(baseClassDataType).Add(objectToAdd)
                        [raiseEvent] = True
                    Else
                        ' already added...do nothing
                    End If
                ElseIf RNSObjectDictionary.ContainsKey(RNS) Then
                    If Not DataBaseManager.doNotSaveInRNSObjectList(objectToAdd.tableName, RNS) Then
                        RNSObjectDictionary(RNS).Add(baseClassDataType, New List(Of BaseClassData) From {objectToAdd})
                        [raiseEvent] = True
                    End If
                Else
                    If Not DataBaseManager.doNotSaveInRNSObjectList(objectToAdd.tableName, RNS) Then
                        RNSObjectDictionary.Add(RNS, New Dictionary(Of Type, List(Of BaseClassData))() From {{baseClassDataType, New List(Of BaseClassData) From {objectToAdd}}})
                        [raiseEvent] = True
                    End If
                End If
            End SyncLock
            ' The event is raised after the lock is released, so handlers do not run while
            ' AddToDictionary is held. Example: ID 5 already cached with the flag False raises
            ' nothing, while a new ID 6 is added and raises.
            If [raiseEvent] Or raiseEventEvenIfAlreadyAdded Then
                RaiseEvent ObjectAddedOrChanged(objectToAdd)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates DataBasObjects and adds them to the RNSObjectDictionary (Objects are updated or added if they do not yet exist)
    ''' and to filteredBaseClassDataList (Objects are only added if they have been previously added to the ObjectList)
    ''' </summary>
    ''' <param name="objectList"></param>
    ''' <param name="RNS"></param>
    ''' <param name="reloadPositionsAsWell"></param>
    Public Shared Sub CreateObjectsByDataRows(objectList As IEnumerable(Of DataRow), RNS As String, Optional ByVal reloadPositionsAsWell As Boolean = True)

        ' Each row becomes an object of the type found for its table and is merged into the cache:
        ' a cached object with the same ID gets the new values through replaceAllValues, and
        ' otherwise the object is added unless its table is excluded. Rows whose namespace has no
        ' cache entry at all are neither cached nor reported.
        If String.IsNullOrEmpty(RNS) Then
            RNS = defaultRootNameSpace
        End If

        Try
            Dim filteredBaseClassDataList As New List(Of BaseClassData)
            For Each row As DataRow In objectList
                Dim ID As Integer
                If row.Table.PrimaryKey.Count > 0 Then
                    ' The ID comes from the first primary key column, or from the table name plus
                    ' ID; a DBNull or non-numeric cell throws, which stops the whole batch in the
                    ' catch without raising the list event.
                    ID = CInt(row.Item(row.Table.PrimaryKey(0).ColumnName))
                Else
                    ID = CInt(row.Item(row.Table.TableName & "ID"))
                End If
                ' getTypeByTableName scans the assembly once for every row, so large batches pay
                ' that scan for each row.
                Dim baseClassDataType As Type = getTypeByTableName(row.Table.TableName)
                If baseClassDataType Is GetType(Object) Then
                    LogManager.logDebug("There was no type retrieved for tablename " & row.Table.TableName)
                End If
                ' A table whose type cannot be found yields Nothing, and the row is skipped.
                If Not IsNothing(baseClassDataType) AndAlso baseClassDataType IsNot GetType(Object) Then
                    Dim createdObject As BaseClassData = DirectCast(Activator.CreateInstance(baseClassDataType, row), BaseClassData)

                    Dim rootNamespaceProperty As System.Reflection.PropertyInfo = baseClassDataType.GetProperty("RootNameSpace", BindingFlags.Instance Or BindingFlags.Public)
                    If Not IsNothing(rootNamespaceProperty) Then
                        rootNamespaceProperty.SetValue(createdObject, RNS)
                    End If

                    If Not IsNothing(createdObject) Then
                        SyncLock AddToDictionary
                        If RNSObjectDictionary.ContainsKey(RNS) AndAlso RNSObjectDictionary(RNS).ContainsKey(baseClassDataType) Then
                            ' Objects are reported through ObjectListAddedOrChanged whenever their
                            ' namespace has a cache entry, whether or not the type was cached
                            ' before.
                            filteredBaseClassDataList.Add(createdObject)

                            ' filter baseClassDataList(baseClassDataList includes all baseClassDatas of a baseClassDataType, i.e. all members of Type Orders) for BaseClassDatas 
                            ' with the same ID as the new DataRow
                            Dim foundBaseClassData As BaseClassData = RNSObjectDictionary(RNS)(baseClassDataType).Find(Function(x As BaseClassData) If(x.ID.HasValue, x.ID.Equals(ID), False))
                            If Not IsNothing(foundBaseClassData) Then
                                Dim positionInList As Integer = RNSObjectDictionary(RNS)(baseClassDataType).IndexOf(foundBaseClassData)
                                ' The cached instance is updated in place, so anything holding it
                                ' sees the new values; reloadPositionsAsWell is passed through to
                                ' replaceAllValues.
                                RNSObjectDictionary(RNS)(baseClassDataType)(positionInList).replaceAllValues(createdObject, False, reloadPositionsAsWell)
                            Else
                                If Not DataBaseManager.doNotSaveInRNSObjectList(createdObject.tableName, RNS) Then
                                    RNSObjectDictionary(RNS)(baseClassDataType).Add(createdObject)
                                End If
                            End If
                        ElseIf RNSObjectDictionary.ContainsKey(RNS) AndAlso Not RNSObjectDictionary(RNS).ContainsKey(baseClassDataType) Then
                            ' A type new to the namespace starts its own cache list.
                            filteredBaseClassDataList.Add(createdObject)
                            ' Add to Object List if Type is not even in ObjectList yet
                            If Not DataBaseManager.doNotSaveInRNSObjectList(createdObject.tableName, RNS) Then
                                RNSObjectDictionary(RNS).Add(baseClassDataType, New List(Of BaseClassData) From {createdObject})
                            End If
                        End If
                        End SyncLock
                    End If
                End If
            Next
            ' Raised once after the loop, outside the lock, even when no object was collected.
            RaiseEvent ObjectListAddedOrChanged(filteredBaseClassDataList)
        Catch ex As Exception
            LogManager.logError(ex, "Could not replace Object In Dictionary. ")
        End Try
    End Sub

    ''' <summary>
    ''' Creates DataBasObjects and adds them to the RNSObjectDictionary (Objects are updated or added if they do not yet exist)
    ''' and to filteredBaseClassDataList (Objects are only added if they have been previously added to the ObjectList)
    ''' </summary>
    ''' <param name="objectRow"></param>
    ''' <param name="RNS"></param>
    ''' <param name="reloadPositionsAsWell"></param>
    Public Shared Sub CreateObjectByDataRow(objectRow As DataRow, RNS As String, Optional ByVal reloadPositionsAsWell As Boolean = True)

        ' Works like CreateObjectsByDataRows for one row, building and merging the object the same
        ' way. ObjectAddedOrChanged is raised with the new object before the cache is updated, so
        ' handlers still see the old cached values at that moment. Nothing happens when the
        ' namespace has no cache entry.
        If String.IsNullOrEmpty(RNS) Then
            RNS = defaultRootNameSpace
        End If

        Try
            Dim ID As Integer
            If objectRow.Table.PrimaryKey.Count > 0 Then
                ID = CInt(objectRow.Item(objectRow.Table.PrimaryKey(0).ColumnName))
            Else
                ID = CInt(objectRow.Item(objectRow.Table.TableName & "ID"))
            End If
            Dim baseClassDataType As Type = getTypeByTableName(objectRow.Table.TableName)
            If baseClassDataType Is GetType(Object) Then
                LogManager.logDebug("There was no type retrieved for tablename " & objectRow.Table.TableName)
            End If
            If Not IsNothing(baseClassDataType) AndAlso baseClassDataType IsNot GetType(Object) Then
                ' Requires a public constructor taking a DataRow on the found type.
                Dim createdObject As BaseClassData = DirectCast(Activator.CreateInstance(baseClassDataType, objectRow), BaseClassData)

                Dim rootNamespaceProperty As System.Reflection.PropertyInfo = baseClassDataType.GetProperty("RootNameSpace", BindingFlags.Instance Or BindingFlags.Public)
                If Not IsNothing(rootNamespaceProperty) Then
                    rootNamespaceProperty.SetValue(createdObject, RNS)
                End If
                If Not IsNothing(createdObject) Then
                    If RNSObjectDictionary.ContainsKey(RNS) AndAlso RNSObjectDictionary(RNS).ContainsKey(baseClassDataType) Then
                        ' filter baseClassDataList(baseClassDataList includes all baseClassDatas of a baseClassDataType, i.e. all members of Type Orders) for BaseClassDatas 
                        ' with the same ID as the new DataRow
                        RaiseEvent ObjectAddedOrChanged(createdObject)
                        Dim foundBaseClassData As BaseClassData = RNSObjectDictionary(RNS)(baseClassDataType).Find(Function(x As BaseClassData) If(x.ID.HasValue, x.ID.Equals(ID), False))
                        If Not IsNothing(foundBaseClassData) Then
                            Dim positionInList As Integer = RNSObjectDictionary(RNS)(baseClassDataType).IndexOf(foundBaseClassData)
                            RNSObjectDictionary(RNS)(baseClassDataType)(positionInList).replaceAllValues(createdObject, False, reloadPositionsAsWell)
                        ElseIf Not DataBaseManager.doNotSaveInRNSObjectList(createdObject.tableName, RNS) Then
                            RNSObjectDictionary(RNS)(baseClassDataType).Add(createdObject)
                        End If
                    ElseIf RNSObjectDictionary.ContainsKey(RNS) AndAlso Not RNSObjectDictionary(RNS).ContainsKey(baseClassDataType) Then
                        RaiseEvent ObjectAddedOrChanged(createdObject)
                        ' Add to Object List if Type is not even in ObjectList yet
                        If Not DataBaseManager.doNotSaveInRNSObjectList(createdObject.tableName, RNS) Then
                            RNSObjectDictionary(RNS).Add(baseClassDataType, New List(Of BaseClassData) From {createdObject})
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Could not replace Object In Dictionary. ")
        End Try
    End Sub
#End Region

#Region "create row from objcect"
    ''' <summary>
    ''' Creates a dataRow based on the passing baseClassDataObject, it also adds properties with matching name to properties of the dataRow
    ''' </summary>
    ''' <param name="baseClassObj"></param>
    ''' <returns></returns>
    Public Shared Function CreateDataRowFromObject(ByVal baseClassObj As BaseClassData, Optional ByVal addRowToTable As Boolean = False) As DataRow
        ' Builds a row from the definition of the object's table by copying each column from the
        ' public property with the same name and a lowered first letter: column OrdersID reads
        ' property ordersID, and column ID reads ID. Property names are matched case-sensitively,
        ' and a value the column rejects is left unset. Nothing is returned when the object, its
        ' tableName or the definition is missing.
        Dim newRow As DataRow = Nothing
        If Not IsNothing(baseClassObj) AndAlso Not String.IsNullOrEmpty(baseClassObj.tableName) Then
            ' getTableDef is called without a namespace here, unlike the other callers.
            Dim createInTable As DataTable = DataBaseManager.getTableDef(baseClassObj.tableName)
            If Not IsNothing(createInTable) Then
                If createInTable.PrimaryKey.Count > 0 Then
                    ' The key column is made writable so the object's ID can be copied too, and
                    ' afterwards it is set back to ReadOnly in every case, whatever its state was
                    ' before.
                    createInTable.Columns(createInTable.PrimaryKey(0).ColumnName).ReadOnly = False ' change ID to read/write to save ID as well (e.g. when copying rowObject)
                End If

                newRow = createInTable.NewRow
                newRow.BeginEdit()

                For Each column As DataColumn In createInTable.Columns
                    Dim firstToken As String
                    If column.ColumnName <> "ID" Then
                        firstToken = column.ColumnName.Substring(0, 1).ToLower & column.ColumnName.Substring(1, column.ColumnName.Length - 1)
                    Else
                        firstToken = column.ColumnName
                    End If
                    Dim propInfo As PropertyInfo = baseClassObj.GetType().GetProperty(firstToken, BindingFlags.Public Or BindingFlags.Instance)
                    If Not IsNothing(propInfo) Then
                        Try
                            newRow(column) = propInfo.GetValue(baseClassObj)
                        Catch ex As Exception
                            ' leave it null
                        End Try
                    End If
                Next
                If createInTable.PrimaryKey.Count > 0 Then
                    createInTable.Columns(createInTable.PrimaryKey(0).ColumnName).ReadOnly = True ' change ID back to readonly if IDColumn is readonly
                End If
                newRow.EndEdit()
                ' With addRowToTable, the row joins the definition table and AcceptChanges marks
                ' it Unchanged; otherwise it stays Detached and belongs to no table's Rows.
                If addRowToTable Then
                    createInTable.Rows.Add(newRow)
                    newRow.AcceptChanges()
                End If
            End If
        End If
        Return newRow
    End Function

    ''' <summary>
    ''' Scans the assembly containing this class for concrete BaseClassData classes, instantiates
    ''' each with its parameterless constructor and compares its tableName with the argument,
    ''' ignoring case under the current culture, so 'orders' finds a class whose tableName is
    ''' Orders. The first match in the assembly's type order wins. A class that cannot be
    ''' instantiated or lacks a public tableName property throws, which aborts the scan and returns
    ''' Nothing; no match also returns Nothing, after a debug log.
    ''' </summary>
    Public Shared Function getTypeByTableName(tableName As String) As Type
        Dim retType As Type = Nothing
        Try
            Dim classTypeList As IEnumerable(Of Type)
            classTypeList = From ClassTypes In Reflection.Assembly.GetExecutingAssembly().GetTypes()
                            Where ClassTypes.IsClass _
                           And GetType(BaseClassData).IsAssignableFrom(ClassTypes) _
                           And Not ClassTypes.Attributes.HasFlag(Reflection.TypeAttributes.Abstract)
                            Select ClassTypes
            If Not IsNothing(classTypeList) AndAlso classTypeList.Count > 0 Then
                For Each classtype In classTypeList ' classTypeList consists of e.g. all BaseClassDerived classes (i.e. Position, Orders, etc. )
                    ' Check if one instance in Class matches the tableName
                    Dim objectInstance As Object = Activator.CreateInstance(classtype)
                    Dim result As Object = classtype.GetProperty("tableName").GetValue(objectInstance)
                    If String.Equals(CStr(result), tableName, StringComparison.CurrentCultureIgnoreCase) Then
                        retType = classtype
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error getting type by TableName: " & tableName)
            Return Nothing
        End Try
        If retType Is Nothing Then
            LogManager.logDebug("Resulting Type should not be nothing. Looked for TableName: " & tableName)
        End If
        Return retType
    End Function

    ''' <summary>
    ''' Returns True only when the table definition exists, the token sequence is not Nothing and
    ''' every FieldToken names a column of the definition; other token kinds are ignored, so an
    ''' empty sequence, or one without FieldTokens, gives True. Every missing field is logged before
    ''' the result is returned, and a missing definition, Nothing tokens or an exception give False.
    ''' </summary>
    Public Shared Function checkForValidSearchFields(ByVal T As Type, ByVal searchTokens As IEnumerable(Of Token), RNS As String) As Boolean
        If String.IsNullOrEmpty(RNS) Then
            RNS = defaultRootNameSpace
        End If

        Try
            Dim templateObject As BaseClassData = TryCast(Activator.CreateInstance(T), BaseClassData)
            Dim tableDef As DataTable = DataBaseManager.getTableDef(templateObject.tableName, RNS)
            If Not IsNothing(tableDef) AndAlso Not IsNothing(searchTokens) Then
                Dim existsAllNeededFields As Boolean = True
                For Each token In searchTokens
                    Dim fieldToken As FieldToken = TryCast(token, FieldToken)
                    If Not IsNothing(fieldToken) AndAlso Not tableDef.Columns.Contains(fieldToken.fieldName) Then
                        existsAllNeededFields = False
                        LogManager.logDebug("Cannot find search token " & fieldToken.fieldName & " in fields of " & templateObject.tableName & " table, search in database not possible")
                    End If
                Next
                Return existsAllNeededFields
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Could not determine if searchTokens are valid. ")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Pushes an object into the cache and notifies listeners: when the comparer finds the object
    ''' in the cache, its values are copied onto the cached instance with the same ID; otherwise it
    ''' is appended, and ObjectAddedOrChanged then fires with the passed object. Tables excluded by
    ''' doNotSaveInRNSObjectList and namespaces without a cache entry are left alone, with no event,
    ''' and the namespace is used as given.
    ''' </summary>
    Public Shared Sub invokeObjectAddedOrChanged(obj As BaseClassData, RNS As String)
        Try
            If Not IsNothing(obj) Then
                If DataBaseManager.doNotSaveInRNSObjectList(obj.tableName, RNS) Then
                    Return
                End If

                Dim compareRowsClass As New CompareBaseClassData(Of BaseClassData)
                If RNSObjectDictionary.ContainsKey(RNS) AndAlso RNSObjectDictionary(RNS).ContainsKey(obj.GetType) Then
                    If RNSObjectDictionary(RNS)(obj.GetType).Contains(obj, compareRowsClass) Then
                        Dim loadedOrderList As BaseClassData = RNSObjectDictionary(RNS)(obj.GetType).Find(Function(x As BaseClassData) If(x.ID.HasValue, x.ID.Equals(obj.ID), False))
                        If Not IsNothing(loadedOrderList) Then
                            Dim positionInList As Integer = RNSObjectDictionary(RNS)(obj.GetType).IndexOf(loadedOrderList)
                            RNSObjectDictionary(RNS)(obj.GetType)(positionInList).replaceAllValues(obj, , True)
                        Else
                            Dim positionInList As Integer = RNSObjectDictionary(RNS)(obj.GetType).IndexOf(obj)
                            RNSObjectDictionary(RNS)(obj.GetType)(positionInList).replaceAllValues(obj, , True)
                        End If
                    Else
                        RNSObjectDictionary(RNS)(obj.GetType).Add(obj)
                    End If
                    RaiseEvent ObjectAddedOrChanged(obj)
                ElseIf RNSObjectDictionary.ContainsKey(RNS) AndAlso Not RNSObjectDictionary(RNS).ContainsKey(obj.GetType) Then
                    ' A type new to the namespace starts its own list holding the passed object.
                    RNSObjectDictionary(RNS).Add(obj.GetType, New List(Of BaseClassData) From {obj})
                    RaiseEvent ObjectAddedOrChanged(obj)
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error loading object to local stack.")
        End Try
    End Sub
#End Region

End Class

Public Module TypeExtensions

    ''' <summary>
    ''' True for the integer and floating point types and Decimal (also when Nullable).
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function IsNumericType(checkedType As Type) As Boolean
        ' Nullable types are unwrapped first, so Integer? counts as numeric. Type.GetTypeCode
        ' reports an enum by its underlying integer code, so enum types count as numeric too,
        ' while Char, Boolean, String and DateTime do not. A Nothing argument makes
        ' GetUnderlyingType throw. getListByFilter relies on this check to write an integer filter
        ' value unquoted.
        Select Case Type.GetTypeCode(If(Nullable.GetUnderlyingType(checkedType), checkedType))
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                 TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return True
        End Select
        Return False
    End Function

End Module
