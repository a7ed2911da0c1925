' Stands in for System.Data.SqlClient.SqlException (SQL Server's error): carries MariaDB's error, with
' SQL Server's German text for a missing table (error 208, "Ungültiger Objektname '…'.").
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace System.Data.SqlClient

    Public Class SqlException
        Inherits DbException

        Private Const ER_NO_SUCH_TABLE As Integer = 1146

        Private Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub

        ''' <summary>Runs a MySqlConnector call, handing its errors on as SqlException.</summary>
        Friend Shared Function Run(Of T)(work As Func(Of T)) As T
            Try
                Return work()
            Catch ex As MySqlException
                Dim message As String = ex.Message
                ' MariaDB: "Table 'dbo.xyz' doesn't exist".
                If ex.Number = ER_NO_SUCH_TABLE Then
                    message = "Ungültiger Objektname '" & Regex.Match(message, "'([^']*)'").Groups(1).Value & "'."
                End If
                Throw New SqlException(message, ex)
            End Try
        End Function
    End Class

End Namespace
