' Keeps process-wide state for database access, keyed by root namespace: a dictionary of database
' objects, a dictionary of their states, lists that sort connection strings into online and
' offline, file paths and mode flags. Callers reach a database through DataBase, which initialises
' it on first use, and isDBInitialised and the server-time query read the same state dictionary.
' Online checks look in the cached lists before they probe a server. Table and schema names
' resolve against the configured root namespace and fall back to the given name or dbo. Every
' member is Shared, so all callers and threads see one copy of this state.
Imports System.Data.OleDb
Imports System.Threading
Imports System.Timers
Imports RBLicense

Namespace DBs
    Partial Public Class DataBaseManager

        Public Shared ProgressMessagesEnabled As Boolean = True
        Public Shared trans As SqlClient.SqlTransaction = Nothing

        Public Const SLASH As Char = "/"
        Public Const BACKSLASH As Char = "\"

        ''' <summary>
        ''' One OleDb connection, command and adapter are shared by every caller of the class rather
        ''' than created per call.
        ''' </summary>
        Private Shared oleConnection As New OleDb.OleDbConnection

        Private Shared oleCmd As New OleDb.OleDbCommand

        Private Shared oleDBReader As OleDb.OleDbDataReader

        Private Shared oleAdapter As New OleDb.OleDbDataAdapter

        ''' <summary>
        ''' The path ends in a backslash, and DBPath returns or replaces it as is without adding a
        ''' separator.
        ''' </summary>
        Private Shared LOCALDB_PATH As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\VELNEVIA Software\DataBase\"

        Private Shared SQLFILES_PATH As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\VELNEVIA Software\SQLs\"

        ''' <summary>
        ''' Values are typed Object, so members such as Config and translateTableName are resolved
        ''' late-bound at run time.
        ''' </summary>
        Private Shared DBDictionary As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        Private Shared DBStateDictionary As Dictionary(Of String, DBStates) = New Dictionary(Of String, DBStates)

        'handle the timers

        Private Shared refreshTimers As New Dictionary(Of String, System.Timers.Timer)

        Private Shared WithEvents tmeTestIfStillOnline As New System.Timers.Timer
        Private Shared WithEvents tmeRetry As New System.Timers.Timer
        Private Shared _isAllOnline As Boolean = False
        Private Shared isRetryInProgress As Boolean = False
        Private Shared offlineDataChangesAvailable As Boolean = False
        ''' <summary>
        ''' The isDBOnline overload that takes a connection string searches these two lists, and a
        ''' string in neither list is probed live.
        ''' </summary>
        Private Shared offlineConnectionStrings As New List(Of String)
        Private Shared onlineConnectionStrings As New List(Of String)
        Private Shared _forceOfflineMode As Boolean = False 'Force the db offline regarding the status of isDBOnline
        Private Shared _forceOnlineMode As Boolean = False 'Force the db online regarding the status of isDBOnline
        Private Shared _logDebug As Boolean = False 'log more information than necessary

        Public Shared ConnectionLock As New Object
        Public Shared OfflineDataReadLock As New Object
        Private Shared RefreshLock As New Object

        Private Shared LicenseLock As New Object


        Private Shared _currentLicense As LicenseInfo

        Public Shared tablesWithTabPages As List(Of String)

#Region "Events"
        Public Shared Event progressMessageEvent As progressMessageEventEventHandler
        Public Shared Event connectionStringOnline As connectionStringOnlineEventHandler
        Public Shared Event connectionStringOffline As connectionStringOfflineEventHandler
        Public Shared Event allOnline As allOnlineEventHandler
        Public Shared Event allOffline As allOfflineEventHandler
        Public Shared Event dataBaseInitialized As dataBaseInitializedEventHandler
        Public Shared Event refreshComplete As refreshCompleteEventHandler
