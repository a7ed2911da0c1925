Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports BrisaTec.Configs

''' <summary>
''' Application log: every entry is raised as logEntryOccured (info bar), kept for the log window and
''' written to log_&lt;RootNameSpace&gt;.txt in ConfigManager.UserLogPath. The two booleans follow
''' LogManagerNoXaml.Write: withNewline ends the entry with a line break, isKeyInfo marks an info that
''' goes to the file even when debug logging is off (errors and warnings always go there). Debug
''' entries are only kept while logDebugToFile is set. Unlike LogManagerNoXaml, a fatal error is
''' never mailed.
''' </summary>
Public Class LogManager

    Enum Logtype As Integer
        DEBUG = 0
        INFO_MINOR = 1
        INFO = 2
        ERR = 3
        WARNING = 4
    End Enum

    Public Shared Event logEntryOccured(ByVal message As String, ByVal type As Logtype)

    Public Shared Property logDebugToFile As Boolean = False

    Private Shared ReadOnly logEntries As New List(Of String)
    Private Shared ReadOnly logLock As New Object
    Private Shared lastEntryWithoutNewLine As Boolean = False

    Public Shared Sub logError(ByVal ex As Exception, ByVal logtext As String, Optional ByVal withNewline As Boolean = True, Optional ByVal isKeyInfo As Boolean = False)
        Write(Logtype.ERR, logtext, withExceptionText(logtext, ex), withNewline, True, Nothing)
    End Sub

    Public Shared Sub logFatalError(ByVal ex As Exception, ByVal logtext As String, Optional ByVal withNewline As Boolean = True)
        Write(Logtype.ERR, logtext, "[FATAL] " & withExceptionText(logtext, ex), withNewline, True, Nothing)
    End Sub

    Public Shared Sub logWarning(ByVal logtext As String, Optional ByVal withNewline As Boolean = True)
        Write(Logtype.WARNING, logtext, logtext, withNewline, True, Nothing)
    End Sub

    Public Shared Sub logInfo(ByVal logtext As String, Optional ByVal withNewline As Boolean = True, Optional ByVal isKeyInfo As Boolean = False)
        Write(Logtype.INFO, logtext, logtext, withNewline, isKeyInfo, Nothing)
    End Sub

    ''' <summary>
    ''' Logs the text as an info and shows it to the user in a message box with the given caption.
    ''' </summary>
    Public Shared Sub logInfoMessageBox(ByVal logtext As String, ByVal caption As String, ByVal withNewline As Boolean, ByVal isKeyInfo As Boolean)
        logInfo(logtext, withNewline, isKeyInfo)
        MessageBox.Show(logtext, caption, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' sender names the class of the entry; without it the calling class is taken from the stack.
    ''' </summary>
    Public Shared Sub logDebug(ByVal logtext As String, Optional ByVal withNewline As Boolean = True, Optional ByVal sender As Object = Nothing)
        Write(Logtype.DEBUG, logtext, logtext, withNewline, False, sender)
    End Sub

    ''' <summary>
    ''' Debug entries of the access control (ACLManager).
    ''' </summary>
    Public Shared Sub logAccessDebug(ByVal logtext As String, ByVal withNewline As Boolean, ByVal sender As Object)
        Write(Logtype.DEBUG, logtext, "[ACL] " & logtext, withNewline, False, sender)
    End Sub

    ''' <summary>
    ''' Opens a window listing the entries of this session.
    ''' </summary>
    Public Shared Sub showLogUI()
        If Not Application.Current.Dispatcher.CheckAccess Then
            Application.Current.Dispatcher.Invoke(New Action(AddressOf showLogUI))
            Return
        End If
        Dim entryList As New ListBox
        SyncLock logLock
            entryList.ItemsSource = logEntries.ToList
        End SyncLock
        Dim logWindow As New Window With {.Title = "Protokoll", .Content = entryList, .Width = 900, .Height = 500}
        logWindow.Show()
    End Sub

    ''' <summary>
    ''' Same layout as LogManagerNoXaml.logError: text, exception message, stack trace, separator.
    ''' </summary>
    Private Shared Function withExceptionText(ByVal logtext As String, ByVal ex As Exception) As String
        If Not IsNothing(ex) Then
            logtext &= Environment.NewLine & ex.Message
            If Not IsNothing(ex.StackTrace) Then
                logtext &= Environment.NewLine & ex.StackTrace
            End If
            logtext &= Environment.NewLine & "-----------------------------------------------------"
        End If
        Return logtext
    End Function

    Private Shared Sub Write(ByVal pType As Logtype, ByVal message As String, ByVal entryText As String, ByVal withNewline As Boolean, ByVal toFile As Boolean, ByVal sender As Object)
        Try
            RaiseEvent logEntryOccured(message, pType)
            If pType = Logtype.DEBUG AndAlso Not logDebugToFile Then
                Exit Sub
            End If
            Dim clazzName As String = If(IsNothing(sender), callingClassName(), sender.GetType.Name)
            SyncLock logLock
                Dim entry As String = If(lastEntryWithoutNewLine, "", "[" & Date.Now.ToString("dd.MM.yyyy HH:mm:ss") & "] [" & pType.ToString & "] [" & clazzName & "] ") & entryText
                logEntries.Add(entry)
                lastEntryWithoutNewLine = Not withNewline
                If toFile OrElse logDebugToFile Then
                    File.AppendAllText(Path.Combine(ConfigManager.UserLogPath, "log_" & BrisaTecConfig.RootNameSpace & ".txt"), entry & If(withNewline, Environment.NewLine, ""))
                End If
            End SyncLock
        Catch ex As Exception
            ' A log entry that cannot be written must not break the caller.
        End Try
    End Sub

    Private Shared Function callingClassName() As String
        For Each frame In New StackTrace().GetFrames()
            Dim declaringType As Type = frame.GetMethod().DeclaringType
            If Not IsNothing(declaringType) AndAlso declaringType IsNot GetType(LogManager) Then
                Return declaringType.Name
            End If
        Next
        Return ""
    End Function

End Class
