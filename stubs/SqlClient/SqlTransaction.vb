' Stands in for System.Data.SqlClient.SqlTransaction (SQL Server): a MySqlConnector transaction whose
' Connection, as SQL Server's, reads Nothing once it is committed, rolled back or its connection closed.
Imports MySqlConnector

Namespace System.Data.SqlClient

    Public Class SqlTransaction
        Friend ReadOnly Inner As MySqlTransaction
        Friend Ended As Boolean
        Private ReadOnly owner As SqlConnection

        Friend Sub New(owner As SqlConnection, inner As MySqlTransaction)
            Me.owner = owner
            Me.Inner = inner
        End Sub

        Public ReadOnly Property Connection As SqlConnection
            Get
                Return If(Ended, Nothing, owner)
            End Get
        End Property

        Public Sub Commit()
            SqlException.Run(Function()
                                 Inner.Commit()
                                 Return True
                             End Function)
            Ended = True
        End Sub

        Public Sub Rollback()
            SqlException.Run(Function()
                                 Inner.Rollback()
                                 Return True
                             End Function)
            Ended = True
        End Sub
    End Class

End Namespace
