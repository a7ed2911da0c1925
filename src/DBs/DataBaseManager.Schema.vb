' Reads database structure and table data into DataSets for each root namespace, and drives the
' first load and later refreshes of that data. Table lists, procedure, parameter and constraint
' lists all come through DBtoDataSet. DBtoDataSet takes an OLE DB path when the connection string
' starts with "Provider" and a SqlClient path otherwise, and falls back to offline XML data when
' the server cannot be reached. Shared state lives in DBDictionary (config, query lists and the
' dsData DataSet for each namespace) and DBStateDictionary (init flags), and database access is
' serialized on ConnectionLock. Both RefreshData overloads do nothing until InitialiseDataBase has
' marked the namespace initialised.
Imports BrisaTec.DBs
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Net.Mail

Namespace DBs
Partial Public Class DataBaseManager

#Region "Declarations"



#End Region


#Region "Events"

#End Region


#Region "Helperfunction"

    ''' <summary>
    ''' Looks up the queryStruct for a table name, ignoring case, in specialQueries first and then
    ''' in tableList, so a special query wins over a plain table entry with the same name. Returns
    ''' Nothing for an empty name, an unloaded namespace, no match or an exception, which is logged
    ''' rather than thrown.
    ''' </summary>
    Friend Shared Function FindInQueryStructs(RootNameSpace As String, tableName As String) As queryStruct
        Try
            If String.IsNullOrEmpty(tableName) Then
                Return Nothing
            End If

            If Not DBDictionary.ContainsKey(RootNameSpace) Then
                LogManager.logDebug("DBDictionary for RNS " & RootNameSpace & " not filled yet.", True, Nothing)
                Return Nothing
            End If

            Dim specialQueries As List(Of queryStruct) = DBDictionary(RootNameSpace).specialQueries

            For Each query As queryStruct In DBDictionary(RootNameSpace).specialQueries
                ' When dataSetTableName is set, only it is compared and tableName is ignored. An
                ' entry with dataSetTableName "Orders" and tableName "tblOrders" therefore matches
                ' "orders" but not "tblorders".
                If Not IsNothing(query.dataSetTableName) Then
                    If query.dataSetTableName.ToUpper().Equals(tableName.ToUpper()) Then
                        If _logDebug Then
                            LogManager.logDebug("Table " & tableName & " found in dataSetTableNames of specialQueries", True, Nothing)
                        End If
                        Return query
                    End If
                ElseIf Not IsNothing(query.tableName) AndAlso query.tableName.ToUpper().Equals(tableName.ToUpper()) Then
                    If _logDebug Then
                        LogManager.logDebug("Table " & tableName & " found in tableNames of specialQueries", True, Nothing)
                    End If
                    Return query
                End If
            Next

            ' Same matching rule as the loop above, applied to the plain table entries.
            For Each query As queryStruct In DBDictionary(RootNameSpace).tableList
                If Not IsNothing(query.dataSetTableName) Then
                    If query.dataSetTableName.ToUpper().Equals(tableName.ToUpper()) Then
                        If _logDebug Then
                            LogManager.logDebug("Table " & tableName & " found in dataSetTableNames of tableList", True, Nothing)
                        End If
                        Return query
                    End If
                ElseIf Not IsNothing(query.tableName) AndAlso query.tableName.ToUpper().Equals(tableName.ToUpper()) Then
                    If _logDebug Then
                        LogManager.logDebug("Table " & tableName & " found in tableNames of tableList.", True, Nothing)
                    End If
                    Return query
                End If
            Next

        Catch ex As Exception
            LogManager.logError(ex, "Error searching for querystruct " & tableName & ". ", True, False)
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Runs a SELECT and fills its rows into srcTable of targetDataSet, or into the namespace's
    ''' dsData when no target is given. It does nothing at all when the connection string is empty
    ''' or offline mode is forced. addKeyToSchema picks AddWithKey, which brings primary keys into
    ''' the schema so later merges can match rows, or plain Add. Errors are logged, not thrown,
    ''' except an invalid object name.
    ''' </summary>
    Public Shared Sub DBtoDataSet(ByVal SQLCommand As String, ByVal srcTable As String, RootNameSpace As String, ByVal ConnectionString As String, Optional ByRef targetDataSet As DataSet = Nothing, Optional ByVal addKeyToSchema As Boolean = True, Optional ByVal isolLevel As IsolationLevel = IsolationLevel.ReadCommitted)
        If Not String.IsNullOrEmpty(ConnectionString) AndAlso Not forceOfflineMode Then
            If IsDataBaseOnline(ConnectionString) Then

                Dim Connection As New SqlConnection
                Dim command As New SqlCommand
                Dim adapter As New SqlDataAdapter()
                Try

                    ' ConnectionLock serializes access to the shared OLE objects and the shared
                    ' trans field across threads.
                    SyncLock ConnectionLock
                        If ConnectionString.StartsWith("Provider") Then
                            ' The OLE connection, command and adapter are shared fields. They are
                            ' set up and opened here only when the connection is not already open.
                            If oleConnection.State <> ConnectionState.Open Then
                                oleConnection.ConnectionString = ConnectionString
                                oleCmd.Connection = oleConnection
                                oleCmd.CommandText = SQLCommand

                                oleConnection.Open()
                            End If
                            oleAdapter.SelectCommand = oleCmd
                            oleAdapter.MissingSchemaAction = If(addKeyToSchema, MissingSchemaAction.AddWithKey, MissingSchemaAction.Add)


                            If IsNothing(targetDataSet) Then
                                oleAdapter.Fill(DBDictionary(RootNameSpace).dsData, srcTable)
                            Else
                                oleAdapter.Fill(targetDataSet, srcTable)
                            End If

                        Else
                            ' Connection is created fresh in this call, so it is closed here and
                            ' this block runs on every call.
                            If Connection.State <> ConnectionState.Open Then
                                Connection.ConnectionString = ConnectionString
                                Dim tryNewTrans As Boolean = False
                                ' If the shared transaction belongs to a connection with the same
                                ' connection string, the command runs on that connection.
                                ' Otherwise it runs on the local connection and is flagged to need
                                ' its own transaction.
                                If Not IsNothing(trans) AndAlso Not IsNothing(trans.Connection) Then
                                    If trans.Connection.ConnectionString = ConnectionString Then
                                        command.Connection = trans.Connection
                                    Else
                                        command.Connection = Connection
                                        tryNewTrans = True
                                    End If
                                Else
                                    command.Connection = Connection
                                    tryNewTrans = True
                                End If

                                Connection.Open()

                                ' With no shared transaction, the first one is opened on the local
                                ' connection and stored in trans. It then serves this command, so
                                ' the flag for a separate transaction is cleared.
                                If IsNothing(trans) Then
                                    trans = Connection.BeginTransaction(isolLevel)
                                    tryNewTrans = False
                                End If
                                ' A shared transaction on a different connection string cannot be
                                ' used here, so a separate transaction is begun on the local
                                ' connection for this command.
                                If tryNewTrans Then
                                    Dim newTrans As SqlTransaction = Connection.BeginTransaction(isolLevel)
                                    command.Transaction = newTrans
                                Else
                                    command.Transaction = trans
                                End If

                            End If
                            command.CommandText = SQLCommand
                            adapter.SelectCommand = command
                            adapter.MissingSchemaAction = If(addKeyToSchema, MissingSchemaAction.AddWithKey, MissingSchemaAction.Add)

                            If IsNothing(targetDataSet) Then
                                adapter.Fill(DBDictionary(RootNameSpace).dsData, srcTable)
                            Else
                                adapter.Fill(targetDataSet, srcTable)
                            End If

                        End If
                    End SyncLock

                Catch t As System.Threading.ThreadAbortException
                    LogManager.logFatalError(t, "Es ist ein Threading-Fehler mit der Datenbank in der Tabelle '" & srcTable & "' aufgetreten. SQL-Query: " & SQLCommand & Environment.NewLine & t.Message, True)
                Catch ex As SqlException
                    ' An invalid object name (the message starts with the German server text) is
                    ' turned into an exception that names the namespace, so callers learn the
                    ' table is missing. Every other SqlException is only logged.
                    If ex.Message.StartsWith("Ungültiger Objektname") Then
                        Throw New Exception("Table not available in " & RootNameSpace & " database (" & ex.Message & ")")
                    Else
                        LogManager.logFatalError(ex, "Fehler beim Verbinden mit der Datenbank bei Tabelle '" & srcTable & "'. SQL-Query: " & SQLCommand & Environment.NewLine & ex.Message, True)
                    End If
                Catch ex As Exception
                    LogManager.logFatalError(ex, "Fehler beim Verbinden mit der Datenbank bei Tabelle '" & srcTable & "' aufgetreten. SQL-Query: " & SQLCommand & Environment.NewLine, True)

                Finally
                    oleConnection.Close()
                    Connection.Close()
                End Try
            Else
                ' Unreachable server: when online mode is forced this is only logged. Otherwise
                ' the table is loaded from offline XML data, if any exists for the namespace.
                If _forceOnlineMode Then
                    LogManager.logError(Nothing, "OnlineMode is forced but DataBase is offline. No connection possible.", True, False)
                Else
                    If offlineDataAvailable(RootNameSpace) Then
                        XMLtoDataSet(srcTable, RootNameSpace)
                    End If

                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns the column schema rows for one table. The connection string comes from ConnString
    ''' when given, and otherwise from the namespace config: Standard uses ConnectionString and WiWa
    ''' uses WiWaConnectionString. Returns Nothing when no string results or the database is
    ''' offline, and an empty table when the schema read fails.
    ''' </summary>
    Public Shared Function getColumnsOfTable(RootNameSpace As String, dataBaseType As DataBaseType, tableName As String, Optional ConnString As String = "") As DataTable
        Dim ConnectionString As String = ""
        Dim schemaTable As DataTable = New DataTable()

        Dim Connection As New SqlConnection
        Dim command As New SqlCommand
        Dim adapter As New SqlDataAdapter()


        If String.IsNullOrEmpty(ConnString) Then
            If Not IsNothing(dataBaseType) Then
                Select Case dataBaseType
                    Case DataBaseManager.DataBaseType.Standard
                        ConnectionString = DBDictionary(RootNameSpace).Config.ConnectionString
                    Case DataBaseManager.DataBaseType.WiWa
                        ConnectionString = DBDictionary(RootNameSpace).Config.WiWaConnectionString
                End Select
            End If
        Else
            ConnectionString = ConnString
        End If
        If String.IsNullOrEmpty(ConnectionString) Then
            Return Nothing
        End If


        If IsDataBaseOnline(ConnectionString) Then
            Try
                SyncLock ConnectionLock
                    ' New String(3) gives four restriction slots for the Columns collection. Only
                    ' slot 2 is filled with the table name, so catalog, schema and column stay
                    ' open.
                    Dim restrictions As String() = New String(3) {}
                    restrictions(2) = tableName

                    If ConnectionString.StartsWith("Provider") Then
                        If oleConnection.State <> ConnectionState.Open Then
                            oleConnection.ConnectionString = ConnectionString
                            oleCmd.Connection = oleConnection

                            oleConnection.Open()
                        End If
                        schemaTable = oleConnection.GetSchema("Columns", restrictions)
                    Else
                        If Connection.State <> ConnectionState.Open Then
                            Connection.ConnectionString = ConnectionString
                            command.Connection = Connection

                            Connection.Open()
                        End If
                        schemaTable = Connection.GetSchema("Columns", restrictions)
                    End If


                End SyncLock


            Catch ex As Exception
                ' After logging, schemaTable still holds the empty DataTable created at the start,
                ' and that is what gets returned.
                LogManager.logFatalError(ex, "Could not retrieve Column Names of specified DataBase '" & tableName & "'." & Environment.NewLine, True)
            Finally
                Connection.Close()
                oleConnection.Close()
            End Try
            Return schemaTable
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Lists the tables of a database through DBtoDataSet into a local DataSet. Access reads
    ''' MSysObjects types 1 and 6, and SQL Server reads INFORMATION_SCHEMA.TABLES. Returns Nothing
    ''' when the string is empty, or when the fill produced no "TableList" table, as happens offline
    ''' or after a logged error.
    ''' </summary>
    Public Shared Function getTableList(ConnectionString As String) As DataTable
        Dim DS As New DataSet
        If (ConnectionString <> "") Then
            If ConnectionString.StartsWith("Provider") Then
                'MS Access
                DBtoDataSet("SELECT Name as TABLE_NAME, TYPE as TABLE_TYPE FROM MSysObjects WHERE Type = 1 OR Type = 6", "TableList", Nothing, ConnectionString, DS)
            Else
                DBtoDataSet("SELECT TABLE_NAME, TABLE_TYPE, TABLE_SCHEMA FROM [INFORMATION_SCHEMA].[TABLES]", "TableList", Nothing, ConnectionString, DS)
            End If
        End If

        If DS.Tables.Contains("TableList") Then
            Return DS.Tables("TableList")
        Else

            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Puts the table lists of both databases into dsData: "TableList_" & TableName for
    ''' ConnectionString and "TableList_WiWa" for WiWaConnectionString (FindInTableList reads them).
    ''' A database that cannot be read leaves its list out.
    ''' </summary>
    Private Shared Sub ReadTableLists(RootNameSpace As String)
        ' Maps each list name to its connection string. A namespace whose TableName is "WiWa"
        ' would give the same key twice, and the initializer would throw.
        Dim listNames As New Dictionary(Of String, String) From {
            {"TableList_" & DBDictionary(RootNameSpace).TableName, DBDictionary(RootNameSpace).Config.ConnectionString},
            {"TableList_WiWa", DBDictionary(RootNameSpace).Config.WiWaConnectionString}}
        For Each listName In listNames
            Dim tableList As DataTable = getTableList(listName.Value)
            ' A database that returns no list is skipped, so any list already in dsData under that
            ' name stays as it is.
            If IsNothing(tableList) Then Continue For
            tableList.TableName = listName.Key
            ' The old list is removed first, because DataSet.Tables.Add throws on a duplicate
            ' table name.
            If DBDictionary(RootNameSpace).dsData.Tables.Contains(listName.Key) Then DBDictionary(RootNameSpace).dsData.Tables.Remove(listName.Key)
            ' A DataTable can belong to only one DataSet, so it must leave the temporary DataSet
            ' from getTableList before it is added to dsData.
            tableList.DataSet.Tables.Remove(tableList)
            DBDictionary(RootNameSpace).dsData.Tables.Add(tableList)
        Next
    End Sub

    ''' <summary>
    ''' Lists stored procedures and functions from INFORMATION_SCHEMA.ROUTINES. It throws
    ''' NotImplementedException for an Access ("Provider") connection string, and returns Nothing
    ''' when the string is empty or the fill produced no table.
    ''' </summary>
    Public Shared Function getProcedureList(ConnectionString As String) As DataTable
        Dim DS As New DataSet
        If (ConnectionString <> "") Then
            If ConnectionString.StartsWith("Provider") Then
                'MS Access
                Throw New NotImplementedException("Access does not have procedures")
            Else
                DBtoDataSet("SELECT ROUTINE_NAME, ROUTINE_TYPE, ROUTINE_SCHEMA FROM [INFORMATION_SCHEMA].ROUTINES", "ProcedureList", Nothing, ConnectionString, DS)
            End If
        End If

        If DS.Tables.Contains("ProcedureList") Then
            Return DS.Tables("ProcedureList")
        Else

            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Lists routine parameters with their type, length, precision and scale. PARAMETERS is joined
    ''' to ROUTINES on SPECIFIC_NAME, so each parameter row carries its routine's name, type and
    ''' schema. Access strings throw, and an empty string or a failed fill returns Nothing.
    ''' </summary>
    Public Shared Function getParameterList(ConnectionString As String) As DataTable
        Dim DS As New DataSet
        If (ConnectionString <> "") Then
            If ConnectionString.StartsWith("Provider") Then
                'MS Access
                Throw New NotImplementedException("Access does not have parametered procedures")
            Else
                DBtoDataSet("SELECT ROUTINE_NAME, ROUTINE_TYPE, ROUTINE_SCHEMA, PARAMETER_NAME, PARAMETERS.DATA_TYPE, PARAMETERS.CHARACTER_MAXIMUM_LENGTH, PARAMETERS.NUMERIC_PRECISION, PARAMETERS.NUMERIC_PRECISION_RADIX, PARAMETERS.NUMERIC_SCALE  
                                 FROM [INFORMATION_SCHEMA].PARAMETERS 
                                 INNER JOIN [INFORMATION_SCHEMA].ROUTINES ON PARAMETERS.SPECIFIC_NAME = ROUTINES.SPECIFIC_NAME", "ParameterList", Nothing, ConnectionString, DS)
            End If
        End If

        If DS.Tables.Contains("ParameterList") Then
            Return DS.Tables("ParameterList")
        Else

            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Lists foreign keys as pairs of FK and PK table and column. Access strings throw, and an
    ''' empty string or a failed fill returns Nothing.
    ''' </summary>
    Public Shared Function getConstraints(ConnectionString As String) As DataTable
        Dim DS As New DataSet
        If (ConnectionString <> "") Then
            If ConnectionString.StartsWith("Provider") Then
                'MS Access
                Throw New Exception("Not implemented for Access Database")
            Else
                ' KEY_COLUMN_USAGE is joined twice, once for the referencing constraint and once
                ' for the referenced unique constraint, matched on ORDINAL_POSITION. A two-column
                ' key thus yields two rows, each pairing the columns at the same position.
                DBtoDataSet("SELECT KCU1.CONSTRAINT_NAME AS 'FK_CONSTRAINT_NAME', KCU1.TABLE_NAME AS 'FK_TABLE_NAME', KCU1.COLUMN_NAME AS 'FK_COLUMN_NAME', KCU2.TABLE_NAME AS 'PK_TABLE_NAME', KCU2.COLUMN_NAME AS 'PK_COLUMN_NAME', RC.CONSTRAINT_NAME AS 'FK_NAME', RC.UNIQUE_CONSTRAINT_NAME AS 'REFERENCE' FROM INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS RC JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE KCU1 ON KCU1.CONSTRAINT_CATALOG = RC.CONSTRAINT_CATALOG  AND KCU1.CONSTRAINT_SCHEMA = RC.CONSTRAINT_SCHEMA AND KCU1.CONSTRAINT_NAME = RC.CONSTRAINT_NAME JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE KCU2 ON KCU2.CONSTRAINT_CATALOG =  RC.UNIQUE_CONSTRAINT_CATALOG  AND KCU2.CONSTRAINT_SCHEMA =  RC.UNIQUE_CONSTRAINT_SCHEMA AND KCU2.CONSTRAINT_NAME =  RC.UNIQUE_CONSTRAINT_NAME AND KCU2.ORDINAL_POSITION = KCU1.ORDINAL_POSITION", "ConstraintList", Nothing, ConnectionString, DS)
            End If
        End If

        If DS.Tables.Contains("ConstraintList") Then
            Return DS.Tables("ConstraintList")
        Else

            Return Nothing
        End If

    End Function

#End Region

#Region "InitRefresh"

    ''' <summary>
    ''' Loads one namespace: its table lists, startup tables and special queries, and the optional
    ''' local XML copy. It then marks the namespace initialised, starts its timer and raises
    ''' dataBaseInitialized. It runs only when the namespace is neither initialised nor already
    ''' initialising, and only when the license check passes.
    ''' </summary>
    Public Shared Sub InitialiseDataBase(RootNameSpace As String, Optional createLocal As Boolean = False)


        ' A test offline mode forces a local XML copy to be written, unless offline mode is
        ' already forced, since then nothing is read from the server.
        If TEST_OFFLINE_MODE AndAlso Not forceOfflineMode Then
            createLocal = True
        End If

        If String.IsNullOrEmpty(RootNameSpace) Then
            LogManager.logFatalError(Nothing, "Database could not be initialized, RootNameSpace is empty. ", True)
            Exit Sub
        End If

        ' Ensures the namespace has a state entry before the guard below reads its flags.
        If IsNothing(DBStateDictionary) Then
            DBStateDictionary = New Dictionary(Of String, DBStates)
            DBStateDictionary.Add(RootNameSpace, New DBStates() With {.isDBInitialised = False, .isInitInProgress = False, .isLicenseFree = False})
        Else
            If Not DBStateDictionary.ContainsKey(RootNameSpace) AndAlso Not DBStateDictionary.ContainsKey(RootNameSpace) Then
                DBStateDictionary.Add(RootNameSpace, New DBStates() With {.isDBInitialised = False, .isInitInProgress = False, .isLicenseFree = False})
            End If
        End If

        If IsNothing(DBDictionary) OrElse DBDictionary.Count = 0 Then
            FillDictionaries()
        End If

        ' VB's And does not short-circuit, so CheckLicense is called even when the namespace is
        ' already initialised or initialising.
        If Not (DBStateDictionary.ContainsKey(RootNameSpace) AndAlso DBStateDictionary(RootNameSpace).isInitInProgress) And
            Not (DBStateDictionary.ContainsKey(RootNameSpace) AndAlso DBStateDictionary(RootNameSpace).isDBInitialised) And
         CheckLicense(RootNameSpace) Then

            ' Setting isInitInProgress blocks a second initialisation and any RefreshData call for
            ' this namespace until the flag is cleared below.
            If Not IsNothing(DBStateDictionary) AndAlso DBStateDictionary.ContainsKey(RootNameSpace) Then
                DBStateDictionary(RootNameSpace).isInitInProgress = True
            End If

            Try


                ' Table lists are read first, so that they are in dsData before the startup tables
                ' and special queries are loaded.
                ReadTableLists(RootNameSpace)

                DoTableListAtStartup(RootNameSpace, createLocal)
                DoSpecialQueriesAtStartup(RootNameSpace, createLocal)

                DBDictionary(RootNameSpace).initializeMe()

            Catch ex As Exception
                If DBDictionary.ContainsKey(RootNameSpace) Then
                    LogManager.logFatalError(ex, "Die Datenbank '" & DBDictionary(RootNameSpace).TableName & "' konnte nicht initialisiert werden. ", True)
                Else
                    LogManager.logFatalError(ex, "Die Datenbank für RNS '" & RootNameSpace & "' konnte nicht initialisiert werden. ", True)
                End If

            End Try

            ' The local XML copy is written only when the server is reachable, so the offline data
            ' is not replaced by a DataSet that could not be filled.
            If createLocal AndAlso Not _forceOnlineMode AndAlso IsDataBaseOnline(DBDictionary(RootNameSpace).Config.ConnectionString) Then

                DataSetToXML(DBDictionary(RootNameSpace).dsData, RootNameSpace)

            End If

            If Not _forceOnlineMode Then ReadOfflineDataSet(RootNameSpace)

            If Not IsNothing(DBStateDictionary) AndAlso DBStateDictionary.ContainsKey(RootNameSpace) Then
                DBStateDictionary(RootNameSpace).isDBInitialised = True
            Else

                If IsNothing(DBStateDictionary) Then
                    DBStateDictionary = New Dictionary(Of String, DBStates)
                    DBStateDictionary.Add(RootNameSpace, New DBStates() With {.isDBInitialised = True, .isInitInProgress = False, .isLicenseFree = False})
                Else
                    If Not DBStateDictionary.ContainsKey(RootNameSpace) Then
                        DBStateDictionary.Add(RootNameSpace, New DBStates() With {.isDBInitialised = True, .isInitInProgress = False, .isLicenseFree = False})
                    End If
                End If
            End If

            If Not IsNothing(DBStateDictionary) AndAlso DBStateDictionary.ContainsKey(RootNameSpace) Then
                DBStateDictionary(RootNameSpace).isInitInProgress = False
            End If

            ' The timer and the dataBaseInitialized event come only after the flags are set, so
            ' handlers see the namespace as initialised and may call RefreshData.
            SetTimer(RootNameSpace)

            RaiseEvent dataBaseInitialized(RootNameSpace)

        End If
    End Sub


    ''' <summary>
    ''' Reloads changed data into dsData. A null tableList asks GetRefreshedData for all changes (or
    ''' everything when refreshAll is set), and a list restricts the refresh to those tables. It
    ''' runs only for an initialised namespace with no init or refresh in progress. Failures are
    ''' logged at debug level and not thrown.
    ''' </summary>
    Public Shared Sub RefreshData(RootNameSpace As String, Optional tableList As List(Of String) = Nothing, Optional refreshAll As Boolean = False)
        Try

            If ((DBStateDictionary.ContainsKey(RootNameSpace) AndAlso Not DBStateDictionary(RootNameSpace).isInitInProgress) And
            (Not IsNothing(DBStateDictionary) AndAlso DBStateDictionary.ContainsKey(RootNameSpace) AndAlso DBStateDictionary(RootNameSpace).isDBInitialised)) Then

                ' The in-progress flag keeps overlapping refreshes and InitialiseDataBase out, and
                ' the Finally below clears it even when the refresh throws.
                DBStateDictionary(RootNameSpace).isInitInProgress = True

                Try
                If IsNothing(tableList) Then
                    RefreshDataSet(RootNameSpace, GetRefreshedData(RootNameSpace, refreshAll))

                Else
                    RefreshDataSet(RootNameSpace, GetRefreshedData(RootNameSpace, tableList))

                End If

                Finally
                DBStateDictionary(RootNameSpace).isInitInProgress = False
                End Try

            End If
        Catch ex As Exception
            LogManager.logDebug("Could not reload Data: " & ex.Message, True, Nothing)

        End Try
    End Sub

    ''' <summary>
    ''' Reloads one row of one table by ID and merges it into dsData. It uses the same readiness
    ''' check as the other overload, but does not set the in-progress flag itself. Errors, such as
    ''' an unknown table name that leaves queryStr Nothing, are logged at debug level.
    ''' </summary>
    Public Shared Sub RefreshData(RootNameSpace As String, tableName As String, ID As Integer)
        Try

            If ((DBStateDictionary.ContainsKey(RootNameSpace) AndAlso Not DBStateDictionary(RootNameSpace).isInitInProgress) And
            (Not IsNothing(DBStateDictionary) AndAlso DBStateDictionary.ContainsKey(RootNameSpace) AndAlso DBStateDictionary(RootNameSpace).isDBInitialised)) Then

                Dim queryStr = FindInQueryStructs(RootNameSpace, tableName)
                Dim newDS = GetDataByID(RootNameSpace, queryStr, ID, IsolationLevel.ReadCommitted)

                ' Only a result of exactly one table with one row is passed to
                ' ObjectCreationManager to rebuild its object. Any other result is still merged
                ' below.
                If newDS.Tables.Count = 1 AndAlso newDS.Tables(0).Rows.Count = 1 Then
                    ObjectCreationManager.CreateObjectByDataRow(newDS.Tables(0).Rows(0), RootNameSpace, True)
                End If

                ' Merge matches rows by primary key where the schema has one, so the reloaded row
                ' replaces its old values instead of being added as a duplicate.
                DBDictionary(RootNameSpace).dsData.Merge(newDS)

                RaiseEvent refreshComplete(RootNameSpace, tableName)


            End If
        Catch ex As Exception
            LogManager.logDebug("Could not reload Data: " & ex.Message, True, Nothing)

        End Try
    End Sub

#End Region

End Class
End Namespace
