' Command for deleting a row whose availability depends on its parameter: a two-element array
' enables it only if its first element is a data object that may be moved or deleted.
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class DeleteRowCommand
    Implements ICommand

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        Try
            If IsNothing(parameter) Then
                Return
            End If

            Throw New NotImplementedException()
        Catch ex As Exception
            ' Exceptions inside Execute are logged here and never reach the caller.
            LogManager.logError(ex, "Could not press Search Key: ", True, False)
        End Try

    End Sub

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        If IsNothing(parameter) Then
            Return True
        ElseIf parameter.GetType().IsArray AndAlso parameter.Length = 2 Then

            ' when executed use the first selected object
            Dim objToDelete = TryCast(parameter(0), BaseClassData)

            If Not IsNothing(objToDelete) Then
                Return objToDelete.canMoveOrDelete
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function
End Class
