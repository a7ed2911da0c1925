' Allows only one running instance through a named system mutex, and sets the thread culture from
' the saved configuration at startup. If loading the config or reading its language fails, the
' culture falls back to de-DE. ChangeUICulture switches the language while the program runs by
' saving the new code and rebuilding the main window. Because MyBase.OnStartup raises the Startup
' event, the instance check runs before the configuration is read.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports BrisaTec.Configs
Imports BrisaTec.LogManager

Class Application
    ''' <summary>
    ''' Kept in a field so the owned mutex stays referenced for as long as the application runs.
    ''' </summary>
    Private mut As Mutex

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Dim createdNew As Boolean
        ' createdNew is False when another process already owns the "BrisaTec" mutex. With a
        ' debugger attached, a second instance is allowed to start.
        mut = New Mutex(True, "BrisaTec", createdNew)
        If createdNew = False AndAlso Not Debugger.IsAttached Then
            MessageBox.Show("Dorbera Lagerverwaltung ist bereits gestartet.", "Programm kann nicht gestartet werden.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Environment.Exit(0)
        End If
    End Sub

    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        MyBase.OnStartup(e)
        'Sprache initialisieren
        Try
            ' A failure here, whether in loading the config or from an unknown language code, is
            ' caught and falls back to de-DE.
            ConfigManager.loadConfig(BrisaTecConfig.RootNameSpace, False)
            Dim LanguageCulture = New CultureInfo((BrisaTecConfig.LanguageCode))
            Thread.CurrentThread.CurrentCulture = LanguageCulture
            Thread.CurrentThread.CurrentUICulture = LanguageCulture
        Catch ex As Exception
            Dim LanguageCulture = New CultureInfo(("de-DE"))
            Thread.CurrentThread.CurrentCulture = LanguageCulture
            Thread.CurrentThread.CurrentUICulture = LanguageCulture
        End Try
    End Sub

    ''' <summary>
    ''' The culture is set before the new frmMain is built so the window picks up the language. The
    ''' new window becomes the main window before the old one closes, since closing the main window
    ''' ends the application (ShutdownMode OnMainWindowClose).
    ''' </summary>
    Public Shared Sub ChangeUICulture(languageCode As String)
        Try
            Dim LanguageCulture = New CultureInfo(languageCode)
            Thread.CurrentThread.CurrentCulture = LanguageCulture
            Thread.CurrentThread.CurrentUICulture = LanguageCulture
            BrisaTecConfig.LanguageCode = languageCode
            ConfigManager.saveConfig(GetType(BrisaTecConfig))
            Dim oldWindow = Application.Current.MainWindow
            Application.Current.MainWindow = New frmMain
            Application.Current.MainWindow.Show()
            oldWindow.Close()
        Catch ex As Exception
            logError(ex, "Failed switching to language " & languageCode, True, False)
            Dim LanguageCulture = New CultureInfo(("de-DE"))
            Thread.CurrentThread.CurrentCulture = LanguageCulture
            Thread.CurrentThread.CurrentUICulture = LanguageCulture
        End Try
    End Sub
End Class