#End Region

        Private Shared _compinfo As RBLicense.ComputerInfo = New RBLicense.ComputerInfo

        Private Shared offlineDatasetTimestamps As New Dictionary(Of String, DateTime)
        Private Shared missingLicenceMessagePrompted As Boolean = False
        Private Shared doNotCheckLicenseAgain As Boolean = False

        Public Shared ReadOnly Property TEST_OFFLINE_MODE As Boolean
            Get
                Return Environment.UserDomainName.Contains("VELNEVIA") AndAlso Environment.UserName.ToLower() = "a.user" AndAlso False
            End Get
        End Property

        Public Shared Property DBPath() As String
            Get
                Return LOCALDB_PATH
            End Get
            Set(ByVal value As String)
                LOCALDB_PATH = value
            End Set
        End Property

        Public Shared ReadOnly Property DBName(ByVal ConnectionString As String) As String
            Get
                Dim sqlConn As New SqlClient.SqlConnection
                ' Setting ConnectionString parses the string and throws on a malformed one; the
                ' connection is never opened here, so Database only returns the catalog named in
                ' the string.
                sqlConn.ConnectionString = ConnectionString


                If Not IsNothing(sqlConn) Then
                    Return sqlConn.Database
                Else
                    Return ""
                End If
            End Get
        End Property
        Public Shared Property compinfo As RBLicense.ComputerInfo
            Get
                Return _compinfo
            End Get
            Set(value As RBLicense.ComputerInfo)
                _compinfo = value
            End Set
        End Property

        Public Shared Property SQLFilePath() As String
            Get
                Return SQLFILES_PATH
            End Get
            Set(ByVal value As String)
                SQLFILES_PATH = value
            End Set
        End Property

        Public Shared ReadOnly Property DataBase(ByVal RootNameSpace As String) As Object
            Get
                ' ContainsKey comes first so that an unknown namespace falls through to
                ' initialisation instead of throwing on the state lookup.
                If DBStateDictionary.ContainsKey(RootNameSpace) AndAlso DBStateDictionary(RootNameSpace).isDBInitialised Then
                    Return DBDictionary(RootNameSpace)
                Else
                    ' The indexer after this call throws KeyNotFoundException if initialisation
                    ' added no entry for the namespace.
                    InitialiseDataBase(RootNameSpace, False)
                    'If alright, this should give back a database
                    Return DBDictionary(RootNameSpace)
                End If

            End Get
        End Property

        Public Shared ReadOnly Property isDBOnline() As Boolean
            Get
                Return _isAllOnline
            End Get
        End Property

        Public Shared ReadOnly Property isDBOnline(ByVal ConnectionString As String) As Boolean
            Get
                Try
                    Dim online As Boolean = False
                    Dim found As Boolean = False
                    ' The comparison is exact and case-sensitive, so strings that differ only in
                    ' spacing or key order count as different.
                    For Each connStr As String In onlineConnectionStrings
                        If connStr.Equals(ConnectionString) Then
                            online = True
                            found = True
                        End If
                    Next

                    ' The offline list is scanned after the online list, so a string found in both
                    ' is reported offline.
                    For Each connStr As String In offlineConnectionStrings
                        If connStr.Equals(ConnectionString) Then
                            online = False
                            found = True
                        End If
                    Next
                    If Not found Then
                        ' This probe runs only for strings that neither list has classified.
                        online = IsDataBaseOnline(ConnectionString)
                    End If

                    Return online
                Catch ex As Exception
                    ' Any exception is logged and the property reports offline.
                    LogManager.logDebug("error checking isDBOnline: " & ex.Message, True, Nothing)
                End Try
                Return False
            End Get
        End Property

        Public Shared ReadOnly Property getServerTimeDifferenceInSeconds(ByVal rootNamespace As String) As Integer
            Get
                Try


                    ' It returns 0 before initialisation, so the caller cannot tell "not
                    ' initialised" from "clocks agree".
                    If isDBInitialised(rootNamespace) = False Then Return 0

                    Dim wiwaConnectionString As String = DBDictionary(rootNamespace).Config.WiWaConnectionString

                    ' The local time is sent as a literal and DATEDIFF counts seconds from it to
                    ' the server's GetDate(). If local is 10:00:00.000 and the server reads
                    ' 10:00:05, the result is 5, which is positive when the server clock is ahead.
                    Dim timedifference As Integer = ExecuteCommandAndReturnID("SELECT  DATEDIFF(SECOND, '" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss.fff") & "',GetDate())", wiwaConnectionString)
                    Return timedifference
                Catch ex As Exception
                    LogManager.logError(ex, "Error in getServerTime.", True, False)
                End Try
                Return "0"
            End Get
        End Property

        Public Shared Property forceOfflineMode As Boolean
            Get
                ' The getter also reports true whenever TEST_OFFLINE_MODE does, so setting the
                ' field to False does not by itself turn offline mode off.
                Return _forceOfflineMode OrElse TEST_OFFLINE_MODE
            End Get
            Set(value As Boolean)
                _forceOfflineMode = value
            End Set
        End Property

        Public Shared Property forceOnlineMode As Boolean
            Get
                Return _forceOnlineMode
            End Get
            Set(value As Boolean)
                _forceOnlineMode = value
            End Set
        End Property

        Public Shared ReadOnly Property isDBInitialised(ByVal RootNameSpace As String) As Boolean
            Get

                ' A namespace that was never registered reads as not initialised instead of
                ' throwing.
                If DBStateDictionary.ContainsKey(RootNameSpace) Then
                    Return DBStateDictionary(RootNameSpace).isDBInitialised
                Else
                    Return False
                End If

            End Get
        End Property

        Public Shared Property logDebug As Boolean
            Get
                Return _logDebug
            End Get
            Set(value As Boolean)
                _logDebug = value
            End Set
        End Property

        Public Shared Function translateTableName(ByRef tableName As String, Optional ByVal RootNameSpace As String = "") As String
            ' An empty or Nothing namespace defaults to the configured root namespace, which is
            ' the only one translated.
            If String.IsNullOrEmpty(RootNameSpace) Then
                RootNameSpace = BrisaTec.Configs.BrisaTecConfig.RootNameSpace
            End If

            If RootNameSpace = BrisaTec.Configs.BrisaTecConfig.RootNameSpace Then
                ' Before that database is registered, the name passes through unchanged.
                If Not DBDictionary.ContainsKey(RootNameSpace) Then Return tableName

                Return DBDictionary(RootNameSpace).translateTableName(tableName)
            Else
                ' For any other namespace an error is logged and the name is returned
                ' untranslated.
                LogManager.logError(Nothing, "translateTableName for " & RootNameSpace & " hasn't been implemented yet.", True, False)
            End If

            Return tableName
        End Function

        Public Shared ReadOnly Property getDBScheme(ByVal tablename As String, Optional ByVal RNS As String = "")
            Get
                If String.IsNullOrEmpty(RNS) Then
                    RNS = BrisaTec.Configs.BrisaTecConfig.RootNameSpace
                End If

                Dim foundQS As DataBaseManager.queryStruct = FindInQueryStructs(RNS, tablename)
                If Not IsNothing(foundQS) Then
                    ' A match counts only if it names either a dataset table or a table, and then
                    ' its own scheme name is used. If it names neither, or nothing is found, the
                    ' bracketed dbo name "[dbo]" is returned.
                    If Not IsNothing(foundQS.dataSetTableName) Or Not IsNothing(foundQS.tableName) Then Return foundQS.databaseSchemeName
                End If

                Return "[" & DataBaseManager.DBScheme.dbo.ToString() & "]"
            End Get
        End Property

    End Class
End Namespace
