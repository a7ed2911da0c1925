' Tracks which database connection strings are reachable, keeps per-namespace XML copies of the
' datasets for offline use, and drives periodic data refreshes. FillDictionaries finds the DB
' classes by reflection and registers each one under its RootNameSpace, creating an unstarted
' refresh timer where an interval is set; SetTimer later attaches the handler and starts that
' timer. IsDataBaseOnline probes an OLE DB or SQL Server connection and raises
' connectionStringOnline or connectionStringOffline. SetOnlineMode and SetOfflineMode handle those
' events by moving the string between the online and offline lists and by starting or stopping
' tmeRetry and tmeTestIfStillOnline, whose tick methods probe their list again. forceOfflineMode
' stops probing and refreshing, while XMLtoDataSet and DataSetToXML load and save the XML data and
' schema files.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Timers
Imports System.Windows
Imports BrisaTec.Configs
Imports BrisaTec.DBs
Imports System.Data.OleDb

Namespace DBs
Partial Public Class DataBaseManager

#Region "Fields"

#End Region

#Region "Events"

#End Region

    ''' <summary>
    ''' Empty instance constructor; the shared dictionaries are filled by FillDictionaries.
    ''' </summary>
    Public Sub New()
    End Sub

#Region "Helper methods"

    ''' <summary>
    ''' Read all DataBase Classes at Namespace BrisaTec.DBs and add them to DBDictionary
    ''' </summary>
    Private Shared Sub FillDictionaries()
        ' Any exception thrown in the loop is caught here and logged as fatal, so the classes that
        ' follow the failing one are not registered.
        Try
            ' The query is lazy, so Count and ToList below each enumerate the assembly's types
            ' again.
            Dim ListOfDB = (From ClassTypes As Type In
                               System.Reflection.Assembly.GetExecutingAssembly().GetTypes()
                            Where ClassTypes.IsClass _
                           And ClassTypes.Namespace = "BrisaTec.DBs" _
                           And ClassTypes.Name.EndsWith("DB") _
                           And ClassTypes.Name <> "BaseClassDB"
                            Select ClassTypes)

            If ListOfDB.Count = 0 Then Throw New Exception("DB Classes haven't been found in Namespace DorraRelDBs (must end with 'DB')")

            For Each ClassDB In ListOfDB.ToList
                ' The dictionary is created on the first class that is found, so an existing
                ' dictionary keeps its entries when the method runs again.
                If IsNothing(DBDictionary) Then DBDictionary = New Dictionary(Of String, Object)
                ' Each class needs a public parameterless constructor, or CreateInstance throws
                ' into the outer catch.
                Dim ClassObject = Activator.CreateInstance(ClassDB)
                ' The instance's RootNameSpace value is the key shared by DBDictionary,
                ' DBStateDictionary and refreshTimers; if the property is missing, GetProperty
                ' returns Nothing and the call throws.
                Dim RootNameSpace As String = ClassDB.GetProperty("RootNameSpace").GetValue(ClassObject)
                ' A second class with the same RootNameSpace is skipped completely: it gets no
                ' state entry and no timer.
                If DBDictionary.ContainsKey(RootNameSpace) = False Then
                    DBDictionary.Add(RootNameSpace, ClassObject)
                    'Verhindert, dass die Prüfung der sets und deletes abgebrochen wird wegen falscher Reihenfolge
                    'sonst komm eine Fehlermeldung "Constraint kann nicht aktiviert werden"
                    DBDictionary(RootNameSpace).dsData.EnforceConstraints = False
                    ' The state entry starts with every flag False and is added only when absent,
                    ' so a state that is already present survives repeated calls.
                    If IsNothing(DBStateDictionary) Then
                        DBStateDictionary = New Dictionary(Of String, DBStates)
                        DBStateDictionary.Add(RootNameSpace, New DBStates With {
                            .isDBInitialised = False,
                        .isInitInProgress = False,
                        .isLicenseFree = False})
                    ElseIf DBStateDictionary.ContainsKey(RootNameSpace) = False Then
                        DBStateDictionary.Add(RootNameSpace, New DBStates With {
                            .isDBInitialised = False,
                        .isInitInProgress = False,
                        .isLicenseFree = False})
                    End If


                    Try
                        ' The Type object is passed as the target, which is ignored only for a
                        ' Shared property; a missing property gives 0, which means no timer.
                        Dim refreshInterval As Double = If(Not IsNothing(ClassDB.GetProperty("refreshInterval")), ClassDB.GetProperty("refreshInterval").GetValue(ClassDB), 0)
                        If Not IsNothing(refreshInterval) AndAlso refreshInterval > 0 Then
                            ' The interval is in seconds and is turned into milliseconds, for
                            ' example 30 becomes 30000. The timer is neither started nor given a
                            ' handler here; SetTimer does both.
                            refreshTimers.Add(RootNameSpace, New Timers.Timer(refreshInterval * 1000)) 'Timespan in sekunden
                        End If
                    Catch ex As Exception
                        ' A timer failure is only logged, so the class stays registered without a
                        ' refresh timer.
                        LogManager.logError(ex, "Failed adding refresh timer", True, False)
                    End Try

                End If
            Next
        Catch ex As Exception
            LogManager.logFatalError(ex, "Fehler beim Laden der Datenbanken. ", True)
        End Try

    End Sub

    ''' <summary>
    ''' Starts checking for connection-string online.
    ''' </summary>
    Private Sub SetOfflineMode(connectionString As String) Handles Me.connectionStringOffline
        'Start retry timer
        If tmeRetry.Enabled = False Then
            ' 300000 ms is five minutes; the interval is set only when the timer is not running,
            ' so a countdown already in progress is not restarted.
            tmeRetry.Interval = 300000
            tmeRetry.Start()
        End If

        ' Together with the removal below, this keeps the string in exactly one of the two lists.
        If offlineConnectionStrings.Contains(connectionString) = False Then
            offlineConnectionStrings.Add(connectionString)
        End If

        If onlineConnectionStrings.Contains(connectionString) Then
            onlineConnectionStrings.Remove(connectionString)
        End If

        ' With nothing left online there is nothing for the keep-alive check to test. Handlers of
        ' allOffline still see the previous _isAllOnline value, because the flag is set after the
        ' event.
        If onlineConnectionStrings.Count = 0 Then
            tmeTestIfStillOnline.Stop()
            RaiseEvent allOffline()
            _isAllOnline = False
        End If
    End Sub

    ''' <summary>
    ''' Called when a connectionString has switched to "online".
    ''' </summary>
    Private Sub SetOnlineMode(ConnectionString As String) Handles Me.connectionStringOnline

        'If this is the first connectionString that goes online, start the periodic check if we remained online
        If tmeTestIfStillOnline.Enabled = False Then
            ' 60000 ms, one check per minute.
            tmeTestIfStillOnline.Interval = 60000
            tmeTestIfStillOnline.Start()
        End If

        If onlineConnectionStrings.Contains(ConnectionString) = False Then
            onlineConnectionStrings.Add(ConnectionString)
        End If

        If offlineConnectionStrings.Contains(ConnectionString) Then
            offlineConnectionStrings.Remove(ConnectionString)
        End If

        ' The state counts as all online only when the offline list is empty. For example, with
        ' one string online and one offline, _isAllOnline is False and tmeRetry keeps running.
        If offlineConnectionStrings.Count = 0 Then
            tmeRetry.Stop()
            RaiseEvent allOnline()
            _isAllOnline = True
        Else
            _isAllOnline = False
        End If
    End Sub

    ''' <summary>
    ''' Shared Elapsed handler for every namespace refresh timer; it finds the namespace that
    ''' belongs to the sender and reloads that namespace's data.
    ''' </summary>
    Private Shared Sub RefreshTimer_Elapsed(sender As Object, e As EventArgs)
        Try
            Dim tme = DirectCast(sender, Timers.Timer)
            ' The timer is stopped so a slow refresh cannot overlap the next Elapsed;
            ' forceOfflineMode leaves it stopped.
            tme.Stop()
            If forceOfflineMode Then Return
            ' If no timer in the dictionary matches the sender, RootNameSpace stays an empty
            ' string and is passed on as it is.
            Dim RootNameSpace = ""
            If Not IsNothing(refreshTimers) AndAlso refreshTimers.Count > 0 Then
                For n = 0 To refreshTimers.Count - 1
                    ' Reverse lookup by position; the Keys and Values of a dictionary come in
                    ' matching order.
                    If refreshTimers.Values(n).Equals(tme) Then RootNameSpace = refreshTimers.Keys(n)
                Next
            End If
            ' The timer restarts only after the refresh has finished, so each interval is counted
            ' from the end of the previous refresh.
            RefreshDataSet(RootNameSpace, GetRefreshedData(RootNameSpace, False))
            tme.Start()
        Catch ex As Exception
            ' On failure the error is logged and the timer restarted, unless offline mode is
            ' forced, so one failed refresh does not end the refreshes.
            LogManager.logError(ex, sender.ToString, True, False)
            Dim failedTimer = TryCast(sender, Timers.Timer)
            If Not IsNothing(failedTimer) AndAlso Not forceOfflineMode Then failedTimer.Start()
        End Try

    End Sub

