' Stands in for System.Data.SqlClient.SqlCommand, SqlParameter and SqlParameterCollection (SQL Server):
' the command runs through MySqlConnector, its T-SQL text rewritten for MariaDB first (TSqlRewriter.vb).
Imports MySqlConnector

Namespace System.Data.SqlClient

    ''' <summary>
    ''' A parameter whose Value is Nothing is passed to MySqlConnector as NULL here. SQL Server's
    ''' client sends no value for it and fails with "expects the parameter …, which was not
    ''' supplied".
    ''' </summary>
    Public Class SqlCommand
        Friend ReadOnly Inner As New MySqlCommand
        Private _transaction As SqlTransaction

        Public Property CommandText As String = ""

        Public ReadOnly Property Parameters As New SqlParameterCollection

        Public Property CommandTimeout As Integer
            Get
                Return Inner.CommandTimeout
            End Get
            Set(value As Integer)
                Inner.CommandTimeout = value
            End Set
        End Property

        Public Property Connection As SqlConnection

        ''' <summary>As with SQL Server, a finished transaction reads Nothing.</summary>
        Public Property Transaction As SqlTransaction
            Get
                Return If(_transaction IsNot Nothing AndAlso _transaction.Connection IsNot Nothing, _transaction, Nothing)
            End Get
            Set(value As SqlTransaction)
                _transaction = value
            End Set
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return SqlException.Run(Function() Prepared().ExecuteNonQuery())
        End Function

        Public Function ExecuteScalar() As Object
            Return SqlException.Run(Function() Prepared().ExecuteScalar())
        End Function

        Public Function ExecuteReader() As SqlDataReader
            Return SqlException.Run(Function() New SqlDataReader(Prepared().ExecuteReader()))
        End Function

        ''' <summary>The MySqlConnector command as it is to run now: connection, transaction,
        ''' parameters and the rewritten text.</summary>
        Friend Function Prepared() As MySqlCommand
            Inner.Connection = Connection?.Inner
            Inner.Transaction = Transaction?.Inner
            Inner.Parameters.Clear()
            For Each parameter As SqlParameter In Parameters.Items
                Inner.Parameters.AddWithValue(parameter.ParameterName, parameter.Value)
            Next
            Inner.CommandText = TSqlRewriter.ToMariaDB(CommandText, Inner)
            Return Inner
        End Function
    End Class

    Public Class SqlParameter
        Public Property ParameterName As String
        Public Property Value As Object

        Public Sub New(parameterName As String, value As Object)
            Me.ParameterName = parameterName
            Me.Value = value
        End Sub
    End Class

    Public Class SqlParameterCollection
        Friend ReadOnly Items As New List(Of SqlParameter)

        ''' <summary>
        ''' No check is made here on whether a parameter is already in another command's collection.
        ''' SQL Server's collection throws ArgumentException in that case.
        ''' </summary>
        Public Sub AddRange(values As SqlParameter())
            Items.AddRange(values)
        End Sub

        ''' <summary>
        ''' Removing a parameter that is not in the collection does nothing here. SQL Server's
        ''' collection throws ArgumentException for it.
        ''' </summary>
        Public Sub Remove(value As SqlParameter)
            Items.Remove(value)
        End Sub
    End Class

End Namespace
