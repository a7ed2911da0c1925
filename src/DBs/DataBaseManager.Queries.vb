Imports System.Data.SqlClient
Imports System.Windows.Documents
Imports Microsoft.Win32

Namespace DBs
Partial Public Class DataBaseManager

#Region "folderpath getter methods"


#End Region

#Region "DBtoDataSet"

#End Region
#Region "SQL Building"

    ''' <summary>
    ''' Builds SQL Server SELECT text for one queryStruct. It checks the cached schema in
    ''' DBDictionary(RootNameSpace).dsdata first, so a table that has not been loaded yet gets no
    ''' ModifyTime or ID ordering. With fetchNext &gt; 0 it appends OFFSET/FETCH paging. Otherwise
    ''' it may add a TOP limit. Errors while adding TOP are logged, and the text built so far is
    ''' returned.
    ''' </summary>
    Private Shared Function BuildSQLServerQuery(RootNameSpace As String, listItem As BrisaTec.DBs.DataBaseManager.queryStruct, doPredefinedQuery As Boolean, Optional additionalWhere As String = "", Optional offset As Integer = 0, Optional fetchNext As Integer = 0, Optional useModifyTimeInsteadOfID As Boolean = False) As String
        Dim toReturn As String

        Dim ColumnsContainsModifyTime As Boolean

        ' ModifyTime ordering is allowed only when the cached DataTable for dataSetTableName
        ' already has a ModifyTime column. A missing dataset or a missing table counts as no
        ' column.
        If Not IsNothing(DBDictionary(RootNameSpace).dsdata) Then
            If DBDictionary(RootNameSpace).dsdata.Tables.Contains(listItem.dataSetTableName) Then
                If DBDictionary(RootNameSpace).dsdata.Tables(listItem.dataSetTableName).Columns.Contains("ModifyTime") Then
                    ColumnsContainsModifyTime = True
                Else
                    ColumnsContainsModifyTime = False
                End If
            Else
                ColumnsContainsModifyTime = False
            End If
        Else
            ColumnsContainsModifyTime = False
        End If


        ' A caller's request for ModifyTime ordering is dropped when the column is absent, so the
        ' SQL never names a column the table lacks.
        If Not ColumnsContainsModifyTime Then
            useModifyTimeInsteadOfID = False
        End If


        ' The ID column name is tableName plus "ID", so table "Order" is checked for "OrderID".
        ' Every branch below overwrites the initial True.
        Dim ColumnsContainsID As Boolean
        ColumnsContainsID = True
        If Not IsNothing(DBDictionary(RootNameSpace).dsdata) Then
            If DBDictionary(RootNameSpace).dsdata.Tables.Contains(listItem.dataSetTableName) Then
                If DBDictionary(RootNameSpace).dsdata.Tables(listItem.dataSetTableName).Columns.Contains(listItem.tableName & "ID") Then
                    ColumnsContainsID = True
                Else
                    ColumnsContainsID = False
                End If
            Else
                ColumnsContainsID = False
            End If
        Else
            ColumnsContainsID = False
        End If


        ' ModifyTime ordering also needs the ID column to be present. Without it the flag falls
        ' back to False.
        If Not ColumnsContainsID Then
            useModifyTimeInsteadOfID = False
        End If

        If doPredefinedQuery AndAlso Not IsNothing(listItem.query) Then
            toReturn = listItem.query
            ' Paging for a predefined query. SQL Server accepts OFFSET/FETCH only after ORDER BY,
            ' so the clauses are appended after an ORDER BY that already exists or after one added
            ' here.
            If fetchNext > 0 Then
                If listItem.query.Contains("ORDER BY") Then
                    If useModifyTimeInsteadOfID Then
                        ' Everything from the first "ORDER BY" onward is cut and replaced. For
                        ' example, "SELECT a FROM T ORDER BY x" with offset 40 and fetchNext 20
                        ' becomes "SELECT a FROM T  ORDER BY T.ModifyTime DESC OFFSET 40 ROWS
                        ' FETCH Next 20 ROWS ONLY".
                        toReturn = toReturn.Substring(0, toReturn.IndexOf("ORDER BY"))
                        toReturn = toReturn & " ORDER BY " & listItem.tableName & ".ModifyTime DESC"
                    End If

                    toReturn = toReturn & " OFFSET " & offset & " ROWS " & " FETCH Next " & fetchNext & " ROWS ONLY"
                Else
                    If useModifyTimeInsteadOfID Then
                        toReturn = listItem.query & " ORDER BY " & listItem.tableName & ".ModifyTime DESC" & " OFFSET " & offset & " ROWS " & " FETCH Next " & fetchNext & " ROWS ONLY"
                    Else
                        ' Without an ID column, nothing is appended, so the query is returned
                        ' unpaged and unordered.
                        toReturn = listItem.query & If(Not (ColumnsContainsID), "", (" ORDER BY " & listItem.tableName & "ID DESC") & " OFFSET " & offset & " ROWS " & " FETCH Next " & fetchNext & " ROWS ONLY")
                    End If
                End If

            Else
                Try
                    ' An unset or non-positive loadTopItems leaves the predefined text unchanged.
                    ' When ModifyTime ordering is on, the limit is fixed at 50 instead of
                    ' loadTopItems.
                    If Not IsNothing(listItem.loadTopItems) AndAlso listItem.loadTopItems > 0 Then
                        ' Replace rewrites every "SELECT" in the text, so any subquery receives
                        ' the same TOP clause.
                        toReturn = listItem.query.Replace("SELECT", "SELECT TOP (" & If(Not useModifyTimeInsteadOfID, listItem.loadTopItems, 50) & ")")
                    End If
                    If useModifyTimeInsteadOfID Then
                        ' If no TOP clause was added above, ModifyTime ordering still limits the
                        ' result to 50 rows.
                        If Not toReturn.Contains("TOP") Then
                            toReturn = toReturn.Replace("SELECT", "SELECT TOP (50) ")
                        End If
                        ' Text containing " AS " keeps its own ordering. Only queries without it
                        ' have their ORDER BY swapped for ModifyTime DESC.
                        If Not toReturn.Contains(" AS ") Then
                            If toReturn.IndexOf("ORDER BY") > 0 Then
                                toReturn = toReturn.Substring(0, toReturn.IndexOf("ORDER BY"))
                            End If
                            toReturn = toReturn & " ORDER BY " & listItem.tableName & ".ModifyTime DESC"
                        End If
                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "Error setting TOP " & If(Not useModifyTimeInsteadOfID, listItem.loadTopItems, 50) & " FROM table " & listItem.tableName & ". ", True, False)
                End Try
            End If
        Else
            ' Generic query over schema.table. databaseScheme's ToString supplies the prefix
            ' before the dot.
            toReturn = "SELECT * FROM " & listItem.databaseScheme.ToString & "."
            If fetchNext > 0 Then
                If useModifyTimeInsteadOfID Then
                    ' additionalWhere is appended as given, with "*" turned into the SQL LIKE
                    ' wildcard "%". For example, "Name LIKE 'Ab*'" becomes "Name LIKE 'Ab%'".
                    toReturn = toReturn & listItem.tableName & " " & additionalWhere.Replace("*", "%") & " ORDER BY " & listItem.tableName & ".ModifyTime DESC" & " OFFSET " & offset & " ROWS " & " FETCH Next " & fetchNext & " ROWS ONLY"
                Else
                    toReturn = toReturn & listItem.tableName & " " & additionalWhere.Replace("*", "%") & If(Not ColumnsContainsID, "", (" ORDER BY " & listItem.tableName & "ID DESC") & " OFFSET " & offset & " ROWS " & " FETCH Next " & fetchNext & " ROWS ONLY")
                End If


            Else
                Try
                    If Not IsNothing(listItem.loadTopItems) AndAlso listItem.loadTopItems > 0 Then
                        ' Restarts the prefix with a limit. For example, loadTopItems 200 gives
                        ' "SELECT TOP (200) * FROM scheme.", and the table name and filter are
                        ' added afterwards.
                        toReturn = "SELECT TOP (" & If(Not useModifyTimeInsteadOfID, listItem.loadTopItems, 50) & ") * FROM " & listItem.databaseScheme.ToString & "."
                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "Error setting Top " & If(Not useModifyTimeInsteadOfID, listItem.loadTopItems, 50) & " from Table " & listItem.tableName & ". ", True, False)
                End Try
                ' Runs whether or not TOP was added, completing the text as "prefix + tableName +
                ' space + filter".
                toReturn = toReturn & listItem.tableName & " " & additionalWhere.Replace("*", "%")
            End If
        End If


        Return toReturn
    End Function


#End Region
#Region "Path Getters"

    ''' <summary>
    ''' Returns LOCALDB_PATH\RootNameSpace.xml. A trailing slash or backslash is not doubled, so
    ''' "C:\data" and "C:\data\" give the same result. An empty path is logged, and the function
    ''' returns Nothing.
    ''' </summary>
    Private Shared Function GetDBFilePath(RootNameSpace As String) As String
        If String.IsNullOrEmpty(LOCALDB_PATH) Then
            LogManager.logError(Nothing, "Es ist kein Pfad zur Konfigurationsdatei bekannt!", True, False)
            Return Nothing
        Else
            If LOCALDB_PATH.EndsWith("\") Or LOCALDB_PATH.EndsWith("/") Then
                Return LOCALDB_PATH & RootNameSpace & ".xml"
            Else
                Return LOCALDB_PATH & "\" & RootNameSpace & ".xml"
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns SQLFILES_PATH\RootNameSpace\SQLType, with one folder per namespace. SQLType is
    ''' appended as given, with no extension added.
    ''' </summary>
    Public Shared Function GetSQLFilePath(RootNameSpace As String, SQLType As String) As String
        If String.IsNullOrEmpty(SQLFILES_PATH) Then
            LogManager.logError(Nothing, "Es ist kein Pfad zur SQL Datei bekannt!", True, False)
            Return Nothing
        Else
            If SQLFILES_PATH.EndsWith("\") Or SQLFILES_PATH.EndsWith("/") Then
                Return SQLFILES_PATH & RootNameSpace & "\" & SQLType
            Else
                Return SQLFILES_PATH & "\" & RootNameSpace & "\" & SQLType
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns LOCALDB_PATH\RootNameSpace_&lt;QueryType member name&gt;.xml, so each query type
    ''' gets its own file.
    ''' </summary>
    Private Shared Function GetOfflineQueryDBPath(RootNameSpace As String, type As BrisaTec.DBs.DataBaseManager.QueryType) As String
        If String.IsNullOrEmpty(LOCALDB_PATH) Then
            LogManager.logError(Nothing, "Es ist kein Pfad zur Offlinedatei bekannt!", True, False)
            Return Nothing
        Else
            If LOCALDB_PATH.EndsWith("\") Or LOCALDB_PATH.EndsWith("/") Then
                Return LOCALDB_PATH & RootNameSpace & "_" & type.ToString & ".xml"
            Else
                Return LOCALDB_PATH & "\" & RootNameSpace & "_" & type.ToString & ".xml"
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns LOCALDB_PATH\RootNameSpace_Schema.xml, next to the data file from GetDBFilePath.
    ''' </summary>
    Private Shared Function GetSchemaFilePath(RootNameSpace As String) As String
        If String.IsNullOrEmpty(LOCALDB_PATH) Then
            LogManager.logError(Nothing, "Es ist kein Pfad zur Konfigurationsdatei bekannt!", True, False)
            Return Nothing
        Else
            If LOCALDB_PATH.EndsWith("\") Or LOCALDB_PATH.EndsWith("/") Then
                Return LOCALDB_PATH & RootNameSpace & "_Schema.xml"
            Else
                Return LOCALDB_PATH & "\" & RootNameSpace & "_Schema.xml"
            End If
        End If
    End Function

#End Region

    ''' <summary>
    ''' Loads one table on demand and returns it. With FetchNext &gt; 0 it returns only the
    ''' requested page, in a separate DataSet. Otherwise the table is read from the shared dsData.
    ''' Nothing means either that the table is already cached and no filter was given, or that the
    ''' load failed.
    ''' </summary>
    Friend Shared Function LoadIfNeeded(tableName As String, RootNameSpace As String, Optional Filter As String = "", Optional Offset As Integer = 0, Optional FetchNext As Integer = 0) As DataTable

        Dim remoteConStr As String = DBDictionary(RootNameSpace).Config.ConnectionString
        Dim remoteConStr2 As String = DBDictionary(RootNameSpace).Config.WiWaConnectionString
        ' With neither connection string set, nothing can be queried, and an empty DataTable is
        ' returned instead of Nothing.
        If String.IsNullOrEmpty(remoteConStr) And String.IsNullOrEmpty(remoteConStr2) Then
            Return New DataTable
        End If


        Dim additionalWhere As String = ""
        If Not Filter = "" Then
            additionalWhere = " WHERE " & Filter
        End If

        ' A cached, non-empty table is reused only when there is no paging and no filter. A filter
        ' removes the cached copy so the filtered rows replace it.
        If DBDictionary(RootNameSpace).dsData.Tables.Contains(tableName) AndAlso DBDictionary(RootNameSpace).dsData.Tables(tableName).Rows.Count > 0 And FetchNext <= 0 Then
            If Not Filter = "" Then
                DBDictionary(RootNameSpace).dsData.Tables.Remove(tableName)
            Else
                Return Nothing 'Table already Loaded
            End If
        End If


        Dim tableDef As DataBaseManager.queryStruct = FindInQueryStructs(RootNameSpace, tableName)

        Dim dbt As DataBaseManager.DataBaseType
        ' When the lookup gives no dataBaseType, the database type is taken from the table list
        ' instead.
        If Not (IsNothing(tableDef)) AndAlso IsNothing(tableDef.dataBaseType) Then
            dbt = FindInTableList(RootNameSpace, New DataBaseManager.queryStruct With {.tableName = tableName})
        Else
            dbt = tableDef.dataBaseType.Value
        End If

        ' When the lookup found no entry, a minimal definition is built so the generic SELECT path
        ' can run.
        If (String.IsNullOrEmpty(tableDef.tableName) And String.IsNullOrEmpty(tableDef.dataSetTableName)) Then
            tableDef = New DataBaseManager.queryStruct() With {.tableName = tableName, .dataSetTableName = tableName, .dataBaseType = dbt}
        Else
            tableDef.dataBaseType = dbt
        End If

        ' Each missing name is copied from the other, because the SQL builders use both.
        If String.IsNullOrEmpty(tableDef.dataSetTableName) Then
            tableDef.dataSetTableName = tableDef.tableName
        ElseIf String.IsNullOrEmpty(tableDef.tableName) Then
            tableDef.tableName = tableDef.dataSetTableName
        End If

        If ProgressMessagesEnabled Then
            RaiseEvent progressMessageEvent(New DataBaseManager.ProgressMessage() With {.message = "Lade Tabelle " & translateTableName(tableName, "") & " nach...", .current = 0, .total = 0})
        End If

        Dim dsloc As DataSet = Nothing
        ' For paging, results go into a fresh DataSet, so the cached table is left untouched. It
        ' is returned at the end.
        If FetchNext > 0 Then
            dsloc = New DataSet
        End If

        ' Without query text, the generic SELECT * is built (doPredefinedQuery False). With query
        ' text, that text is used (True).
        If String.IsNullOrEmpty(tableDef.query) Then
            Select Case tableDef.dataBaseType
                Case DataBaseManager.DataBaseType.access
                    ' A connection string starting with "Provider" selects the Access query
                    ' builder. That call receives no Offset or FetchNext, so it is not paged.
                    If remoteConStr.StartsWith("Provider") Then
                        DBtoDataSet(BuildAccessQuery(RootNameSpace, tableDef, False, additionalWhere), tableName, RootNameSpace, remoteConStr, dsloc, True, IsolationLevel.ReadCommitted)
                    Else
                        ' ModifyTime ordering is never requested here, so paged loads order by the
                        ' ID column.
                        DBtoDataSet(BuildSQLServerQuery(RootNameSpace, tableDef, False, additionalWhere, Offset, FetchNext, False), tableName, RootNameSpace, remoteConStr, dsloc, True, IsolationLevel.ReadCommitted)
                    End If
                ' The remote database type reads through WiWaConnectionString, not
                ' ConnectionString.
                Case DataBaseManager.DataBaseType.remote
                    If remoteConStr2.StartsWith("Provider") Then
                        DBtoDataSet(BuildAccessQuery(RootNameSpace, tableDef, False, additionalWhere), tableName, RootNameSpace, remoteConStr2, dsloc, True, IsolationLevel.ReadCommitted)
                    Else
                        DBtoDataSet(BuildSQLServerQuery(RootNameSpace, tableDef, False, additionalWhere, Offset, FetchNext, False), tableName, RootNameSpace, remoteConStr2, dsloc, True, IsolationLevel.ReadCommitted)
                    End If
                Case Else
                    LogManager.logError(Nothing, "Could Not load Table " & tableName & ". It was Not found In any table listing.", True, False)
                    Return Nothing
            End Select

        Else
            Select Case tableDef.dataBaseType
                Case DataBaseManager.DataBaseType.access
                    If remoteConStr.StartsWith("Provider") Then
                        DBtoDataSet(BuildAccessQuery(RootNameSpace, tableDef, True, additionalWhere), tableName, RootNameSpace, remoteConStr, dsloc, True, IsolationLevel.ReadCommitted)
                    Else
                        DBtoDataSet(BuildSQLServerQuery(RootNameSpace, tableDef, True, additionalWhere, Offset, FetchNext, False), tableName, RootNameSpace, remoteConStr, dsloc, True, IsolationLevel.ReadCommitted)
                    End If
                Case DataBaseManager.DataBaseType.remote
                    If remoteConStr2.StartsWith("Provider") Then
                        DBtoDataSet(BuildAccessQuery(RootNameSpace, tableDef, True, additionalWhere), tableName, RootNameSpace, remoteConStr2, dsloc, True, IsolationLevel.ReadCommitted)
                    Else
                        DBtoDataSet(BuildSQLServerQuery(RootNameSpace, tableDef, True, additionalWhere, Offset, FetchNext, False), tableName, RootNameSpace, remoteConStr2, dsloc, True, IsolationLevel.ReadCommitted)
                    End If
                ' Unlike the branch for an empty query, this only logs. The function still goes on
                ' to return any cached copy of the table.
                Case Else
                    LogManager.logError(Nothing, "Table " & tableName & " was Not found In any DataBase", True, False)
            End Select
        End If

        If Not IsNothing(dsloc) AndAlso dsloc.Tables.Contains(tableName) Then
            Return dsloc.Tables(tableName)
        End If

        ' Without a paging DataSet, the table is taken from the shared dsData.
        If Not IsNothing(DBDictionary(RootNameSpace).dsData) AndAlso DBDictionary(RootNameSpace).dsData.Tables.Contains(tableName) Then
            Return DBDictionary(RootNameSpace).dsData.Tables(tableName)
        Else
            Return Nothing
        End If

    End Function

End Class

End Namespace