#End Region

#Region "Connection and  Time"


    ''' <summary>
    ''' Check if DB is reachable - returns true if reached or connected, false in case of faliure
    ''' </summary>
    ''' <param name="ConnectionString"></param>
    Public Shared Function IsDataBaseOnline(ConnectionString As String) As Boolean

        ' Forced offline returns False without raising an event, so the lists and timers stay as
        ' they are.
        If forceOfflineMode Then
            Return False
        End If

        Try

            Dim isDBStillReachable As Boolean


            'Lokale Datenbank, MS Access, DateTime.now checken
            If ConnectionString.StartsWith("Provider") Then
                Dim cnn As New System.Data.OleDb.OleDbConnection
                Dim cmd As New System.Data.OleDb.OleDbCommand

                If cnn.State = ConnectionState.Open Then
                    RaiseEvent connectionStringOnline(ConnectionString)
                    Return True
                Else
                    cnn.ConnectionString = ConnectionString
                    cmd.Connection = cnn
                    ' Reads the current date through the Access system table MSysObjects, which
                    ' needs read permission on that table; otherwise the catch at the end logs a
                    ' specific hint.
                    cmd.CommandText = "SELECT TOP 1 Date() FROM MSysObjects"
                    cnn.Open()
                End If

                Try
                Dim rdr As OleDbDataReader = cmd.ExecuteReader()
                rdr.Read()

                ' A non-null date counts as online. The Finally closes the connection again, which
                ' also covers a throw from ExecuteReader or Read.
                If Not IsDBNull(rdr.GetValue(0)) Then
                    cnn.Close()
                    RaiseEvent connectionStringOnline(ConnectionString)
                    Return True
                Else
                    cnn.Close()
                    RaiseEvent connectionStringOffline(ConnectionString)
                    Return False
                End If
                Finally
                    cnn.Close()
                End Try
            End If


            'Create a new SqlConnection object.
            '-----------------------------------
            Dim Connection As New System.Data.SqlClient.SqlConnection
            Dim Command As System.Data.SqlClient.SqlCommand
            Dim DataReader As System.Data.SqlClient.SqlDataReader


            If Connection.State <> ConnectionState.Open Then

                'Create an empty SqlCommand object.
                '-----------------------------------
                Command = New System.Data.SqlClient.SqlCommand

                Connection.ConnectionString = ConnectionString
                ' Appends a five-second connection timeout unless the string already ends with
                ' that exact text, so a probe of an unreachable server fails quickly.
                If Not Connection.ConnectionString.EndsWith(";Connection Timeout=5") Then
                    Connection.ConnectionString &= ";Connection Timeout=5"
                End If
                Command.Connection = Connection

                ' DATEDIFF gives the seconds from the local clock to the server's GETDATE(). For
                ' example, local 12:00:00 and server 12:01:30 give 90, which is logged as more
                ' than 60 seconds apart.
                Command.CommandText = "SELECT  DATEDIFF(SECOND, '" & Now.ToString("yyyy-MM-ddTHH:mm:ss.fff") & "',GETDATE())"

                'Open the connection.
                '---------------------
                Connection.Open()

                Try
                'Execute the SELECT query.
                '--------------------------
                DataReader = Command.ExecuteReader

                DataReader.Read()

                If Not IsDBNull(DataReader.GetValue(0)) Then
                    ' A clock difference is only logged; the database still counts as reachable.
                    If Math.Abs(DataReader.GetValue(0)) > 60 Then
                        LogManager.logError(Nothing, "Local and servertime are more than 60 seconds apart. (" & DataReader.GetValue(0) & ")", True, False)
                    End If

                    Connection.Close()
                    RaiseEvent connectionStringOnline(ConnectionString)

                    isDBStillReachable = True
                Else
                    Connection.Close()

                    RaiseEvent connectionStringOffline(ConnectionString)

                    isDBStillReachable = False
                End If
                Finally
                    Connection.Close()
                End Try
            Else
                RaiseEvent connectionStringOnline(ConnectionString)

                isDBStillReachable = True
            End If

            Return isDBStillReachable

        Catch ex As Exception
            ' The match is on exact German message text, so the hint appears only when the
            ' provider reports the error with that wording.
            If ex.Message.Contains("Keine Leseberechtigung auf 'MSysObjects'.") Then
                LogManager.logError(ex, "Bitte ändern Sie die MDB Datei, um Lesezugriff auf MsysObjects zu ermöglichen!", True, True)
            Else
                LogManager.logError(ex, "Exception in checking isDatabaseOnline.", True, False)
            End If


            ' Any exception, including a failed Open or the five-second timeout, marks the string
            ' offline.
            RaiseEvent connectionStringOffline(ConnectionString)

            Return False
        End Try

    End Function

