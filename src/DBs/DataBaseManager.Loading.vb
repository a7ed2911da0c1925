Imports BrisaTec.DBs

Namespace DBs
Partial Public Class DataBaseManager

    ''' <summary>
    ''' Loads each entry of tableList through DBtoDataSet, picking the Standard or WiWa connection
    ''' string per table. A connection string that starts with "Provider" gets a query from
    ''' BuildAccessQuery, and any other gets one from BuildSQLServerQuery. Entries are handled in
    ''' list order. An entry is skipped when its scheme is med and the DranoLor module is off, or
    ''' when dsData already holds its table and onlyOnline is False.
    ''' </summary>
    Private Shared Sub DoTableList(RootNameSpace As String,
                                   tableList As List(Of queryStruct),
                                   Optional createLocal As Boolean = False,
                                   Optional ByRef targetDataset As DataSet = Nothing,
                                   Optional onlyOnline As Boolean = False,
                                   Optional useModifyTimeInsteadOfID As Boolean = False)

        Dim DBConnString As String = DBDictionary(RootNameSpace).Config.ConnectionString
        Dim DBWiWaConnString As String = DBDictionary(RootNameSpace).Config.WiWaConnectionString
        ' tableIx is advanced before any skip, so progress reports the position in tableList. If
        ' the first two entries are skipped, the third still reports 3 of tableList.Count.
        Dim tableIx = 0

        For Each listItem In tableList
            tableIx += 1
            If listItem.databaseScheme = DBScheme.med AndAlso Not SystemOptionsManager.DranoLorModuleEnabled Then
                Continue For
            End If

            Dim tableName = listItem.tableName
            ' The dataset table name wins when set. Otherwise it defaults to tableName, and the
            ' existence check below then uses that name.
            If Not String.IsNullOrEmpty(listItem.dataSetTableName) Then
                tableName = listItem.dataSetTableName
            Else
                listItem.dataSetTableName = listItem.tableName
                If _logDebug Then
                    LogManager.logDebug("New table name set: " & tableName, True, Nothing)
                End If
            End If


            ' The check looks only at dsData, even when a targetDataset is passed. Setting
            ' onlyOnline bypasses it, so an already loaded table is read again.
            If DBDictionary(RootNameSpace).dsData.Tables.Contains(listItem.dataSetTableName) And Not onlyOnline Then
                If _logDebug Then LogManager.logDebug("Table already loaded, aborting: " & tableName, True, Nothing)
                Continue For
            End If


            ' An entry is fetched only if it is marked for startup, createLocal is set, or a
            ' target dataset was passed. Other entries still reach SetDBRelation below.
            If listItem.loadDuringStartup Or createLocal Or Not IsNothing(targetDataset) Then


                If ProgressMessagesEnabled Then

                    RaiseEvent progressMessageEvent(New ProgressMessage With {.message = "Lade Tabelle " & translateTableName(tableName, "") & " ..",
                        .current = tableIx,
                        .total = tableList.Count})
                    If _logDebug Then LogManager.logDebug("Lade Tabelle " & translateTableName(tableName, "") & " ..", True, Nothing)
                End If


                ' FindInTableList always returns Standard or WiWa. It is resolved once and stored
                ' on the entry.
                If IsNothing(listItem.dataBaseType) Then
                    If _logDebug Then LogManager.logDebug("No specific database set, trying to find it in either database: " & tableName, True, Nothing)
                    Dim isDBType As DataBaseType = FindInTableList(RootNameSpace, listItem)
                    listItem.dataBaseType = isDBType

                End If

                ' Case Else is reached only when dataBaseType was already set to a value other
                ' than Standard or WiWa. In that case nothing is loaded and an error is logged.
                Select Case listItem.dataBaseType
                    Case DataBaseType.Standard

                        If DBConnString.StartsWith("Provider") Then
                            DBtoDataSet(BuildAccessQuery(RootNameSpace, listItem, False, ""), tableName, RootNameSpace, DBConnString, targetDataset, True, IsolationLevel.ReadCommitted)
                        Else
                            ' Offset and fetch count are passed as 0 here.
                            ' useModifyTimeInsteadOfID is forwarded only on this SQL Server path,
                            ' since BuildAccessQuery has no such parameter.
                            DBtoDataSet(BuildSQLServerQuery(RootNameSpace, listItem, False, "", 0, 0, useModifyTimeInsteadOfID), tableName, RootNameSpace, DBConnString, targetDataset, True, IsolationLevel.ReadCommitted)
                        End If

                    Case DataBaseType.WiWa
                        If DBWiWaConnString.StartsWith("Provider") Then
                            DBtoDataSet(BuildAccessQuery(RootNameSpace, listItem, False, ""), tableName, RootNameSpace, DBWiWaConnString, targetDataset, True, IsolationLevel.ReadCommitted)
                        Else
                            DBtoDataSet(BuildSQLServerQuery(RootNameSpace, listItem, False, "", 0, 0, useModifyTimeInsteadOfID), tableName, RootNameSpace, DBWiWaConnString, targetDataset, True, IsolationLevel.ReadCommitted)
                        End If

                    Case Else
                        LogManager.logError(Nothing, "Table " & listItem.tableName & " was not found in any DataBase", True, False)

                End Select

            End If

            ' This runs for every entry that survived the two Continue For checks, whether or not
            ' the fetch branch ran.
            SetDBRelation(RootNameSpace, listItem)

        Next

    End Sub

    ''' <summary>
    ''' Returns a new DataSet holding the rows whose ID column equals ID. The ID column name is the
    ''' resolved table name followed by "ID". Unlike the other loaders, tableName is preferred here,
    ''' and dataSetTableName is used only when tableName is empty.
    ''' </summary>
    Private Shared Function GetDataByID(RootNameSpace As String,
                                      tableInfo As queryStruct,
                                      ID As Integer,
                                      isoLevel As IsolationLevel) As DataSet
        Dim DBConnString As String = DBDictionary(RootNameSpace).Config.ConnectionString
        Dim DBWiWaConnString As String = DBDictionary(RootNameSpace).Config.WiWaConnectionString

        Dim tableName = tableInfo.tableName
        ' And evaluates both sides. The first branch covers the case where only the dataset name
        ' is given. The second copies tableName into dataSetTableName, which names the result
        ' table below.
        If Not String.IsNullOrEmpty(tableInfo.dataSetTableName) And String.IsNullOrEmpty(tableName) Then
            tableName = tableInfo.dataSetTableName
        ElseIf String.IsNullOrEmpty(tableInfo.dataSetTableName) And Not String.IsNullOrEmpty(tableName) Then
            tableInfo.dataSetTableName = tableInfo.tableName
            If _logDebug Then
                LogManager.logDebug("New table name set: " & tableName, True, Nothing)
            End If
        End If

        ' Only Nothing is caught here, not empty strings. With both names missing, the caller gets
        ' an empty DataSet and no query is run.
        If IsNothing(tableInfo.dataSetTableName) And IsNothing(tableInfo.tableName) Then
            LogManager.logDebug("There was no tablename given, cannot get ID " & CStr(ID) &
                      " based on no tablename at all. Probably no tableInfo defined.", True, Nothing)
            Return New DataSet
        End If


        ' A single row is fetched, so progress is always reported as 1 of 1.
        If ProgressMessagesEnabled Then

            Dim Message As String = "Aktualisiere Tabelle " & translateTableName(tableName, "") & " mit ID " & CStr(ID) & " .."
            RaiseEvent progressMessageEvent(New ProgressMessage With {.message = Message,
                .current = 1,
                .total = 1})

            If _logDebug Then LogManager.logDebug(Message, True, Nothing)
        End If


        If IsNothing(tableInfo.dataBaseType) Then
            If _logDebug Then LogManager.logDebug("No specific database set, trying to find it in either database: " & tableName, True, Nothing)
            Dim isDBType As DataBaseType = FindInTableList(RootNameSpace, tableInfo)
            tableInfo.dataBaseType = isDBType

        End If

        Dim targetDataset As New DataSet
        ' For tableName "Customer" and ID 42 this yields " WHERE CustomerID = 42". The result is
        ' stored under tableInfo.dataSetTableName.
        Dim whereStatement = " WHERE " & tableName & "ID = " & CStr(ID)
        Select Case tableInfo.dataBaseType
            Case DataBaseType.Standard
                If DBConnString.StartsWith("Provider") Then
                    ' The sixth argument is False only when isoLevel is 0. Any other value passes
                    ' True together with isoLevel.
                    DBtoDataSet(BuildAccessQuery(RootNameSpace, tableInfo, False, whereStatement), tableInfo.dataSetTableName, RootNameSpace, DBConnString, targetDataset, Not isoLevel = 0, isoLevel)
                Else
                    DBtoDataSet(BuildSQLServerQuery(RootNameSpace, tableInfo, False, whereStatement, 0, 0, False), tableInfo.dataSetTableName, RootNameSpace, DBConnString, targetDataset, Not isoLevel = 0, isoLevel)
                End If

            Case DataBaseType.WiWa
                If DBWiWaConnString.StartsWith("Provider") Then
                    DBtoDataSet(BuildAccessQuery(RootNameSpace, tableInfo, False, whereStatement), tableInfo.dataSetTableName, RootNameSpace, DBWiWaConnString, targetDataset, Not isoLevel = 0, isoLevel)
                Else
                    DBtoDataSet(BuildSQLServerQuery(RootNameSpace, tableInfo, False, whereStatement, 0, 0, False), tableInfo.dataSetTableName, RootNameSpace, DBWiWaConnString, targetDataset, Not isoLevel = 0, isoLevel)
                End If
            Case Else
                LogManager.logError(Nothing, "Table " & tableInfo.tableName & " was not found in any DataBase", True, False)

        End Select

        ' If the database type matched no case, the returned DataSet is empty.
        Return targetDataset
    End Function
    ''' <summary>
    ''' Returns a new DataSet with the rows matching rowFilter, a raw SQL condition placed after
    ''' WHERE. offset and fetchNext reach only the SQL Server builder, so on a "Provider" connection
    ''' they have no effect.
    ''' </summary>
    Private Shared Function GetDataByRowFilter(RootNameSpace As String,
                                      tableInfo As queryStruct,
                                      rowFilter As String,
                                      Optional offset As Integer = 0,
                                      Optional fetchNext As Integer = 0) As DataSet
        Dim DBConnString As String = DBDictionary(RootNameSpace).Config.ConnectionString
        Dim DBWiWaConnString As String = DBDictionary(RootNameSpace).Config.WiWaConnectionString

        Dim tableName = tableInfo.tableName
        ' The dataset table name is preferred here, and the result table is named after it.
        If Not String.IsNullOrEmpty(tableInfo.dataSetTableName) Then
            tableName = tableInfo.dataSetTableName
        Else
            tableInfo.dataSetTableName = tableInfo.tableName
            If _logDebug Then
                LogManager.logDebug("New table name set: " & tableName, True, Nothing)
            End If
        End If


        ' No progress event is raised here. The message goes only to the debug log.
        If ProgressMessagesEnabled Then

            Dim Message As String = "Durchsuche Tabelle " & translateTableName(tableName, "") & " (Filter: " & rowFilter & ") .."
            If _logDebug Then LogManager.logDebug(Message & " ..", True, Nothing)
        End If


        If IsNothing(tableInfo.dataBaseType) Then
            If _logDebug Then LogManager.logDebug("No specific database set, trying to find it in either database: " & tableName, True, Nothing)
            Dim isDBType As DataBaseType = FindInTableList(RootNameSpace, tableInfo)
            tableInfo.dataBaseType = isDBType

        End If

        Dim targetDataset As New DataSet
        ' A rowFilter of "Active = 1" becomes " WHERE Active = 1". The text is concatenated
        ' unchanged into the query.
        Dim whereStatement = " WHERE " & rowFilter
        Select Case tableInfo.dataBaseType
            Case DataBaseType.Standard
                If DBConnString.StartsWith("Provider") Then
                    DBtoDataSet(BuildAccessQuery(RootNameSpace, tableInfo, False, whereStatement), tableName, RootNameSpace, DBConnString, targetDataset, True, IsolationLevel.ReadCommitted)
                Else
                    ' The paging values are forwarded only on this SQL Server path.
                    DBtoDataSet(BuildSQLServerQuery(RootNameSpace, tableInfo, False, whereStatement, offset, fetchNext, False), tableName, RootNameSpace, DBConnString, targetDataset, True, IsolationLevel.ReadCommitted)
                End If

            Case DataBaseType.WiWa
                If DBWiWaConnString.StartsWith("Provider") Then
                    DBtoDataSet(BuildAccessQuery(RootNameSpace, tableInfo, False, whereStatement), tableName, RootNameSpace, DBWiWaConnString, targetDataset, True, IsolationLevel.ReadCommitted)
                Else
                    DBtoDataSet(BuildSQLServerQuery(RootNameSpace, tableInfo, False, whereStatement, offset, fetchNext, False), tableName, RootNameSpace, DBWiWaConnString, targetDataset, True, IsolationLevel.ReadCommitted)
                End If
            Case Else
                LogManager.logError(Nothing, "Table " & tableInfo.tableName & " was not found in any DataBase", True, False)

        End Select

        Return targetDataset
    End Function

    ''' <summary>
    ''' Looks for listItem.tableName in the TABLE_NAME column of two preloaded dsData tables. The
    ''' Standard list, named "TableList_" plus the configured TableName, is checked first, then
    ''' "TableList_WiWa". A name in both lists therefore resolves to Standard.
    ''' </summary>
    Private Shared Function FindInTableList(RootNameSpace As String, listItem As queryStruct) As DataBaseManager.DataBaseType
        Dim foundInStandardList As Boolean = False
        Try
            ' A missing list table is not an error. That list simply yields no match.
            If DBDictionary(RootNameSpace).dsData.Tables.Contains("TableList_" & DBDictionary(RootNameSpace).TableName) Then
                For Each itm As DataRow In DBDictionary(RootNameSpace).dsData.Tables("TableList_" & DBDictionary(RootNameSpace).TableName).Rows
                    If itm.Item("TABLE_NAME") = listItem.tableName Then
                        foundInStandardList = True
                        Exit For
                    End If
                Next

            End If

            If foundInStandardList Then
                If _logDebug Then LogManager.logDebug("Found in default table list: " & listItem.tableName, True, Nothing)
                Return DataBaseType.Standard
            End If

            ' The flag is reused for the WiWa search, so it is cleared first.
            foundInStandardList = False
            If DBDictionary(RootNameSpace).dsData.Tables.Contains("TableList_WiWa") Then
                For Each itm As DataRow In DBDictionary(RootNameSpace).dsData.Tables("TableList_WiWa").Rows
                    If itm.Item("TABLE_NAME") = listItem.tableName Then
                        foundInStandardList = True
                        Exit For
                    End If
                Next

            End If
            If foundInStandardList Then
                If _logDebug Then LogManager.logDebug("Found in WiWa table list: " & listItem.tableName, True, Nothing)
                Return DataBaseType.WiWa
            End If

        Catch ex As Exception
            ' A failure is logged and not rethrown, so the method falls through to Standard.
            LogManager.logError(ex, "Error searching for table " & listItem.tableName & ". ", True, False)

        End Try

        ' Standard is also the result when the name appears in neither list. Callers therefore
        ' never reach their Case Else through this function.
        Return DataBaseType.Standard

    End Function
    ''' <summary>
    ''' Builds a SELECT statement for the Access path. A predefined query is used only when
    ''' doPredefinedQuery is True and query is non-empty. With an extra WHERE it is wrapped as a
    ''' derived table: "SELECT * FROM (q)  WHERE …". Otherwise the result is "SELECT * FROM " plus
    ''' tableName and additionalWhere. For Orders with " WHERE OrdersID = 7", the result is "SELECT
    ''' * FROM Orders  WHERE OrdersID = 7".
    ''' </summary>
    Private Shared Function BuildAccessQuery(RootNameSpace As String, listItem As queryStruct, doPredefinedQuery As Boolean, Optional additionalWhere As String = "") As String
        Dim preQueryString As String
        preQueryString = "SELECT * FROM "
        If doPredefinedQuery AndAlso Not String.IsNullOrEmpty(listItem.query) Then
            If Not String.IsNullOrEmpty(additionalWhere) Then
                preQueryString = "SELECT * FROM (" & listItem.query & ") " & additionalWhere
            Else
                preQueryString = listItem.query
            End If
        Else
            ' Every call in this file passes False for doPredefinedQuery, so these calls always
            ' produce this plain table form.
            preQueryString &= listItem.tableName & " " & additionalWhere
        End If
        Return preQueryString
    End Function

End Class
End Namespace
