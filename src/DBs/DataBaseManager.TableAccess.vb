' Resolves table requests to one of the databases held in DBDictionary, keyed by root namespace.
' It returns whole tables, single rows, filtered rows, row-less schema copies or a per-table flag.
' Each accessor first makes sure the dictionary is filled. When no namespace is given, it prefers
' the configured root namespace and then scans the other databases for one whose query structures
' declare the table. A table counts as declared when FindInQueryStructs yields a queryStruct with
' a dataSetTableName or tableName set. getTable also needs CheckLicense to pass for that
' namespace, while the row accessors hand the resolved queryStruct to GetDataByID or
' GetDataByRowFilter and use the first table of the result.
Imports BrisaTec.Configs
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.ApplicationServices

Namespace DBs
    Partial Public Class DataBaseManager

        ''' <summary>
        ''' Returns False for every name, so in the callers the CheckLicense call on the right of
        ''' OrElse alone decides whether a declared table is handed out.
        ''' </summary>
        Public Shared Function CheckForExcludedTableNames(ByVal tableName As String) As Boolean
            Return False
        End Function


        ''' <summary>
        ''' Loads a table from a Database
        ''' </summary>
        ''' <param name="tablename">the table to load</param>
        ''' <returns>a DataSet Object holding all the returned tables</returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property getTable(ByVal tablename As String, Optional ByVal RootNameSpace As String = "", Optional ByVal filter As String = "", Optional ByVal offset As Integer = 0, Optional ByVal fetchNext As Integer = 0) As Object
            Get
                ' Fills the dictionaries when they are missing or empty; the accessors further
                ' down only refill when DBDictionary is Nothing.
                If IsNothing(DBDictionary) OrElse DBDictionary.Count = 0 Then
                    FillDictionaries()
                End If


                If Not IsNothing(DBDictionary) Then
                    If DBDictionary.Count > 0 Then
                        ' With no namespace given, the configured root database is initialised on
                        ' demand and tried first; with an explicit namespace, only that database
                        ' is consulted and it is not initialised here.
                        If String.IsNullOrEmpty(RootNameSpace) Then
                            If Not isDBInitialised(BrisaTecConfig.RootNameSpace) Then
                                InitialiseDataBase(BrisaTecConfig.RootNameSpace, False)
                            End If
                            Dim qs As queryStruct = FindInQueryStructs(BrisaTecConfig.RootNameSpace, tablename)
                            ' Or evaluates both sides, and the table counts as declared in this
                            ' namespace if either name is set.
                            If Not IsNothing(qs.dataSetTableName) Or Not IsNothing(qs.tableName) Then
                                If CheckForExcludedTableNames(tablename) OrElse CheckLicense(BrisaTecConfig.RootNameSpace) Then
                                    Return DBDictionary(BrisaTecConfig.RootNameSpace).getTable(tablename, filter, offset, fetchNext)
                                End If
                            End If
                            ' Scans the remaining databases in the dictionary's enumeration order,
                            ' skipping the root namespace already tried. The first one that
                            ' declares the table and passes the licence check supplies the result.
                            For Each pDB As IDataBase In DBDictionary.Values
                                If pDB.RootNameSpace <> BrisaTecConfig.RootNameSpace Then
                                    Dim qs2 As queryStruct = FindInQueryStructs(pDB.RootNameSpace, tablename)
                                    If Not IsNothing(qs2.dataSetTableName) Or Not IsNothing(qs2.tableName) Then
                                        If CheckForExcludedTableNames(tablename) OrElse CheckLicense(pDB.RootNameSpace) Then
                                            ' Goes through the database's default indexed member
                                            ' with the same name, filter, offset and fetchNext
                                            ' arguments instead of calling getTable by name.
                                            Return pDB(tablename, filter, offset, fetchNext)
                                        End If
                                    End If

                                End If
                            Next
                            ' Misses for "ColumnList" are not logged; both sides are upper-cased,
                            ' so the comparison ignores case.
                            If Not tablename.ToUpper = "ColumnList".ToUpper Then
                                LogManager.logDebug("Table " & tablename & " Not found in any querystruct. Maybe forgot to declare it?", True, Nothing)
                            End If
                            ' Reached when no database returned a table; the root database is
                            ' asked anyway, so a name not declared anywhere is still passed to it.
                            Return DBDictionary(BrisaTecConfig.RootNameSpace).getTable(tablename, filter, offset, fetchNext)
                        Else
                            ' For an explicit namespace, the result is Nothing if the table is not
                            ' declared there or the licence check fails.
                            Dim qs As queryStruct = FindInQueryStructs(RootNameSpace, tablename)
                            If Not IsNothing(qs.dataSetTableName) Or Not IsNothing(qs.tableName) Then
                                If CheckForExcludedTableNames(tablename) OrElse CheckLicense(RootNameSpace) Then
                                    Return DBDictionary(RootNameSpace).getTable(tablename, filter, offset, fetchNext)
                                End If
                            End If
                        End If
                    End If
                End If

                Return Nothing
            End Get
        End Property


        ''' <summary>
        ''' Returns the first row of the first table that GetDataByID yields. The root namespace is
        ''' searched first, then each other database that declares the table, with no licence check.
        ''' A database that declares the table but returns no row does not end the search.
        ''' Exceptions are logged and give Nothing, the same as a missing row.
        ''' </summary>
        Public Shared ReadOnly Property getRowByID(ByVal tableName As String, ByVal ID As Integer, ByVal isoLevel As System.Data.IsolationLevel, Optional ByVal RootNameSpace As String = "") As Data.DataRow
            Get
                If IsNothing(DBDictionary) Then
                    FillDictionaries()
                End If


                If Not IsNothing(DBDictionary) Then
                    Try
                        If String.IsNullOrEmpty(RootNameSpace) Then
                            If Not isDBInitialised(BrisaTecConfig.RootNameSpace) Then
                                InitialiseDataBase(BrisaTecConfig.RootNameSpace, False)
                            End If

                            Dim qs As queryStruct = FindInQueryStructs(BrisaTecConfig.RootNameSpace, tableName)
                            If Not IsNothing(qs.dataSetTableName) Or Not IsNothing(qs.tableName) Then
                                ' GetDataByID gets the resolved queryStruct rather than the bare
                                ' name, together with the caller's isolation level.
                                Dim ds As DataSet = GetDataByID(BrisaTecConfig.RootNameSpace, qs, ID, isoLevel)
                                If Not IsNothing(ds) AndAlso ds.Tables.Count > 0 Then
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        Return ds.Tables(0).Rows(0)
                                    End If
                                End If
                            End If
                            For Each pDB As IDataBase In DBDictionary.Values
                                If pDB.RootNameSpace <> BrisaTecConfig.RootNameSpace Then
                                    Dim qs2 As queryStruct = FindInQueryStructs(pDB.RootNameSpace, tableName)
                                    If Not IsNothing(qs2.dataSetTableName) Or Not IsNothing(qs2.tableName) Then
                                        Dim ds As DataSet = GetDataByID(pDB.RootNameSpace, qs2, ID, isoLevel)
                                        If Not IsNothing(ds) AndAlso ds.Tables.Count > 0 Then
                                            If ds.Tables(0).Rows.Count > 0 Then
                                                Return ds.Tables(0).Rows(0)
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            ' Unlike getTable there is no fallback query after the scan; the miss
                            ' is logged and the property ends with Nothing.
                            If Not tableName.ToUpper = "ColumnList".ToUpper Then
                                LogManager.logDebug("Table " & tableName & " Not found in any querystruct. Maybe forgot to declare it?", True, Nothing)
                            End If
                        Else
                            Dim qs As queryStruct = FindInQueryStructs(RootNameSpace, tableName)
                            If Not IsNothing(qs.dataSetTableName) Or Not IsNothing(qs.tableName) Then
                                Dim ds As DataSet = GetDataByID(RootNameSpace, qs, ID, isoLevel)
                                If Not IsNothing(ds) AndAlso ds.Tables.Count > 0 Then
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        Return ds.Tables(0).Rows(0)
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' The exception is logged and not rethrown, so callers cannot tell a
                        ' failed query from a missing row.
                        LogManager.logError(ex, "An error occured trying to get row by ID  " & ID & " from table " & tableName, True, False)
                    End Try
                End If
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Returns the first table of the GetDataByRowFilter result, passing offset and fetchNext
        ''' through, and gives Nothing instead of an empty table when no row matches. Exceptions are
        ''' logged and give Nothing.
        ''' </summary>
        Public Shared ReadOnly Property getRowsByFilter(ByVal tableName As String, ByVal rowFilter As String, Optional ByVal RootNameSpace As String = "", Optional ByVal offset As Integer = 0, Optional ByVal fetchNext As Integer = 0) As Data.DataTable
            Get
                If IsNothing(DBDictionary) Then
                    FillDictionaries()
                End If


                If Not IsNothing(DBDictionary) Then
                    Try
                        If String.IsNullOrEmpty(RootNameSpace) Then
                            If Not isDBInitialised(BrisaTecConfig.RootNameSpace) Then
                                InitialiseDataBase(BrisaTecConfig.RootNameSpace, False)
                            End If

                            Dim qs As queryStruct = FindInQueryStructs(BrisaTecConfig.RootNameSpace, tableName)
                            If Not IsNothing(qs.dataSetTableName) Or Not IsNothing(qs.tableName) Then
                                Dim ds As DataSet = GetDataByRowFilter(BrisaTecConfig.RootNameSpace, qs, rowFilter, offset, fetchNext)
                                If Not IsNothing(ds) AndAlso ds.Tables.Count > 0 Then
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        Return ds.Tables(0)
                                    End If
                                End If
                                ' Once the root namespace declares the table, the search ends here
                                ' even with zero rows. A filter that matches nothing in the root
                                ' database returns Nothing, even if another database declares the
                                ' same table.
                                Return Nothing
                            End If
                            For Each pDB As IDataBase In DBDictionary.Values
                                If pDB.RootNameSpace <> BrisaTecConfig.RootNameSpace Then
                                    Dim qs2 As queryStruct = FindInQueryStructs(pDB.RootNameSpace, tableName)
                                    If Not IsNothing(qs2.dataSetTableName) Or Not IsNothing(qs2.tableName) Then
                                        Dim ds As DataSet = GetDataByRowFilter(pDB.RootNameSpace, qs2, rowFilter, offset, fetchNext)
                                        If Not IsNothing(ds) AndAlso ds.Tables.Count > 0 Then
                                            If ds.Tables(0).Rows.Count > 0 Then
                                                Return ds.Tables(0)
                                            End If
                                        End If
                                        ' In the same way, the first other database that declares
                                        ' the table decides the result, whether or not it has
                                        ' rows.
                                        Return Nothing
                                    End If
                                End If
                            Next
                            LogManager.logDebug("Table " & tableName & " not found in any querystruct. Maybe forgot to declare it?", True, Nothing)
                        Else
                            Dim qs As queryStruct = FindInQueryStructs(RootNameSpace, tableName)
                            If Not IsNothing(qs.dataSetTableName) Or Not IsNothing(qs.tableName) Then
                                Dim ds As DataSet = GetDataByRowFilter(RootNameSpace, qs, rowFilter, offset, fetchNext)
                                If Not IsNothing(ds) AndAlso ds.Tables.Count > 0 Then
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        Return ds.Tables(0)
                                    Else
                                        ' An empty result gives Nothing rather than an empty
                                        ' table, as in the default-namespace branches.
                                        Return Nothing
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        LogManager.logError(ex, "An error occured trying to get row by filter  '" & rowFilter & "' from table " & tableName, True, False)
                    End Try
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns a row-less copy of the table's structure. If the namespace's dsData already
        ''' holds the table, that table is cloned. Otherwise the table is loaded into dsData through
        ''' DBtoDataSet and then cloned from there. When the database entry or its dsData is
        ''' Nothing, a new empty DataTable is returned.
        ''' </summary>
        Public Shared ReadOnly Property getTableDef(ByVal tableName As String, Optional ByVal RootNameSpace As String = "") As DataTable
            Get
                If IsNothing(DBDictionary) Then
                    FillDictionaries()
                End If
                If String.IsNullOrEmpty(RootNameSpace) Then
                    RootNameSpace = BrisaTecConfig.RootNameSpace
                End If
                If Not (IsNothing(DBDictionary(RootNameSpace))) AndAlso Not (IsNothing(DBDictionary(RootNameSpace).dsData)) Then

                    If DBDictionary(RootNameSpace).dsData.Tables.Contains(tableName) Then
                        ' DataTable.Clone copies columns and constraints but no rows, so callers
                        ' can add rows without touching the cached data.
                        Return DBDictionary(RootNameSpace).getTable(tableName).Clone
                    Else
                        Dim Provider As String = DBDictionary(RootNameSpace).Config.ConnectionString
                        Dim WiWaProvider As String = DBDictionary(RootNameSpace).Config.WiWaConnectionString
                        Dim qs As queryStruct = FindInQueryStructs(RootNameSpace, tableName)
                        Dim dbt As DataBaseType
                        ' The database type comes from the declared queryStruct when it has one;
                        ' otherwise it is looked up by table name in the namespace's table list.
                        If Not IsNothing(qs) AndAlso IsNothing(qs.dataBaseType) Then
                            dbt = DataBaseManager.FindInTableList(RootNameSpace, New queryStruct With {.tableName = tableName})
                        Else
                            dbt = qs.dataBaseType
                        End If
                        ' When the table is not declared in any query structure, a new queryStruct
                        ' is built that uses the requested name as both the table name and the
                        ' DataSet name.
                        If (String.IsNullOrEmpty(qs.tableName) And String.IsNullOrEmpty(qs.dataSetTableName)) Then
                            qs = New queryStruct With {.tableName = tableName, .dataSetTableName = tableName, .dataBaseType = dbt}
                        Else
                            qs.dataBaseType = dbt
                        End If
                        ' Whichever name is empty is copied from the other, so the query builders
                        ' always receive both; for example, a struct with only dataSetTableName
                        ' "X" ends with tableName "X" as well.
                        If String.IsNullOrEmpty(qs.dataSetTableName) Then
                            qs.dataSetTableName = qs.tableName
                        ElseIf String.IsNullOrEmpty(qs.tableName) Then
                            qs.tableName = qs.dataSetTableName
                        End If

                        If ProgressMessagesEnabled Then
                            RaiseEvent progressMessageEvent(New ProgressMessage With {.message = "Lade Tabellendefinition " + translateTableName(tableName, "") + " nach...", .current = 0, .total = 0})
                        End If

                        ' The row count limit is set to 5 before the query is built; only the
                        ' schema is returned afterwards, so the loaded rows never reach the
                        ' caller.
                        qs.loadTopItems = 5
                        ' Without a custom query, the builders are called with False as the third
                        ' argument; the branch below, for a struct that carries a query, passes
                        ' True.
                        If String.IsNullOrEmpty(qs.query) Then
                            Select Case qs.dataBaseType
                                Case DataBaseType.Access
                                    ' A connection string starting with "Provider" selects the
                                    ' Access query builder. Any other string selects the SQL
                                    ' Server builder with offset 0, fetch 0 and False. The Wiwa
                                    ' case does the same with the WiWa connection string.
                                    If Provider.StartsWith("Provider") Then
                                        DBtoDataSet(BuildAccessQuery(RootNameSpace, qs, False, ""), tableName, RootNameSpace, Provider, Nothing, True, System.Data.IsolationLevel.ReadCommitted)
                                    Else
                                        DBtoDataSet(BuildSQLServerQuery(RootNameSpace, qs, False, "", 0, 0, False), tableName, RootNameSpace, Provider, Nothing, True, System.Data.IsolationLevel.ReadCommitted)
                                    End If
                                Case DataBaseType.Wiwa
                                    If WiWaProvider.StartsWith("Provider") Then
                                        DBtoDataSet(BuildAccessQuery(RootNameSpace, qs, False, ""), tableName, RootNameSpace, WiWaProvider, Nothing, True, System.Data.IsolationLevel.ReadCommitted)
                                    Else
                                        DBtoDataSet(BuildSQLServerQuery(RootNameSpace, qs, False, "", 0, 0, False), tableName, RootNameSpace, WiWaProvider, Nothing, True, System.Data.IsolationLevel.ReadCommitted)
                                    End If
                                Case Else
                                    ' An unknown database type without a custom query is logged
                                    ' and returns Nothing without loading anything.
                                    LogManager.logError(Nothing, "Could not load Table " & tableName & ". It was not found in any table listing.", True, False)
                                    Return Nothing
                            End Select
                            ' The result depends on DBtoDataSet having left a table under
                            ' tableName in dsData; if it has not, Nothing is returned.
                            If Not IsNothing(DBDictionary(RootNameSpace).dsData) AndAlso DBDictionary(RootNameSpace).dsData.Tables.Contains(tableName) Then
                                Return DBDictionary(RootNameSpace).dsData.Tables(tableName).Clone
                            Else
                                Return Nothing
                            End If
                        Else
                            Select Case qs.dataBaseType
                                Case DataBaseType.Access
                                    If Provider.StartsWith("Provider") Then
                                        DBtoDataSet(BuildAccessQuery(RootNameSpace, qs, True, ""), tableName, RootNameSpace, Provider, Nothing, True, System.Data.IsolationLevel.ReadCommitted)
                                    Else
                                        DBtoDataSet(BuildSQLServerQuery(RootNameSpace, qs, True, "", 0, 0, False), tableName, RootNameSpace, Provider, Nothing, True, System.Data.IsolationLevel.ReadCommitted)
                                    End If
                                Case DataBaseType.Wiwa
                                    If WiWaProvider.StartsWith("Provider") Then
                                        DBtoDataSet(BuildAccessQuery(RootNameSpace, qs, True, ""), tableName, RootNameSpace, WiWaProvider, Nothing, True, System.Data.IsolationLevel.ReadCommitted)
                                    Else
                                        DBtoDataSet(BuildSQLServerQuery(RootNameSpace, qs, True, "", 0, 0, False), tableName, RootNameSpace, WiWaProvider, Nothing, True, System.Data.IsolationLevel.ReadCommitted)
                                    End If
                                Case Else
                                    ' Unlike the no-query branch, this case does not return at
                                    ' once; the dsData check below still decides the result.
                                    LogManager.logError(Nothing, "Table " & tableName & " was not found in any DataBase", True, False)
                            End Select
                            If Not IsNothing(DBDictionary(RootNameSpace).dsData) AndAlso DBDictionary(RootNameSpace).dsData.Tables.Contains(tableName) Then
                                Return DBDictionary(RootNameSpace).dsData.Tables(tableName).Clone
                            Else
                                Return Nothing
                            End If
                        End If

                    End If

                Else
                    Return New DataTable
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the doNotSaveInLocalObjectList flag of the table's queryStruct in the given or
        ''' configured root namespace. It gives False when that namespace has no database entry.
        ''' </summary>
        Public Shared ReadOnly Property doNotSaveInRNSObjectList(ByVal tableName As String, Optional ByVal RootNameSpace As String = "") As Boolean
            Get
                If IsNothing(DBDictionary) Then
                    FillDictionaries()
                End If
                If String.IsNullOrEmpty(RootNameSpace) Then
                    RootNameSpace = BrisaTecConfig.RootNameSpace
                End If
                If Not IsNothing(DBDictionary(RootNameSpace)) Then
                    Dim qs As queryStruct = FindInQueryStructs(RootNameSpace, tableName)
                    If Not IsNothing(qs) Then
                        Return qs.doNotSaveInLocalObjectList
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End Get
        End Property
    End Class
End Namespace
