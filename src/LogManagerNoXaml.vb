Imports System.IO
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Reflection
Imports System.Security.Principal

''' <summary>
''' Static logger that formats each entry with a timestamp, a type tag and the calling class, raises
''' logEntryOccured, and appends to one of three text files under the user's local application data
''' folder. Fatal errors also go to a separate error file, the Windows event log and an e-mail. The
''' only instance is made by getLogger, and its constructor merely creates the folder and the files.
''' </summary>
Public Class LogManagerNoXaml

  ''' <summary>
  ''' Shared by all three file names and by the mail sender address, so every root namespace gets
  ''' its own set of log files.
  ''' </summary>
  Private Shared RootNameSpace As String = Configs.BrisaTecConfig.RootNameSpace

  ''' <summary>
  ''' Ends with a backslash, so the file names below are built by plain concatenation, e.g. this
  ''' folder plus "log_" plus RootNameSpace plus ".txt".
  ''' </summary>
  Shared logfilePath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Contoso Software\Logs\"

  ''' <summary>
  ''' Stays Nothing until the constructor has run, and writeStandardLogfile writes nothing while it
  ''' is Nothing. Every write closes it again, so the file is not held open between entries.
  ''' </summary>
  Private Shared standardTextStream As StreamWriter
  Private Shared ReadOnly standardLogFile As String = logfilePath & "log_" & RootNameSpace & ".txt"
  ''' <summary>
  ''' True until the first write of this process, which then starts with a newline so the entries of
  ''' this run begin on a fresh line after earlier content.
  ''' </summary>
  Private Shared isNewStandardTextStream As Boolean = True

  Private Shared debugTextStream As StreamWriter
  Private Shared ReadOnly debugLogFile As String = logfilePath & "log_debug_" & RootNameSpace & ".txt"
  Private Shared isNewDebugTextStream As Boolean = True

  Private Shared errorTextStream As StreamWriter
  Private Shared ReadOnly errorLogFile As String = logfilePath & "log_error_" & RootNameSpace & ".txt"
  Private Shared isNewErrorTextStream As Boolean = True

  Private Shared ReadOnly nl As String = Environment.NewLine

  ''' <summary>
  ''' Set by Write when an entry ended without a newline. The next entry then gets no date or type
  ''' prefix, and getClazzInfo leaves an empty text untagged, so the text continues the open line.
  ''' </summary>
  Private Shared lastEntryWithoutNewLine As Boolean = False

  ''' <summary>
  ''' Set by getLogger. logDebug, logInfo, logError and logFatalError call getLogger while this is
  ''' False; logWithoutFile and the show methods do not, so before any of those calls their entries
  ''' never reach the standard or debug file.
  ''' </summary>
  Private Shared LogIsInitialized As Boolean = False

  ''' <summary>
  ''' Receives getLogger's result; the call matters for its side effect of creating the folder and
  ''' the writers.
  ''' </summary>
  Private Shared currentLog As LogManagerNoXaml

  Private Shared _showDebug As Boolean = False
  ''' <summary>
  ''' Backed by _showDebug, which Write reads directly: it decides whether non-key entries go to the
  ''' debug file and whether DEBUG entries update lastEntryWithoutNewLine.
  ''' </summary>
  Public Shared Property logDebugToFile() As Boolean
    Get
      Return _showDebug
    End Get
    Set(value As Boolean)
      _showDebug = value
    End Set
  End Property
  ''' <summary>
  ''' Limits logFatalError to one recursive retry when writing the event log fails; the second
  ''' failure falls back to logError instead.
  ''' </summary>
  Private Shared showFatalErrorFailed As Boolean = False

  ''' <summary>
  ''' Opens each file in append mode, which creates it, and closes it at once, so the shared writers
  ''' end up non-Nothing but closed. The write methods rely on that and reopen the file themselves.
  ''' If any step throws, the remaining writers stay Nothing.
  ''' </summary>
  Sub New()
    Try
      ' Passes the shared folder field by reference; it already ends with a backslash, so no
      ' separator is appended here.
      logfilePathExists(logfilePath)
      debugTextStream = File.AppendText(debugLogFile)
      debugTextStream.AutoFlush = True
      debugTextStream.Close()
      standardTextStream = File.AppendText(standardLogFile)
      standardTextStream.AutoFlush = True
      standardTextStream.Close()
      errorTextStream = File.AppendText(errorLogFile)
      errorTextStream.AutoFlush = True
      errorTextStream.Close()
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Sendet eine Fehler-Mail direkt an den Hersteller
  ''' </summary>
  ''' <param name="subject">Der Betreff der Fehler-Mail</param>
  ''' <param name="message">Die Nachricht der Fehler-Mail</param>
  ''' <returns></returns>
  Friend Shared Function sendMailVELNEVIA(ByRef subject As String, ByRef message As String) As Boolean
    Dim mailAddress As String = "ErrorLog@contoso.example"
    ' Any failure in connecting or sending propagates to the caller; True is returned only after
    ' Send has completed.
    Using mailClient As New SmtpClient
      mailClient.Host = "203.0.113.10"
      ' ServicePointManager's callback is process-wide, so it also governs every later TLS
      ' connection of the process that uses it.
      Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf customCertValidation
      mailClient.EnableSsl = True
      mailClient.Port = 25
      Using mgs As New MailMessage
        ' The attachment reads the error log as it is at this moment; disposing the MailMessage at
        ' the end of the Using block also disposes the attachment and releases the file.
        mgs.Attachments.Add(New System.Net.Mail.Attachment(errorLogFile))
        mgs.From = New MailAddress(RootNameSpace & "@contoso.example")
        mgs.To.Add(mailAddress)
        mgs.Subject += subject
        mgs.Body = message
        mailClient.Send(mgs)
      End Using
    End Using
    Return True

  End Function

  ''' <summary>
  ''' Custom Cert Validation um eine Mail senden zu können
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="cert"></param>
  ''' <param name="chain"></param>
  ''' <param name="errors"></param>
  ''' <returns></returns>
  Private Shared Function customCertValidation(ByVal sender As Object, ByVal cert As Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As Security.Cryptography.X509Certificates.X509Chain, ByVal errors As Net.Security.SslPolicyErrors) As Boolean
    ' Accepts a server certificate only when the platform reported no SSL policy errors at all.
    Return errors = Net.Security.SslPolicyErrors.None
  End Function

  ''' <summary>
  ''' Write prints the member name via ToString as the tag, e.g. "[WARN] ", except ERR, which prints
  ''' "[ERROR] ", and NONE, which prints no tag; renaming a member changes the files.
  ''' </summary>
  Enum Logtype As Integer
    ' Der Debug-Modus zeigt alle Logs an. Dies sollte in der Ausführungsversion aus performancegründen nicht erfolgen.
    DEBUG = 0
    ' Nachricht nur in den Minor-Messages einordnen
    MINOR_INFO = 1
    ' Nachricht als Wichtig einstufen
    INFO = 2
    ' Fehler aufgetreten
    ERR = 3
    ' Warnungen
    WARN = 4
    ' Nur Text ohne Datum oder Typ
    NONE = 5
  End Enum

  Private Delegate Sub getLoggerDelegate()

  ''' <summary>
  ''' Raised by Write for every entry, including DEBUG entries while debug output is off, and by
  ''' logFatalError with ERR. Handlers get the text with the class tag but without date or type
  ''' prefix.
  ''' </summary>
  Public Shared Event logEntryOccured(ByVal message As String, ByVal messageType As Logtype)

  ''' <summary>
  ''' Signature matches Write, so Write can be invoked through it.
  ''' </summary>
  Public Delegate Sub delegateWrite(ByVal pType As Logtype, ByVal message As String, ByVal withNewline As Boolean, ByVal isKeyInfo As Boolean, ByVal writeToFile As Boolean)

  ''' <summary>
  ''' Signature matches WriteFatalError.
  ''' </summary>
  Public Delegate Sub delegateWriteFatalError(ByVal message As String)

  Private Shared _loggerObj As LogManagerNoXaml

  ''' <summary>
  ''' Creating an event source needs administrator rights, so only an administrator registers the
  ''' custom source under the Application log; other users write under the source name
  ''' "Application". Any failure propagates to logFatalError.
  ''' </summary>
  Private Shared Sub WriteApplicationLog(logtext As String)

    Dim eventSource As String = "Contoso Software"
    Dim eventLogName As String = "Application"

    Dim identity As WindowsIdentity = WindowsIdentity.GetCurrent()
    Dim principal As New WindowsPrincipal(identity)

    If principal.IsInRole(WindowsBuiltInRole.Administrator) Then
      If Not EventLog.SourceExists(eventSource) Then
        EventLog.CreateEventSource(eventSource, eventLogName)
      End If
    Else
      eventSource = "Application"
    End If

    Dim el As New EventLog With {
      .Source = eventSource
    }

    el.WriteEntry("Fehler bei Contoso Software: " & nl & logtext, EventLogEntryType.Error)
    el.Close()
  End Sub

  ''' <summary>
  ''' Creates the instance on first call and reuses it afterwards. Because the constructor swallows
  ''' its own errors, the result is normally non-Nothing even if the files could not be created.
  ''' </summary>
  Public Shared Function getLogger() As LogManagerNoXaml
    Try
      If IsNothing(_loggerObj) Then
        _loggerObj = New LogManagerNoXaml
      End If
      LogIsInitialized = True
      Return _loggerObj
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Order: tag the text, raise the event, write the error file and send the mail, then write the
  ''' event log.
  ''' </summary>
  Public Shared Sub logFatalError(ByVal ex As Exception, ByVal logtext As String)
    Try
      If Not LogIsInitialized Then
        currentLog = getLogger()
      End If

      ' The True argument loads file information; frame 1 is the caller. Its line number is 0 when
      ' no debug symbols are available.
      Dim st As New StackTrace(True)
      Dim callingMethod As String = st.GetFrame(1).GetMethod().DeclaringType.Name & ": " & st.GetFrame(1).GetFileLineNumber().ToString()
      logtext = getClazzInfo(callingMethod, logtext)

      If Not IsNothing(ex) Then
        logtext &= Environment.NewLine & ex.Message
        If Not IsNothing(ex.StackTrace) Then
          logtext &= Environment.NewLine & ex.StackTrace
        End If
        logtext &= Environment.NewLine & "-----------------------------------------------------"
      End If

      RaiseEvent logEntryOccured(logtext, Logtype.ERR)

      ' An exception here, such as a failed mail send, skips the event log and is swallowed by the
      ' outer handler.
      WriteFatalError(logtext)
      Try
        WriteApplicationLog(logtext)
      Catch eventEx As Exception
        Dim eventlogWriteError As String = "Es ist ein Fehler beim Schreiben des Ereignislogs aufgetreten: " & Environment.NewLine &
                                            eventEx.Message & Environment.NewLine &
                                            "Beim Anzeigen folgender Nachricht: '" & logtext & "'"
        ' A second event-log failure inside the retry goes to logError, which writes the standard
        ' log rather than recursing again.
        If showFatalErrorFailed Then
          logError(ex, eventlogWriteError, True)
        Else
          showFatalErrorFailed = True
          logFatalError(ex, eventlogWriteError)
        End If
      End Try

      ' Clears the guard so the next unrelated fatal error again gets its one retry.
      If showFatalErrorFailed Then
        showFatalErrorFailed = False
      End If
    Catch eof As StackOverflowException

    Catch exc As Exception
    End Try

  End Sub

  Public Shared Sub logDebug(ByVal logtext As String, Optional ByVal withNewline As Boolean = True)
    Try
      If Not LogIsInitialized Then
        currentLog = getLogger()
      End If
      ' Frame 1 is the caller; only its class name is used, without a line number.
      Dim callingMethod As String = New StackTrace().GetFrame(1).GetMethod().DeclaringType.Name
      logtext = getClazzInfo(callingMethod, logtext)
      ' Key info is False, so the text reaches a file only through the debug file, and only while
      ' logDebugToFile is set.
      Write(Logtype.DEBUG, logtext, withNewline, False, logDebugToFile)
    Catch ex As Exception
      logFatalError(ex, "Es ist ein Fehler beim Speichern der Debug aufgetreten: ")
    End Try
  End Sub

  ''' <summary>
  ''' Dieser Sorgt dafür, dass der Logtext nur auf der Konsole angezeigt wird
  ''' </summary>
  ''' <param name="logtext">Der Text der in der Logdatei erscheinen soll</param>
  ''' <param name="withNewline"></param>
  Public Shared Sub logWithoutFile(ByVal logtext As String, Optional ByVal withNewline As Boolean = True)
    Try
      Dim callingMethod As String = New StackTrace().GetFrame(1).GetMethod().DeclaringType.Name
      logtext = getClazzInfo(callingMethod, logtext)
      ' writeToFile is True with key info False, so the entry reaches the debug file when
      ' logDebugToFile is set and otherwise only the logEntryOccured handlers.
      Write(Logtype.NONE, logtext, withNewline, False, True)
    Catch ex As Exception
      logFatalError(ex, "Es ist ein Fehler beim Speichern des logs aufgetreten: ")
    End Try
  End Sub

  Public Shared Sub logInfo(ByVal logtext As String, Optional ByVal withNewline As Boolean = True)
    Try
      If Not LogIsInitialized Then
        currentLog = getLogger()
      End If
      Dim callingMethod As String = New StackTrace().GetFrame(1).GetMethod().DeclaringType.Name
      logtext = getClazzInfo(callingMethod, logtext)
      ' Same routing as a debug entry: the debug file only when logDebugToFile is set, never the
      ' standard file.
      Write(Logtype.INFO, logtext, withNewline, False, True)
    Catch ex As Exception
      logFatalError(ex, "Es ist ein Fehler beim Speichern der Info aufgetreten: ")
    End Try
  End Sub

  Public Shared Sub showKeyInfo(ByVal logtext As String, Optional ByVal withNewline As Boolean = True)
    Try
      Dim callingMethod As String = New StackTrace().GetFrame(1).GetMethod().DeclaringType.Name
      logtext = getClazzInfo(callingMethod, logtext)
      ' Key info True sends the entry to the standard log file, whatever logDebugToFile says;
      ' Write never copies key entries to the debug file.
      Write(Logtype.INFO, logtext, withNewline, True, True)
    Catch ex As Exception
      logFatalError(ex, "Es ist ein Fehler beim Speichern der Info aufgetreten: ")
    End Try
  End Sub


  Public Shared Sub showMinorInfo(ByVal logtext As String, Optional ByVal withNewline As Boolean = True)
    Try
      Dim callingMethod As String = New StackTrace().GetFrame(1).GetMethod().DeclaringType.Name
      logtext = getClazzInfo(callingMethod, logtext)
      ' Routed like logInfo, but tagged "[MINOR_INFO] ".
      Write(Logtype.MINOR_INFO, logtext, withNewline, False, True)
    Catch ex As Exception
      logFatalError(ex, "Es ist ein Fehler beim Speichern der Info aufgetreten: ")
    End Try
  End Sub

  Public Shared Sub showWarn(ByVal logtext As String, Optional ByVal withNewline As Boolean = True)
    Try
      Dim callingMethod As String = New StackTrace().GetFrame(1).GetMethod().DeclaringType.Name
      logtext = getClazzInfo(callingMethod, logtext)
      Write(Logtype.WARN, logtext, withNewline, False, True)
    Catch ex As Exception
      logFatalError(ex, "Es ist ein Fehler beim Speichern der Warnung aufgetreten: ")
    End Try
  End Sub

  Public Shared Sub showWarning(ByVal clazz As String, ByVal method As String, ByVal logtext As String, Optional ByVal withNewline As Boolean = True)
    Try
      Dim callingMethod As String = New StackTrace().GetFrame(1).GetMethod().DeclaringType.Name
      ' The tag is the calling class taken from the stack, as in showWarn.
      logtext = getClazzInfo(callingMethod, logtext)
      Write(Logtype.WARN, logtext, withNewline, False, True)
    Catch ex As Exception
      logFatalError(ex, "Es ist ein Fehler beim Speichern der Warnung aufgetreten: ")
    End Try
  End Sub

  Public Shared Sub logError(ByVal ex As Exception, ByVal logtext As String, Optional ByVal withNewline As Boolean = True)
    Try
      If Not LogIsInitialized Then
        currentLog = getLogger()
      End If
      Dim st As New StackTrace(True)
      ' Includes the caller's line number, e.g. "Foo: 12", as logFatalError does.
      Dim callingMethod As String = st.GetFrame(1).GetMethod().DeclaringType.Name & ": " & st.GetFrame(1).GetFileLineNumber().ToString()
      logtext = getClazzInfo(callingMethod, logtext)
      If Not IsNothing(ex) Then
        logtext &= Environment.NewLine & ex.Message
        If Not IsNothing(ex.StackTrace) Then
          logtext &= Environment.NewLine & ex.StackTrace
        End If
        logtext &= Environment.NewLine & "-----------------------------------------------------"
      End If
      ' Key info True, so errors land in the standard log, not the error log; only WriteFatalError
      ' writes the error file.
      Write(Logtype.ERR, logtext, withNewline, True, True)
    Catch exc As Exception
      ' Escalates a failure to write the entry, passing on the original exception and appending
      ' the write failure's message to the text.
      logFatalError(ex, "Es ist ein Fehler beim Speichern des Fehlers aufgetreten: " & exc.Message)
    End Try
  End Sub

  Private Shared Sub initErrorTextStream()
    ' erzeugen Sie eine Datei, falls sie nicht existiert
    If Not IO.File.Exists(errorLogFile) Then
      ' Create returns an open stream; closing it at once lets the later AppendText open the file.
      File.Create(errorLogFile).Close()
    End If
  End Sub

  Private Shared Sub initStandardTextStream()
    If Not IO.File.Exists(standardLogFile) Then
      File.Create(standardLogFile).Close()
    End If
  End Sub

  Private Shared Sub initDebugTextStream()
    If Not IO.File.Exists(debugLogFile) Then
      File.Create(debugLogFile).Close()
    End If
  End Sub

  ''' <summary>
  ''' For an empty text that continues an open line the text is returned unchanged; otherwise e.g.
  ''' class "Foo" and "x" give "[Foo]  x".
  ''' </summary>
  Private Shared Function getClazzInfo(ByRef clazzName As String, ByRef logText As String) As String
    If String.IsNullOrEmpty(logText) AndAlso lastEntryWithoutNewLine Then
      Return logText
    Else
      Dim s As String = ""
      s = "[" & clazzName & "] "
      Return s & " " & logText
    End If
  End Function

  ''' <summary>
  ''' Überprüft die Logdatei, ob die Größe 1 MB erreicht. Ist dies der Fall, wird eine neue Datei mit
  ''' dem akutellen Datum erzeugt. Bei der debug.txt wird nur der Inhalt, unter Beibehalt der Datei, gelöscht.
  ''' </summary>
  ''' <param name="logfile">Logdateiname, welche überprüft werden soll. </param>
  Private Shared Sub checkLogfileSize(ByRef logfile As String, ByRef fileStream As StreamWriter)

    ' Length fails on a missing file, which is why each caller creates the file before calling
    ' this.
    Dim logFileInfo As New IO.FileInfo(logfile)
    If logFileInfo.Length > 1048576 Then 'Wenn die Dateigröße größer als 1MB (=1048576 byte) ist.
      ' schliessen Sie den TextStream
      fileStream.Close()

      ' Compares the path text, so the debug file is only truncated and gets no backup.
      If logfile <> debugLogFile Then 'Wenn es sich nicht um die Debug Datei handelt
        ' Muster für Backup-Datei
        Dim backupfile As String = logfile.Substring(0, logfile.IndexOf(".txt"))
        backupfile &= "-" & Date.Now.ToString("yyyy-MM-dd_HH-mm-ss")
        Dim fileMitEndung As String = backupfile & ".txt"

        Try
          ' If a backup of the same second exists, the current tick count is appended instead, and
          ' the loop repeats until the name is free.
          While File.Exists(fileMitEndung)
            fileMitEndung = backupfile & "-" & Date.Now.Ticks & ".txt"
          End While
          File.Copy(logfile, fileMitEndung)
        Catch ex As Exception
          ' Records the copy failure in the standard log and rethrows, so the file is not
          ' truncated.
          LogManagerNoXaml.logError(ex, "Die Logdatei " & logfile & " konnte nicht nach " & fileMitEndung & " wegkopiert werden! ")
          Throw ex
        End Try
      End If

      ' return a new text stream for further entries
      Dim newLogFileStream As StreamWriter = New StreamWriter(logfile, False)
      ' write a new-line to the log file
      newLogFileStream.WriteLine("")
      newLogFileStream.Close()
      ' return the new text stream for further logging
      fileStream = File.AppendText(logfile)
    End If

  End Sub

  ''' <summary>
  ''' Used by the constructor; appends "/" only when the path ends in neither separator, then
  ''' creates the folder if needed.
  ''' </summary>
  Private Function logfilePathExists(ByRef logfilePath As String) As Boolean
    ' Einen Schrägstrich am Ende anhängen, falls nicht vorhanden
    If Not logfilePath.EndsWith("/") AndAlso Not logfilePath.EndsWith("\") Then
      logfilePath = logfilePath & "/"
    End If
    ' Verzeichnis anlegen, sofern nicht vorhanden
    If Not Directory.Exists(logfilePath) Then Directory.CreateDirectory(logfilePath)
    ' Prüft, ob das Verzeichnis jetzt zur Verfügung steht
    Return Directory.Exists(logfilePath)

  End Function

  ''' <summary>
  ''' Each call opens the file, writes the text and closes it again.
  ''' </summary>
  Public Shared Sub writeStandardLogfile(logText As String)
    If IsNothing(standardTextStream) Then
      'do nothing
    Else
      Try
        initStandardTextStream()

        ' A closed writer reports no base stream, so this branch reopens the file in append mode
        ' and checks its size before writing.
        If IsNothing(standardTextStream.BaseStream) Then
          standardTextStream = File.AppendText(standardLogFile)
          checkLogfileSize(standardLogFile, standardTextStream)
          standardTextStream.AutoFlush = True

          If (isNewStandardTextStream) Then
            standardTextStream.Write(LogManagerNoXaml.nl & "")
          End If

          standardTextStream.Write(logText)
          isNewStandardTextStream = False
          standardTextStream.Close()
        Else
          checkLogfileSize(standardLogFile, standardTextStream)

          standardTextStream.AutoFlush = True
          If (isNewStandardTextStream) Then
            standardTextStream.Write(LogManagerNoXaml.nl & "")
          End If

          standardTextStream.Write(logText)
          isNewStandardTextStream = False
          standardTextStream.Close()
        End If
      Catch disposedException As ObjectDisposedException
        Try
          standardTextStream = File.AppendText(standardLogFile)
          standardTextStream.AutoFlush = True

          If (isNewStandardTextStream) Then
            standardTextStream.Write(LogManagerNoXaml.nl & "")
          End If

          standardTextStream.Write(logText)
          isNewStandardTextStream = False
          standardTextStream.Close()
        Catch disposedException2 As ObjectDisposedException
          ' ignore
        End Try
      Catch nullException As NullReferenceException
        Try
          standardTextStream = File.AppendText(standardLogFile)
          standardTextStream.AutoFlush = True

          If (isNewStandardTextStream) Then
            standardTextStream.Write(LogManagerNoXaml.nl & "")
          End If

          standardTextStream.Write(logText)
          isNewStandardTextStream = False
          standardTextStream.Close()
        Catch disposedException2 As ObjectDisposedException
          ' ignore
        End Try
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Unlike the other two, this has no Nothing guard and no size check: a Nothing writer raises
  ''' NullReferenceException at BaseStream, and the handler below opens the file, so the error file
  ''' is written even before the constructor has run.
  ''' </summary>
  Public Shared Sub writeErrorLogFile(logText As String)
    Try
      initErrorTextStream()
      If IsNothing(errorTextStream.BaseStream) Then
        errorTextStream = File.AppendText(errorLogFile)
        If (isNewErrorTextStream) Then
          errorTextStream.Write(LogManagerNoXaml.nl & "")
        End If

        errorTextStream.Write(logText)
        isNewErrorTextStream = False
        errorTextStream.AutoFlush = True
        errorTextStream.Close()
      Else
        errorTextStream.AutoFlush = True
        If (isNewErrorTextStream) Then
          errorTextStream.Write(LogManagerNoXaml.nl & "")
        End If

        errorTextStream.Write(logText)
        isNewErrorTextStream = False
        errorTextStream.Close()
      End If

    Catch disposedException As ObjectDisposedException
      Try
        errorTextStream = File.AppendText(errorLogFile)

        If (isNewErrorTextStream) Then
          errorTextStream.Write(LogManagerNoXaml.nl & "")
        End If

        errorTextStream.Write(logText)
        isNewErrorTextStream = False
        errorTextStream.AutoFlush = True
        errorTextStream.Close()
      Catch disposedException2 As ObjectDisposedException
        ' ignore
      End Try
    Catch nullException As NullReferenceException
      Try
        errorTextStream = File.AppendText(errorLogFile)

        If (isNewErrorTextStream) Then
          errorTextStream.Write(LogManagerNoXaml.nl & "")
        End If

        errorTextStream.Write(logText)
        isNewErrorTextStream = False
        errorTextStream.AutoFlush = True
        errorTextStream.Close()
      Catch corruptEx As ObjectDisposedException
        ' ignore
      End Try
    End Try
  End Sub

  ''' <summary>
  ''' Writes nothing while the writer is Nothing, i.e. before the constructor has run.
  ''' </summary>
  Public Shared Sub writeDebugLogFile(logText As String)
    If IsNothing(debugTextStream) Then
      'do nothing
    Else
      Try
        initDebugTextStream()
        ' Checked before reopening, so a file past the limit is truncated, with no backup, before
        ' this entry is appended.
        checkLogfileSize(debugLogFile, debugTextStream)

        If IsNothing(debugTextStream.BaseStream) Then
          debugTextStream = File.AppendText(debugLogFile)
          debugTextStream.AutoFlush = True

          If (isNewDebugTextStream) Then
            debugTextStream.Write(LogManagerNoXaml.nl & "")
          End If

          debugTextStream.Write(logText)
          isNewDebugTextStream = False
          debugTextStream.Close()
        Else
          debugTextStream.AutoFlush = True

          If (isNewDebugTextStream) Then
            debugTextStream.Write(LogManagerNoXaml.nl & "")
          End If

          debugTextStream.Write(logText)
          isNewDebugTextStream = False
          debugTextStream.Close()
        End If

      Catch disposedException As ObjectDisposedException
        Try
          debugTextStream = File.AppendText(debugLogFile)
          debugTextStream.AutoFlush = True

          If (isNewDebugTextStream) Then
            debugTextStream.Write(LogManagerNoXaml.nl & "")
          End If

          debugTextStream.Write(logText)
          isNewDebugTextStream = False
          debugTextStream.Close()
        Catch disposedException2 As ObjectDisposedException
          ' ignore
        End Try
      Catch nullException As NullReferenceException
        Try
          debugTextStream = File.AppendText(debugLogFile)
          debugTextStream.AutoFlush = True

          If (isNewDebugTextStream) Then
            debugTextStream.Write(LogManagerNoXaml.nl & "")
          End If

          debugTextStream.Write(logText)
          isNewDebugTextStream = False
          debugTextStream.Close()
        Catch disposedException2 As ObjectDisposedException
          ' ignore
        End Try
      End Try
    End If
  End Sub

  ''' <summary>
  ''' The event is raised first, with the unformatted text, and whether or not anything is written
  ''' to a file.
  ''' </summary>
  Public Shared Sub Write(pType As Logtype, message As String, withNewline As Boolean, isKeyInfo As Boolean, Optional ByVal writeToFile As Boolean = True)
    RaiseEvent logEntryOccured(message, pType)
    Dim logdate As String = ""
    Dim logtypeText As String = ""
    If Not lastEntryWithoutNewLine Then
      ' Only a fresh line gets the prefix, e.g. "[dd.MM.yyyy HH:mm] [INFO] ".
      logdate = "[" & Date.Now.ToString("dd.MM.yyyy HH:mm") & "] "
      Select Case pType
        Case LogManagerNoXaml.Logtype.ERR
          logtypeText = "[ERROR] "
        Case LogManagerNoXaml.Logtype.NONE
          logtypeText = ""
        Case Else
          logtypeText = "[" & pType.ToString() & "] "
      End Select
    End If

    ' An empty message gets no date but keeps the type tag. E.g. "Loading" with withNewline False
    ' writes no line end, and the next entry is appended to that line without a prefix.
    Dim toWrite As String = If(Not String.IsNullOrEmpty(message), logdate, "") & logtypeText & message & If(withNewline, Environment.NewLine, "")

    Dim show As Boolean = True
    ' Hidden DEBUG entries leave lastEntryWithoutNewLine alone, so they cannot end or open a
    ' continued line.
    If pType = Logtype.DEBUG And Not _showDebug Then
      show = False
    End If

    If show Then
      lastEntryWithoutNewLine = Not withNewline
    End If

    ' Key entries go only to the standard file, other entries only to the debug file and only
    ' while _showDebug is set.
    If writeToFile Then
      If isKeyInfo Then
        writeStandardLogfile(toWrite)
      End If
      If Not isKeyInfo And _showDebug Then
        writeDebugLogFile(toWrite)
      End If
    End If
  End Sub

  Public Shared Sub WriteFatalError(message As String)
    ' Date.Now.ToString() uses the current culture's format, unlike the fixed format in Write.
    Dim tmpmessage As String = "[ERROR][" & Date.Now.ToString() & "] " & message & Environment.NewLine
    ' Uses at most the first 50 characters, e.g. a 120-character message gives its first 50
    ' characters followed by "..".
    Dim subject As String = "Fatalerror: " & If(message.Length <= 50, message, message.Substring(0, 50)) & ".."
    Dim fehlerMailString As String
    ' The mail body starts with domain, user and machine separated by backslashes, then the root
    ' namespace and the message on their own lines.
    fehlerMailString = Environment.UserDomainName & "\" & Environment.UserName & "\" & Environment.MachineName
    fehlerMailString &= vbNewLine & RootNameSpace & vbNewLine & message
    ' Written before the mail is sent, so the attached error log already contains this entry.
    writeErrorLogFile(tmpmessage)
    sendMailVELNEVIA(subject, fehlerMailString)

  End Sub

End Class
