' Runs SQL text against a database picked by connection string: strings that begin with "Provider"
' go through OLE DB, and all others go through SqlClient. Each database call opens its own
' connection, runs its work in a transaction, commits on success, and on failure rolls back and
' logs. The connection is closed in Finally. Calls that hold the shared ConnectionLock run one at
' a time across threads. The public overloads that take an RNS key look up the primary connection
' string in the config, fall back to the second one, and then delegate or work directly. The rest
' logs off the Windows user, counts licenses, and loads the license, activating the computer when
' needed and caching the result.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports BrisaTec.Configs
Imports System.Windows

Namespace DBs
Partial Public Class DataBaseManager

    ''' <summary>
    ''' Returns True only after the command has been committed. It returns False for an empty
    ''' connection string or for any exception, which is logged after a rollback. The affected-row
    ''' count is discarded.
    ''' </summary>
    Friend Shared Function ExecuteSQLCommand(ByVal sqlCommand As String, ByVal ConnectionString As String, Optional logSQLQueries As Boolean = False) As Boolean
        ' Returns before taking the lock, so an empty connection string is neither logged nor
        ' tried.
        If String.IsNullOrEmpty(ConnectionString) Then Return False

        SyncLock ConnectionLock
            ' The check is case-sensitive: "Provider=..." selects OLE DB, while "Data Source=..."
            ' or "provider=..." fall through to the SqlClient branch below.
            If ConnectionString.StartsWith("Provider") Then
                Dim conn As New OleDbConnection
                Dim sqlCmd As New OleDbCommand
                Dim adapter As New OleDbDataAdapter
                Dim sqlTransaction As OleDbTransaction = Nothing
                Try
                    conn.ConnectionString = ConnectionString
                    sqlCmd.Connection = conn
                    conn.Open()

                    ' The command must be enlisted in the transaction. A command run on a
                    ' connection with a pending local transaction but no Transaction set throws
                    ' InvalidOperationException.
                    sqlTransaction = conn.BeginTransaction
                    sqlCmd.Transaction = sqlTransaction

                    ' Only the OLE DB branch honours logSQLQueries; the SqlClient branch below
                    ' never logs the query text.
                    If logSQLQueries Then LogManager.logDebug("Executing SQLQuery: " & sqlCommand, True, Nothing)

                    sqlCmd.CommandText = sqlCommand
                    sqlCmd.ExecuteNonQuery()
                    sqlTransaction.Commit()

                    Return True
                Catch ex As Exception
                    LogManager.logError(ex, "Fehler beim Schreiben in die Datenbank. ", True, False)
                    ' The rollback has its own Try, so a failing rollback is logged and does not
                    ' replace the original error or escape the method.
                    Try
                        If Not IsNothing(sqlTransaction) Then sqlTransaction.Rollback()
                    Catch rollbackEx As Exception
                        LogManager.logError(rollbackEx, "Rollback fehlgeschlagen. ", True, False)
                    End Try
                Finally
                    ' Finally also runs after Return True, so the connection is closed on every
                    ' path. The Return False below is reached only through the Catch.
                    conn.Close()
                End Try
                Return False
            End If

            Dim connection As New SqlConnection
            Dim sqlCommandObject As New SqlCommand
            Dim sqlSQLTransaction As SqlTransaction = Nothing

            Try
                connection.ConnectionString = ConnectionString
                sqlCommandObject.Connection = connection
                connection.Open()
                sqlSQLTransaction = connection.BeginTransaction
                sqlCommandObject.Transaction = sqlSQLTransaction
                sqlCommandObject.CommandText = sqlCommand
                sqlCommandObject.ExecuteNonQuery()
                sqlSQLTransaction.Commit()
                Return True

            Catch ex As Exception
                ' SqlTransaction.Connection is Nothing once the transaction has already completed,
                ' for example after a server-side rollback. Calling Rollback then would throw, so
                ' it is skipped.
                If Not IsNothing(sqlSQLTransaction) AndAlso Not IsNothing(sqlSQLTransaction.Connection) Then
                    sqlSQLTransaction.Rollback()
                End If
                LogManager.logError(ex, "Fehler beim Schreiben in die Datenbank. ", True, False)
            Finally
                connection.Close()
            End Try
            Return False
        End SyncLock
    End Function


    ''' <summary>
    ''' Splits the list into batches of bulkSize statements, joins each batch with ";" into one
    ''' command text, and commits each batch in its own transaction. Batches committed earlier stay
    ''' committed when a later one fails; only the failing batch is rolled back. It returns True
    ''' when the loop finishes; an empty list runs nothing and returns True.
    ''' </summary>
    Public Shared Function ExecuteSQLCommands(ByVal sqlCommands As List(Of String), ByVal RNS As String, Optional bulkSize As Integer = 3000, Optional logSQLQueries As Boolean = False, Optional waitScreenProgress As windowWaitScreen = Nothing) As Boolean
        If String.IsNullOrEmpty(RNS) Then Return False
        Dim started As Date = Date.Now
        Dim sqlcmdNumber As Integer = 0
        Dim ConnectionString As String = ConfigManager.getConfig(RNS).IConnectionString
        ' The config is read twice. The second connection string is used only when the first is
        ' empty.
        If String.IsNullOrEmpty(ConnectionString) Then ConnectionString = ConfigManager.getConfig(RNS).IWiWaConnectionString

        SyncLock ConnectionLock
            Dim affected As Integer = 0
            Dim totalChanged As Integer = 0

            If ConnectionString.StartsWith("Provider") Then
                ' Unlike the other failures here, this exception is not caught and reaches the
                ' caller; SyncLock releases the lock on the way out.
                Throw New Exception("Bulk ExecuteSQLCommands Not implemented For OLE-DB Provider")
            End If

            Dim connection As New SqlConnection
            Dim adapter As New SqlDataAdapter
            Dim sqlSQLTransaction As SqlTransaction = Nothing

            Try
                connection.ConnectionString = ConnectionString
                connection.Open()

                ' Clamps the batch size to the list length: 500 commands with the default 3000
                ' give one batch of 500.
                If bulkSize > sqlCommands.Count Then bulkSize = sqlCommands.Count

                While sqlcmdNumber < sqlCommands.Count
                    sqlSQLTransaction = connection.BeginTransaction
                    Dim tmpBulkSize As Integer = bulkSize
                    ' Trims the last batch. With 7000 commands and bulkSize 3000, the batches are
                    ' 3000, 3000 and then 1000, because at sqlcmdNumber 6000 the sum 9000 exceeds
                    ' 7000 and tmpBulkSize becomes 7000 - 6000.
                    If sqlcmdNumber + bulkSize > sqlCommands.Count Then tmpBulkSize = sqlCommands.Count - sqlcmdNumber
                    ' Ends the loop when the caller passed a zero or negative bulkSize, since then
                    ' tmpBulkSize never grows.
                    If tmpBulkSize <= 0 Then Exit While

                    Dim toDoCmds As List(Of String) = sqlCommands.GetRange(sqlcmdNumber, tmpBulkSize)

                    If Not IsNothing(waitScreenProgress) Then
                        ' Progress is reported before the batch runs, so the shown value is the
                        ' number of commands already committed.
                        waitScreenProgress.updateProgressMinor("Führe Datenbankbefehle aus (jeweils " & bulkSize & " je Transaktion) ..", sqlcmdNumber, sqlCommands.Count)
                    End If

                    ' Numbers are zero-padded to the digit count of the total. For 7000 commands
                    ' the format is "D4", giving "Starting bulk 0000 - 3000 of 7000" for the first
                    ' batch.
                    LogManager.logDebug(
                        "SQL Bulk-Update: Starting bulk " _
                        & sqlcmdNumber.ToString("D" & sqlCommands.Count.ToString.Length) & " - " _
                        & (sqlcmdNumber + tmpBulkSize).ToString("D" & sqlCommands.Count.ToString.Length) & " of " _
                        & sqlCommands.Count.ToString("D" & sqlCommands.Count.ToString.Length), True, Nothing)

                    If logSQLQueries Then LogManager.logDebug(String.Join(";", toDoCmds), True, Nothing)

                    Dim command As New SqlCommand
                    command.Connection = connection
                    command.Transaction = sqlSQLTransaction
                    ' Each batch gets 300 seconds, since one command text here may hold thousands
                    ' of statements.
                    command.CommandTimeout = 300
                    command.CommandText = String.Join(";", toDoCmds)
                    ' For a multi-statement batch, ExecuteNonQuery returns the summed rows
                    ' affected by its statements.
                    Dim changed As Integer = command.ExecuteNonQuery()
                    totalChanged += changed
                    affected += 1

                    ' The counter advances before Commit. A failure inside Commit therefore leaves
                    ' sqlcmdNumber pointing past the failed batch.
                    sqlcmdNumber += tmpBulkSize
                    sqlSQLTransaction.Commit()
                End While

                Dim time As TimeSpan = Date.Now.Subtract(started)
                ' Minutes and Seconds are components, not totals: a run of 1 h 2 min 5 s is logged
                ' as "2 Min., 5 Sec.".
                LogManager.logDebug("Bulk SQL ran from " & started.ToString & " to " & Date.Now.ToString & " (" & time.Minutes & " Min., " & time.Seconds & " Sec.)", True, Nothing)
                Return True

            Catch ex As Exception
                ' sqlcmdNumber is the first statement of the failing batch when execution fails.
                ' If Commit fails on the last batch it equals Count, so the last statement is
                ' logged instead to stay in range.
                LogManager.logError(ex, "Fehler beim Schreiben in die Datenbank. Bulk-SQL-Query: " &
                                    If(sqlcmdNumber >= sqlCommands.Count, sqlCommands.Last, sqlCommands(sqlcmdNumber)), True, False)

                If Not IsNothing(sqlSQLTransaction) AndAlso Not IsNothing(sqlSQLTransaction.Connection) Then
                    sqlSQLTransaction.Rollback()
                Else
                    LogManager.logError(Nothing, "Database connection lost, cannot rollback.", True, False)
                End If
                Dim time As TimeSpan = Date.Now.Subtract(started)
                LogManager.logDebug("Bulk SQL ran from " & started.ToString & " to " & Date.Now.ToString & " (" & time.Minutes & " Min., " & time.Seconds & " Sec.)", True, Nothing)
            Finally
                connection.Close()
            End Try
            Return False
        End SyncLock
    End Function


    ''' <summary>
    ''' Appends "SELECT SCOPE_IDENTITY()" and parses ExecuteScalar, which is the first column of the
    ''' first row of the first result set. A plain SELECT therefore yields its own first value,
    ''' which GetActiveLicenseCount relies on. Returns -1 for an empty connection string, and 0 when
    ''' execution fails or the value does not parse.
    ''' </summary>
    Friend Shared Function ExecuteCommandAndReturnID(ByVal sqlCommand As String, ByVal ConnectionString As String) As Integer
        If String.IsNullOrEmpty(ConnectionString) Then Return -1
        Dim val As Integer = 0

        SyncLock ConnectionLock
            If ConnectionString.StartsWith("Provider") Then
                Dim conn As New OleDbConnection
                Dim sqlCmd As New OleDbCommand
                Dim adapter As New OleDbDataAdapter
                Dim sqlTransaction As OleDbTransaction = Nothing
                Try
                    conn.ConnectionString = ConnectionString
                    sqlCmd.Connection = conn
                    conn.Open()
                    sqlTransaction = conn.BeginTransaction
                    sqlCmd.Transaction = sqlTransaction

                    ' Drops a trailing semicolon to avoid ";;": "INSERT ...;  " is cut at its last
                    ' ";", which also removes the trailing spaces.
                    If sqlCommand.TrimEnd().EndsWith(";") Then sqlCommand = sqlCommand.Remove(sqlCommand.LastIndexOf(";"))

                    sqlCmd.CommandText = sqlCommand & "; SELECT SCOPE_IDENTITY();"
                    ' A DBNull result, such as when no identity was produced in scope, gives an
                    ' empty string, so TryParse fails and val stays 0. No rows at all makes
                    ' ExecuteScalar return Nothing; ToString then throws, which goes to the Catch
                    ' and a rollback.
                    Int32.TryParse(sqlCmd.ExecuteScalar.ToString(), val)

                    sqlTransaction.Commit()

                Catch ex As Exception
                    LogManager.logError(ex, "Fehler beim Schreiben in die Datenbank. ", True, False)
                    Try
                        If Not IsNothing(sqlTransaction) Then sqlTransaction.Rollback()
                    Catch rollbackEx As Exception
                        LogManager.logError(rollbackEx, "Rollback fehlgeschlagen. ", True, False)
                    End Try
                Finally
                    conn.Close()
                End Try

            Else

                Dim connection As New SqlConnection
                Dim sqlCmd As New SqlCommand
                Dim adapter As New SqlDataAdapter
                Dim sqlTransaction As SqlTransaction = Nothing

                Try
                    connection.ConnectionString = ConnectionString
                    sqlCmd.Connection = connection
                    connection.Open()
                    sqlTransaction = connection.BeginTransaction
                    sqlCmd.Transaction = sqlTransaction

                    ' Same trimming as the OLE DB branch, so both providers receive the same
                    ' command text.
                    If sqlCommand.TrimEnd().EndsWith(";") Then sqlCommand = sqlCommand.Remove(sqlCommand.LastIndexOf(";"))

                    sqlCmd.CommandText = sqlCommand & "; SELECT SCOPE_IDENTITY();"
                    Int32.TryParse(sqlCmd.ExecuteScalar.ToString(), val)

                    sqlTransaction.Commit()

                Catch ex As Exception
                    If Not IsNothing(sqlTransaction) AndAlso Not IsNothing(sqlTransaction.Connection) Then
                        sqlTransaction.Rollback()
                    End If
                    LogManager.logError(ex, "Fehler beim Schreiben in die Datenbank. ", True, False)
                Finally
                    connection.Close()
                End Try
            End If

        End SyncLock

        ' val is read after the lock is released. It stays 0 on every failure path in both
        ' branches.
        Return val
    End Function

    ''' <summary>
    ''' Resolves the connection string from the config for RNS and always requests
    ''' MultipleActiveResultSets. Config lookup failures and a missing connection string are logged
    ''' and give Nothing. Query failures are handled in the overload it calls.
    ''' </summary>
    Public Shared Function ExecuteCommandAndReturnSingleTable(ByVal sqlCommand As String, ByVal RNS As String) As DataTable
        ' Thrown before the Try, so an empty RNS reaches the caller instead of being logged.
        If String.IsNullOrEmpty(RNS) Then Throw New Exception("ExecuteCommandAndReturnSingleTable - parameter RNS not set, cannot continue")
        Try
            Dim ConnectionString As String = ConfigManager.getConfig(RNS).IConnectionString
            If String.IsNullOrEmpty(ConnectionString) Then ConnectionString = ConfigManager.getConfig(RNS).IWiWaConnectionString
            If String.IsNullOrEmpty(ConnectionString) Then Throw New Exception("ExecuteCommandAndReturnSingleTable - ConnectionString not found, cannot continue")
            Return ExecuteCommandAndReturnSingleTable(sqlCommand, ConnectionString, True)
        Catch ex As Exception
            LogManager.logError(ex, "Could not retrieve default connectionstring for " & sqlCommand, True, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty connection string or in offline mode. Otherwise it returns the
    ''' DataTable created below even when the query failed, so a failure looks like an empty or
    ''' partly loaded result, not Nothing.
    ''' </summary>
    Friend Shared Function ExecuteCommandAndReturnSingleTable(ByVal sqlCommand As String, ByVal ConnectionString As String, ByVal MultipleActiveResultSets As Boolean, Optional isoLevel As IsolationLevel = IsolationLevel.ReadCommitted) As DataTable
        If String.IsNullOrEmpty(ConnectionString) Then Return Nothing

        ' Offline mode is checked before taking the lock, so a blocked query never waits on other
        ' threads.
        If forceOfflineMode Then
            LogManager.logError(Nothing, "Offline-Mode: Cannot execute query: " & sqlCommand, True, False)
            Return Nothing
        End If


        Dim result As New DataTable
        SyncLock ConnectionLock
            If ConnectionString.StartsWith("Provider") Then
                Dim conn As New OleDbConnection
                Dim sqlCmd As New OleDbCommand
                Dim adapter As New OleDbDataAdapter
                Dim sqlTransaction As OleDbTransaction = Nothing
                Try
                    conn.ConnectionString = ConnectionString
                    sqlCmd.Connection = conn
                    conn.Open()
                    sqlTransaction = conn.BeginTransaction
                    sqlCmd.Transaction = sqlTransaction
                    sqlCmd.CommandText = sqlCommand
                    ' DataTable.Load consumes the whole reader before Commit. For a read, the
                    ' transaction only scopes the query.
                    result.Load(sqlCmd.ExecuteReader)
                    sqlTransaction.Commit()
                Catch ex As Exception
                    LogManager.logError(ex, "An error occured while executing OleDB Command: " & Environment.NewLine & sqlCommand, True, False)
                    Try
                        If Not IsNothing(sqlTransaction) Then sqlTransaction.Rollback()
                    Catch rollbackEx As Exception
                        LogManager.logError(rollbackEx, "Rollback fehlgeschlagen. ", True, False)
                    End Try
                Finally
                    conn.Close()
                End Try

            Else

                Dim connection As New SqlConnection
                Dim sqlCmd As New SqlCommand
                Dim adapter As New SqlDataAdapter
                Dim sqlTransaction As SqlTransaction = Nothing

                Try
                    ' MARS is added only on the SqlClient branch. Appending to a string that
                    ' already ends in ";" gives ";;", which the connection-string parser accepts.
                    connection.ConnectionString = ConnectionString & If(MultipleActiveResultSets, ";MultipleActiveResultSets=true", "")
                    sqlCmd.Connection = connection
                    connection.Open()
                    ' The isolation level is applied only here; the OLE DB branch uses
                    ' BeginTransaction without a level.
                    sqlTransaction = connection.BeginTransaction(isoLevel)
                    sqlCmd.Transaction = sqlTransaction
                    sqlCmd.CommandText = sqlCommand
                    result.Load(sqlCmd.ExecuteReader)
                    sqlTransaction.Commit()

                Catch ex As Exception
                    If Not IsNothing(sqlTransaction) AndAlso Not IsNothing(sqlTransaction.Connection) Then
                        sqlTransaction.Rollback()
                    End If
                    LogManager.logError(ex, "An error occured while executing SQL Command: " & Environment.NewLine & sqlCommand, True, False)
                Finally
                    connection.Close()
                End Try
            End If
        End SyncLock

        Return result
    End Function

    ''' <summary>
    ''' Builds a T-SQL literal. Nothing, DBNull, an empty string or a Char equal to vbNullChar give
    ''' NULL. Other values are converted to text and quoted, so the number 5 becomes '5'.
    ''' </summary>
    Public Shared Function GetTextNullString(ByVal item As Object) As String
        If IsNothing(item) OrElse IsDBNull(item) OrElse String.IsNullOrEmpty(item) OrElse (TypeOf item Is Char AndAlso item = vbNullChar) Then Return "NULL"
        ' Quotes are doubled first and CRLF is replaced second, so the quotes added by the
        ' replacement are not doubled. "it's" becomes 'it''s', and "a" & vbCrLf & "b" becomes 'a'
        ' + CHAR(13) + CHAR(10) + 'b'. A lone LF or CR is left unchanged.
        Return "'" & item.ToString.Replace("'", "''").Replace(vbCrLf, "' + CHAR(13) + CHAR(10) + '") & "'"
    End Function

    Public Shared Sub LogOffFromDB()
        Try
            Dim WindowsUserName As String = Environment.UserName
            Dim ConnectionString = BrisaTecConfig.WiWaConnectionString
            ' The quote in the user name is doubled to keep it inside the literal.
            ' ExecuteSQLCommand's False result is ignored because it has already logged the
            ' failure. This uses the config's fixed connection string, not an RNS lookup.
            DataBaseManager.ExecuteSQLCommand("UPDATE [dbo].Users SET LogOffTime = CURRENT_TIMESTAMP WHERE WindowsUserName = '" & WindowsUserName.Replace("'", "''") & "'", ConnectionString)
        Catch ex As Exception
            LogManager.logError(ex, "Could not log Off from Database.", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Uses SqlConnectionStringBuilder to get the database name and passes it to the table-valued
    ''' function, excluding listed accounts. Returns -1 for an empty string or a malformed
    ''' connection string. A failed query gives 0, because that is what ExecuteCommandAndReturnID
    ''' returns.
    ''' </summary>
    Public Shared Function GetActiveLicenseCount(ByVal connectionString As String) As Integer
        'Legacy code, should not be used anymore since new Licensecheck
        Try
            If String.IsNullOrEmpty(connectionString) Then Return -1
            Dim builder As New SqlConnectionStringBuilder
            builder.ConnectionString = connectionString
            Return ExecuteCommandAndReturnID("SELECT COUNT(*) FROM [dbo].UsedLicenses('" & builder.InitialCatalog.Replace("'", "''") & "') WHERE nt_user_name NOT IN ('velnevia', 'admin', 'administrator') ", connectionString)
        Catch ex As Exception
            LogManager.logError(ex, "Cannot determine licenseusage.", True, False)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Reads current license info and ensures activation of the pc
    ''' </summary>
    Public Shared Function GetLicense() As RBLicense.LicenseInfo
        Try
            ' Only a successfully read license is cached. Every path that returns Nothing leaves
            ' _currentLicense unset, so later calls repeat the whole check, including prompts.
            If Not IsNothing(_currentLicense) Then Return _currentLicense

            If String.IsNullOrEmpty(SystemOptionsManager.LicenseKey) Then
                ' The shared flag is never reset here, so only the first call in a process shows
                ' the box; later calls only log.
                If Not missingLicenceMessagePrompted Then
                    MessageBox.Show("Keine Lizenz vorhanden. Bitte stellen Sie zuerst eine Lizenz zur Verfügung.", "Lizenz kann nicht gelesen werden.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    missingLicenceMessagePrompted = True
                End If
                LogManager.logError(Nothing, "No License found.", True, False)
                Return Nothing
            End If

            ' compinfo supplies the computer GUID that the activation key is decrypted with, so
            ' nothing can be read without it.
            If Not IsNothing(compinfo) Then
                '1.1.2 Verify activation
                If String.IsNullOrEmpty(BrisaTecConfig.LicenseDecryptionKey) OrElse BrisaTecConfig.LicenseDecryptionKey = "null" Then
                    'try to activate
                    If Not ActivateComputer() Then
                        ' Failed activation has already been logged in ActivateComputer, so this
                        ' only stops the check.
                        doNotCheckLicenseAgain = True
                        Return Nothing
                    End If
                End If
                ' Checked again because a successful ActivateComputer has just stored a key. The
                ' literal "null" is treated like an empty value in both checks.
                If Not String.IsNullOrEmpty(BrisaTecConfig.LicenseDecryptionKey) AndAlso BrisaTecConfig.LicenseDecryptionKey <> "null" Then
                    ' The stored key is Base64-decoded and decrypted with key material generated
                    ' from this computer's GUID. Invalid Base64 throws FormatException, which the
                    ' outer Catch logs and turns into Nothing.
                    Dim seriaKey = RBLicense.AESEncryption.decryptString(Convert.FromBase64String(BrisaTecConfig.LicenseDecryptionKey), RBLicense.AESEncryption.GenerateKeys(compinfo.computerGUID))
                    If String.IsNullOrEmpty(seriaKey) Then
                        LogManager.logError(New Exception("License decryption Key cannot be read."), "Activation not valid for this computer.", True, False)
                        ' Both answers end the process with exit code 1. Only Yes first clears the
                        ' stored activation key and saves the config, so the next start activates
                        ' again.
                        If MessageBox.Show("Die Aktivierung ist für diesen PC nicht mehr gültig. Möchten Sie die Aktivierungsinformationen löschen, um bei einem Neustart die Aktivierung erneut zu versuchen?", "Aktivierung ungülig", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                            BrisaTecConfig.LicenseDecryptionKey = ""
                            If ConfigManager.saveConfig(GetType(BrisaTecConfig)) Then
                                LogManager.logDebug("Activation Key deleted.", True, Nothing)
                            End If
                            Environment.Exit(1)
                        Else
                            Environment.Exit(1)
                        End If
                        doNotCheckLicenseAgain = True
                        Return Nothing
                    Else
                        ' A key that fails to deserialize is only logged and is still passed on;
                        ' the license check below then decides whether the activation is accepted.
                        Dim decryptionKey As RBLicense.SymmetricKey = RBLicense.Serialisation.deSerialiseFromXMLString(seriaKey, GetType(RBLicense.SymmetricKey))
                        If IsNothing(decryptionKey) Then LogManager.logError(New Exception("Decryption Key has invalid format."), "Deserialisation of Decryptionkey failed.", True, False)
                        Dim licenseInfo = RBLicense.LicenseInfo.getLicenseObjectFromKey(SystemOptionsManager.LicenseKey, decryptionKey)
                        If IsNothing(licenseInfo) Then
                            LogManager.logError(New Exception("Decryption Key for license is empty."), "Activation not valid for this license.", True, False)
                            ' Same choice as for a foreign computer: exit code 1 either way, and
                            ' Yes clears the stored activation key first.
                            If MessageBox.Show("Die Aktivierung ist für diese Lizenz nicht gültig. Möchten Sie die Aktivierungsinformationen löschen, um bei einem Neustart die Aktivierung erneut zu versuchen?", "Aktivierung ungülig", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                                BrisaTecConfig.LicenseDecryptionKey = ""
                                If ConfigManager.saveConfig(GetType(BrisaTecConfig)) Then
                                    LogManager.logDebug("Activation Key deleted.", True, Nothing)
                                End If
                                Environment.Exit(1)
                            Else
                                Environment.Exit(1)
                            End If
                        End If
                        ' Cached so that later calls skip decryption and any prompts.
                        _currentLicense = licenseInfo
                        Return licenseInfo
                    End If
                Else
                    ' Reached when no usable activation key exists even after the activation step,
                    ' for example when the stored value is "null".
                    LogManager.logError(New Exception("License decryption Key empty"), "License cannot be read.", True, False)
                    doNotCheckLicenseAgain = True
                    Return Nothing
                End If

            Else
                ' Without computer information no activation can be tried, so the check stops
                ' here.
                LogManager.logError(New Exception("Computer information empty"), "Computerinfo not generated.", True, False)
                doNotCheckLicenseAgain = True
                Return Nothing
            End If
        Catch ex As Exception
            LogManager.logError(ex, "License was not decrypted.", True, False)
            doNotCheckLicenseAgain = True
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Sends the computer info to the license library's activation call and stores the returned
    ''' encrypted key in the config. An empty reply returns False and leaves the config unchanged.
    ''' </summary>
    Private Shared Function ActivateComputer() As Boolean
        Try
            '1.1.2.1 activation process - pass computer info to activation-webservice and update registry-value
            Dim encryptedActivationKey = RBLicense.ActivateLicense.activateComputer(compinfo)
            '1.1.2.2 only if encrypted Activation Information are received: update registry
            If String.IsNullOrEmpty(encryptedActivationKey) Then
                LogManager.logError(New Exception("Activation failed."), "Activation returned empty activation key.", True, False)
                Return False
            Else
                '1.1.2.2 only if encrypted Activation Information are received: update config-Registry
                BrisaTecConfig.LicenseDecryptionKey = encryptedActivationKey
                ' Returns whether the config was saved. The key is already set in memory before
                ' saving, but GetLicense stops when this returns False.
                Return ConfigManager.saveConfig(GetType(BrisaTecConfig))
            End If
        Catch ex As RBLicense.ActivationException
            ' Activation errors from the license library are logged at fatal level with their own
            ' log text. Any other exception is logged as an ordinary error.
            LogManager.logFatalError(ex, "Computer konnte nicht aktiviert werden: " & ex.logError, True)
            Return False
        Catch ex As Exception
            LogManager.logError(ex, "Error activating computer.", True, False)
            Return False
        End Try
    End Function


End Class
End Namespace
