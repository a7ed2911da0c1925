Imports System.Windows
Imports System.Windows.Controls
Imports BrisaTec.Configs
Imports BrisaTec.LogManager

Public Class UCDorberaConfUser
    Inherits BaseConfigUserControl
    'Variablen:
    Private RootNameSpace As String = System.Reflection.Assembly.GetEntryAssembly.EntryPoint.DeclaringType.Namespace

    'Variablen Ende$$$++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '                    Funktionen Allgemein(public, protected, private,....)
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtVersion.Text = My.Application.Info.Version.ToString &
            "  (PC: " & My.Computer.Name & ")"
    End Sub
    '*************************************************************************************
    ' Die Funktion
    '
    '  Eingabeparameter: keine
    '
    '   Rückgabewert: Boolean
    '      True: wenn Daten erfolgreich gespeichert, False andernfalls
    '
    ' Beschreibung: Sichert die entsprechende XML-Datei der Konfiguration
    '               in das UserConfig-Verzeichnis
    '*************************************************************************************
    Public Overrides Function saveConfig() As Boolean
        ' Saves the whole BrisaTecConfig type; Application.ChangeUICulture writes through the same
        ' call.
        Return ConfigManager.saveConfig(GetType(BrisaTecConfig))
    End Function
    '*************************************************************************************
    ' Die Funktion
    '
    '  Eingabeparameter: keine
    '  Rückgabewert: Boolean
    '
    ' Beschreibung: Stellt die ursprüngliche Konfigurations-Klasse wieder her
    '               aus dem UserConfig-Verzeichnis
    '*************************************************************************************
    Public Overrides Function reloadConfig() As Boolean
        ' Same load as at startup, except that the second argument here is True.
        Return ConfigManager.loadConfig(BrisaTecConfig.RootNameSpace, True)
    End Function
    '*************************************************************************************
    ' Die Funktion
    '
    '  Eingabeparameter: keine
    '  Rückgabewert   : nichts
    '*************************************************************************************
    Public Overrides Sub beginEditConfig()

    End Sub
    '*************************************************************************************
    ' Die Funktion
    '
    '  Eingabeparameter:
    '   	 enabled As Boolean
    '  Rückgabewert   : nichts
    '*************************************************************************************
    Public Overrides Sub toggleEditMode(enabled As Boolean)
        ' Only descendants of GridEditMode follow this flag. The folder buttons and the connection
        ' dialog sit in grpBoxDataBase and stay enabled.
        Me.GridEditMode.IsEnabled = enabled
    End Sub

    Private Sub btnOpenConfigFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnOpenConfigFolder.Click
        ' With shell execution a folder path opens in Explorer. If the folder is missing,
        ' Process.Start throws and the exception leaves this handler.
        Process.Start(New ProcessStartInfo(ConfigManager.UserConfigPath) With {.UseShellExecute = True})
    End Sub

    Private Sub btnOpenLogFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnOpenLogFolder.Click
        System.Diagnostics.Process.Start(New ProcessStartInfo(ConfigManager.UserLogPath) With {.UseShellExecute = True})
    End Sub

End Class