#End Region


#Region "Time control / Connection"

    ''' <summary>
    ''' This timer checks once every minute, if at least one of the connection strings is online.
    ''' </summary>
    Private Shared Sub TmeTestIfStillOnline_Tick()
        ' The timer is stopped for the whole pass, so a slow probe cannot let ticks overlap.
        tmeTestIfStillOnline.Stop()
        Try
            ' A probe that fails raises connectionStringOffline, which removes the string from
            ' this list while it is being enumerated; the enumerator then throws
            ' InvalidOperationException.
            For Each connectionString In onlineConnectionStrings
                IsDataBaseOnline(connectionString)
            Next
        Catch ex As InvalidOperationException
            ' The whole pass starts again from the beginning, skipping strings that have already
            ' moved out. The recursion ends once a pass completes with no change to the list.
            TmeTestIfStillOnline_Tick()
        End Try


        ' Restarts the one-minute interval after the pass.
        tmeTestIfStillOnline.Start()
    End Sub

    ''' <summary>
    ''' This timer retries to reconnect every X minutes for every OFFLINE Conection String
    ''' </summary>
    Private Shared Sub TmeRetry_Tick()
        ' Stopped during the pass, as in the online check.
        tmeRetry.Stop()

        Try
            ' A probe that succeeds removes its string from offlineConnectionStrings during
            ' enumeration, which leads to the catch below.
            For Each connectionString In offlineConnectionStrings
                IsDataBaseOnline(connectionString)
            Next
        Catch ex As InvalidOperationException
            ' Restarts the pass over the strings that are still offline.
            TmeRetry_Tick()
        End Try

        tmeRetry.Start()
    End Sub

    ''' <summary>
    ''' Sets the Timer for a Refresher of Dataset of the given Dataslice per XmL File or Database
    ''' </summary>
    ''' <param name="RootNameSpace"></param>
    Private Shared Sub SetTimer(RootNameSpace As String)

        ' Under forced offline no refresh timer is ever started.
        If forceOfflineMode Then Return

        If Not IsNothing(refreshTimers) AndAlso refreshTimers.ContainsKey(RootNameSpace) Then
            AddHandler refreshTimers(RootNameSpace).Elapsed, AddressOf RefreshTimer_Elapsed
            With refreshTimers(RootNameSpace)
                ' AutoReset is True, but RefreshTimer_Elapsed stops and restarts the timer itself
                ' on each run.
                .AutoReset = True
                .Start()
            End With
        Else
            ' A missing timer is reported only when debug logging is on.
            If _logDebug Then LogManager.logDebug("Could not start refresh-timer of namespace: " & RootNameSpace & ". Timer was not found", True, Nothing)
        End If
    End Sub


