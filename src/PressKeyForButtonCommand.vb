' A WPF command that, given a Button, raises its routed Click event as if it had been pressed.
' Given an expanded Expander, it collapses the Expander, and any other parameter is ignored.
' CanExecute always returns True, and CanExecuteChanged is never raised.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Public Class PressKeyForButtonCommand : Implements ICommand

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements ICommand.Execute

        Try
            If Not IsNothing(parameter) AndAlso TypeOf (parameter) Is Button Then
                parameter.RaiseEvent(New RoutedEventArgs(ButtonBase.ClickEvent))
            ElseIf Not IsNothing(parameter) AndAlso TypeOf (parameter) Is Expander AndAlso CType(parameter, Expander).IsExpanded Then
                Dim expanderControl As Expander = CType(parameter, Expander)
                expanderControl.IsExpanded = False
            End If
        Catch ex As Exception
            ' Exceptions thrown by Click handlers during RaiseEvent are logged and swallowed here,
            ' so they never leave the command.
            LogManager.logError(ex, "Could not press Search Key: ", True, False)
        End Try

    End Sub


    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function
End Class
