' Options window that hosts a configuration user control and either saves its settings, discards
' them, or imports config files from disk. On load, a one-second WinForms timer fires once to
' activate the window and clear Topmost. Import copies the chosen files into the user config path,
' reloads config for the root namespace and then ends the process.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Windows
Imports BrisaTec.Configs
Public Class windowOptions
    ''' <summary>
    ''' Runs only once: it is started on Loaded and stopped in its first Tick.
    ''' </summary>
    Private WithEvents tmeActivate As New Forms.Timer
    Private RootNameSpace As String = BrisaTecConfig.RootNameSpace
    Private Sub frmOptions_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        tmeActivate.Interval = 1000
        tmeActivate.Start()
    End Sub
    Private Property configUC As BaseConfigUserControl = UCDorberaConfig
    Public Sub New(Optional showDefaultConfigMessage As Boolean = False)
        InitializeComponent()
        ' Set again here because the property initializer runs before InitializeComponent has
        ' created UCDorberaConfig.
        configUC = UCDorberaConfig
        If showDefaultConfigMessage = False Then
            lblDefaultConfigLoaded.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub tmeActivate_Tick(sender As Object, e As EventArgs) Handles tmeActivate.Tick
        Me.Activate()
        Me.Topmost = False
        tmeActivate.Stop()
        tmeActivate.Enabled = False
    End Sub

    Private Sub btnImportSettings_Click(sender As Object, e As EventArgs) Handles btnImportSettings.Click
        Try
            If IsNothing(configUC) Then
                Return
            End If

            ' Holds only the root namespace, and both the filter loop and the reload loop iterate
            ' it.
            Dim nameSpaceTip As New List(Of String) From {RootNameSpace}

            Dim filterStrings As New List(Of String)
            For Each space As String In nameSpaceTip
                ' Only the file name is kept, so the first filter matches the exact config file
                ' names rather than a wildcard.
                filterStrings.Add(IO.Path.GetFileName(ConfigManager.getConfigFile(space)))
            Next
            Dim fdlgOpen As New Forms.OpenFileDialog()
            fdlgOpen.Multiselect = True
            fdlgOpen.CheckFileExists = True
            'use concated filterstrings from above to filter for config files of the saved config
            fdlgOpen.Filter = "Konfigurationsdateien (*_config.xml)|" + String.Join(";", filterStrings) + "|XML Dateien (*.xml)|*.xml|All files (*.*)|*.*"
            fdlgOpen.FilterIndex = 0
            With fdlgOpen
                If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    For Each file In fdlgOpen.FileNames
                        ' For example, "C:\cfg" and "a_config.xml" give "C:\cfg\a_config.xml"; a
                        ' path that already ends in a backslash gets no second one.
                        Dim targetFile = ConfigManager.UserConfigPath & If(ConfigManager.UserConfigPath.EndsWith("\"), "", "\") + IO.Path.GetFileName(file)
                        My.Computer.FileSystem.CopyFile(file,
                                                targetFile, True)
                    Next

                    For Each space As String In nameSpaceTip
                        ConfigManager.getConfig(space)
                    Next

                    MsgBox("Konfiguration erfolgreich übertragen, bitte starten Sie das Programm neu")
                    ' The process ends with exit code 1, so the copied files are only picked up on
                    ' the next start.
                    System.Environment.Exit(1)
                End If
            End With

        Catch ex As Exception
            ' Files copied before a failure stay in place.
            MsgBox("Übernehmen der Konfigurationsdateien fehlgeschlagen: " + ex.Message)
        End Try
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If BrisaTecConfig.isDefaultConfig Then
            BrisaTecConfig.isDefaultConfig = False
        End If
        ' The default-config flag is cleared before saving.
        UCDorberaConfig.saveConfig()
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        UCDorberaConfig.reloadConfig()
        Me.DialogResult = False
        Me.Close()
    End Sub
End Class