#End Region

#Region "File save and load"

    ''' <summary>
    ''' Check if certain data (RootNamespace) is available locally. If connection yes, else no.
    ''' </summary>
    ''' <param name="RootNameSpace">Name of the Data to check</param>
    ''' <returns>
    ''' <param True=>There is data available locally</param>
    ''' <param False=>No valid data available</param>
    ''' </returns>
    Public Shared Function offlineDataAvailable(RootNameSpace As String) As Boolean
        ' Only checks that the file exists; its content is not validated.
        Dim dataBasePath = GetDBFilePath(RootNameSpace)
        If File.Exists(dataBasePath) Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Usercontrol to query enabling of offlineMode
    ''' </summary>
    Public Shared Function offerOfflineMode() As Boolean
        ' When offline mode is already forced the dialog is skipped. The dialog title shows the
        ' data file's last write time.
        Dim dataBasePath = GetDBFilePath(BrisaTecConfig.RootNameSpace)
        ' Only Yes proceeds; No and Cancel return False without changing forceOfflineMode.
        If forceOfflineMode OrElse MessageBoxResult.Yes = MessageBox.Show("Im Offline-Modus starten?", "Offline-Daten vom " & File.GetLastWriteTime(dataBasePath).ToString("dd.MM.yyyy HH:mm") & " verfügbar", MessageBoxButton.YesNoCancel) Then
            ' Set before loading, so that XMLtoDataSet takes its all-tables branch.
            forceOfflineMode = True
            ' An empty srcTable loads no single table; the forced-offline branch copies every
            ' missing table instead.
            If XMLtoDataSet("", BrisaTecConfig.RootNameSpace) Then Return True
        End If
        Return False
    End Function

#Region "DataSet and XML"

    ''' <summary>
    ''' Read XmlFile into targetDataset
    ''' </summary>
    ''' <param name="RootNameSpace"></param>
    ''' <param name="targetDataSet"></param>
    ''' <param name="dataBasePath"></param>
    Private Shared Sub XMLtoDataSet(RootNameSpace As String, ByRef targetDataSet As DataSet, dataBasePath As String)
        ' ReadXml with ReadSchema reads into the given dataset. A missing file leaves it unchanged
        ' and is not reported.
        Try
            'Read XmL into Table
            If File.Exists(dataBasePath) Then targetDataSet.ReadXml(dataBasePath, System.Data.XmlReadMode.ReadSchema)
        Catch ex As Exception
            LogManager.logFatalError(ex, "Konnte offlineDatenbank für auszuführende Aktionen nicht laden. ", True)
        End Try
    End Sub

    ''' <summary>
    ''' Initially read ALL XmlFiles into Dataset Without mailaddress and password
    ''' </summary>
    ''' <exception cref="Exception"></exception>
    ''' <param name="srcTable"></param>
    ''' <param name="RootNameSpace"></param>
    Private Shared Function XMLtoDataSet(srcTable As String, RootNameSpace As String) As Boolean
        Try

            ' Forced online mode turns off every local load and returns False.
            If forceOnlineMode Then Return False
            Dim dataBasePath = GetDBFilePath(RootNameSpace)
            If File.Exists(dataBasePath) Then

                'Check if Files at the path have been modified since reading them, return immediately if not
                If offlineDatasetTimestamps.ContainsKey(RootNameSpace) Then
                    ' An unchanged file returns False, just like a missing one. The timestamp is
                    ' recorded only in the forced-offline branch, so the other paths never skip a
                    ' read.
                    If offlineDatasetTimestamps(RootNameSpace) = File.GetLastWriteTime(dataBasePath) Then
                        Return False
                    End If
                End If

                'Aquire exclusive read lock
                SyncLock OfflineDataReadLock
                    Dim NewDS As New DataSet
                    LogManager.logDebug("Reading table(s) " & srcTable & " from XML to dataset: " & dataBasePath & " for RNS: " & RootNameSpace & " File Timestamp: " & File.GetLastWriteTime(dataBasePath), True, Nothing)
                    'Read complete table schema information.
                    NewDS.ReadXmlSchema(GetSchemaFilePath(RootNameSpace))
                    NewDS.ReadXml(dataBasePath)

                    If Not IsNothing(NewDS) Then
                        ' Tables are merged only in forced offline and only when the live dataset
                        ' has fewer tables than the file. Tables already present are kept; missing
                        ' ones are added as copies, because a DataTable can belong to only one
                        ' DataSet.
                        If forceOfflineMode AndAlso DBDictionary(RootNameSpace).dsData.Tables.count < NewDS.Tables.Count Then
                            LogManager.logDebug("Reading all " & NewDS.Tables.Count & " XML Tables into dataset for RNS:  " & RootNameSpace, True, Nothing)
                            For Each xmlDataTable As DataTable In NewDS.Tables
                                If Not DBDictionary(RootNameSpace).dsData.Tables.Contains(xmlDataTable.TableName) Then
                                    DBDictionary(RootNameSpace).dsData.Tables.Add(NewDS.Tables(xmlDataTable.TableName).Copy)
                                End If
                            Next

                            'Update timestamp of combined read dataset (offline)
                            If Not offlineDatasetTimestamps.ContainsKey(RootNameSpace) Then
                                offlineDatasetTimestamps.Add(RootNameSpace, File.GetLastWriteTime(dataBasePath))
                            Else
                                offlineDatasetTimestamps(RootNameSpace) = File.GetLastWriteTime(dataBasePath)
                            End If
                            LogManager.logDebug("Finished reading all " & NewDS.Tables.Count & " XML Tables into dataset for RNS:  " & RootNameSpace, True, Nothing)
                        End If

                        ' A named table is replaced only if the file contains it; otherwise the
                        ' live dataset is left alone for that table.
                        If Not String.IsNullOrEmpty(srcTable) AndAlso NewDS.Tables.Contains(srcTable) Then

                            ' This branch runs when the live dataset already has the table: the
                            ' old table is removed and replaced by a copy. The ElseIf handles the
                            ' case where the table is absent and only adds the copy.
                            If Not (Not IsNothing(DBDictionary(RootNameSpace).dsData) AndAlso Not DBDictionary(RootNameSpace).dsData.Tables.Contains(srcTable)) Then
                                DBDictionary(RootNameSpace).dsData.Tables.Remove(srcTable)
                                DBDictionary(RootNameSpace).dsData.Tables.Add(NewDS.Tables(srcTable).Copy)
                            ElseIf Not (Not IsNothing(DBDictionary(RootNameSpace).dsData) AndAlso DBDictionary(RootNameSpace).dsData.Tables.Contains(srcTable)) Then
                                DBDictionary(RootNameSpace).dsData.Tables.Add(NewDS.Tables(srcTable).Copy)
                            End If
                        End If
                    End If
                End SyncLock
                ' True whenever the file existed and the locked section finished, even if srcTable
                ' was not in the file.
                Return True
            End If

        Catch ex As Exception
            LogManager.logFatalError(ex, "Konnte lokale Datenbank nicht laden. ", True)
        End Try
        Return False
    End Function

#End Region


#Region "DataSet to XML"

    ''' <summary>
    ''' Writes the Dataset to an XML File
    ''' </summary>
    ''' <param name="dataSet"></param>
    ''' <param name="RootNameSpace"></param>
    ''' <param name="dataBasePath"></param>
    Private Shared Function DataSetToXML(dataSet As DataSet, RootNameSpace As String, dataBasePath As String) As Boolean
        ' Writes only when the offline-mode option is enabled; otherwise it returns False without
        ' logging.
        If SystemOptionsManager.OfflineModeEnabled Then
            If Not String.IsNullOrEmpty(dataBasePath) Then
                Try
                    If Not Directory.Exists(LOCALDB_PATH) Then Directory.CreateDirectory(LOCALDB_PATH)
                    ' WriteSchema embeds the schema in the data file, so the three-argument
                    ' XMLtoDataSet can read it back with ReadSchema.
                    dataSet.WriteXml(dataBasePath, System.Data.XmlWriteMode.WriteSchema)
                    Return True
                Catch ex As System.Data.ConstraintException
                    LogManager.logFatalError(Nothing, "Konnte Offline-Datenbank für auszuführende Aktionen nicht speichern, da das Datenformat nicht valide ist: ", True)
                End Try
            Else
                LogManager.logError(Nothing, "Konnte Offline-Datenbank für auszuführende Aktionen nicht speichern, da der Pfad zur XML-Datei nicht gesetzt ist.", True, False)
            End If

        End If
        Return False
    End Function


    ''' <summary>
    ''' Writes the Dataset to a XML FileCall
    ''' </summary>
    ''' <param name="dataSet"></param>
    ''' <param name="RootNameSpace"></param>
    Private Shared Sub DataSetToXML(dataSet As DataSet, RootNameSpace As String)
        ' Schema and data are written to separate files, matching the two-argument XMLtoDataSet,
        ' which reads the schema file and then the data.
        Dim dataBasePath = GetDBFilePath(RootNameSpace)
        If Not String.IsNullOrEmpty(dataBasePath) Then
            Try
                If Not Directory.Exists(Path.GetDirectoryName(dataBasePath)) Then Directory.CreateDirectory(Path.GetDirectoryName(dataBasePath))
                'Write complete table schema information.
                dataSet.WriteXmlSchema(GetSchemaFilePath(RootNameSpace))
                dataSet.WriteXml(dataBasePath)
            Catch ex As System.Data.ConstraintException
                LogManager.logFatalError(Nothing, "Konnte nicht speichern, da das Datenformat nicht valide ist: ", True)
            End Try
        Else
            LogManager.logFatalError(Nothing, "Konnte nicht speichern, da der Pfad zur XML-Datei nicht gesetzt ist.", True)
        End If
    End Sub

#End Region

#End Region

End Class
End Namespace
