Imports System.Windows
Imports BrisaTec.Configs

''' <summary>
''' Edits the database connection string of the user's configuration (settings window). The
''' second database of the program uses the same string, as frmMain sets it at start. The
''' settings window saves the configuration on OK and reloads it on Cancel.
''' </summary>
Public Class UCConnectionDialog

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtConnectionString.Text = BrisaTecConfig.ConnectionString
    End Sub

    Private Sub txtConnectionString_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtConnectionString.TextChanged
        BrisaTecConfig.ConnectionString = txtConnectionString.Text.Trim()
        BrisaTecConfig.WiWaConnectionString = BrisaTecConfig.ConnectionString
    End Sub

End Class
