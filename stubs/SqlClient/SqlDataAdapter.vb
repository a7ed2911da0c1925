' Stands in for System.Data.SqlClient.SqlDataAdapter (SQL Server): fills through MySqlConnector's
' adapter, so that MissingSchemaAction.AddWithKey gives the tables their primary key and auto-increment.
Imports MySqlConnector

Namespace System.Data.SqlClient

    Public Class SqlDataAdapter
        Public Property SelectCommand As SqlCommand
        Public Property MissingSchemaAction As System.Data.MissingSchemaAction = System.Data.MissingSchemaAction.Add

        Public Function Fill(dataSet As DataSet, srcTable As String) As Integer
            Return SqlException.Run(Function() Adapter().Fill(dataSet, srcTable))
        End Function

        Public Function Fill(dataTable As DataTable) As Integer
            Return SqlException.Run(Function() Adapter().Fill(dataTable))
        End Function

        Private Function Adapter() As MySqlDataAdapter
            Return New MySqlDataAdapter(SelectCommand.Prepared()) With {.MissingSchemaAction = MissingSchemaAction}
        End Function
    End Class

End Namespace
