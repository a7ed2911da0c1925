Imports System.Windows.Controls

''' <summary>
''' Base for settings panels. Each panel supplies saving, reloading, starting an edit and switching
''' edit mode.
''' </summary>
Public MustInherit Class BaseConfigUserControl
    Inherits UserControl

    Public MustOverride Function saveConfig() As Boolean
    Public MustOverride Function reloadConfig() As Boolean
    Public MustOverride Sub beginEditConfig()

    Public MustOverride Sub toggleEditMode(enabled As Boolean)

End Class
