' Stands in for System.Data.SqlClient.SqlConnection (SQL Server): the connection is MySqlConnector's,
' to the local MariaDB that plays the server (stubs/mariadb-setup.sh). The connection string is kept as
' given; its Data Source and credentials pick the MariaDB server and account, and whatever the Initial
' Catalog, the default database is dbo (the default schema), with stat, exe and med beside it.
Imports MySqlConnector

Namespace System.Data.SqlClient

    Public Class SqlConnection
        Friend ReadOnly Inner As New MySqlConnection
        Friend CurrentTransaction As SqlTransaction
        Private _connectionString As String = ""
        Private _database As String = ""

        Private Const SOCKET_PATH As String = "/run/mysqld/mysqld.sock"

        Public Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(value As String)
                If value Is Nothing Then value = ""
                Dim given As New SqlConnectionStringBuilder With {.ConnectionString = value}
                ' The server runs with NO_BACKSLASH_ESCAPES: parameter values are sent with their backslashes as they are.
                Dim target As New MySqlConnectionStringBuilder With {.Database = "dbo", .ConnectionTimeout = given.ConnectTimeout, .NoBackslashEscapes = True}
                ' "host\instance" and "host,port" as SQL Server writes them.
                Dim host As String = given.DataSource.Split("\"c)(0)
                If host.Contains(",") Then
                    target.Port = CUInt(host.Split(","c)(1).Trim())
                    host = host.Split(","c)(0)
                End If
                host = host.Trim()
                If {"localhost", ".", "(local)", Environment.MachineName}.Contains(host, StringComparer.OrdinalIgnoreCase) Then
                    target.Server = SOCKET_PATH
                    target.ConnectionProtocol = MySqlConnectionProtocol.UnixSocket
                Else
                    target.Server = host
                End If
                ' Integrated Security: the Windows account becomes the OS user, which MariaDB
                ' knows by its unix socket without a password.
                If given.IntegratedSecurity Then
                    target.UserID = Environment.UserName
                Else
                    target.UserID = given.UserID
                    target.Password = given.Password
                End If
                Inner.ConnectionString = target.ConnectionString
                _connectionString = value
                _database = given.InitialCatalog
            End Set
        End Property

        ''' <summary>The Initial Catalog of the connection string, as SQL Server reports it.</summary>
        Public ReadOnly Property Database As String
            Get
                Return _database
            End Get
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Open()
            SqlException.Run(Function()
                                 Inner.Open()
                                 Return True
                             End Function)
        End Sub

        ''' <summary>Closing ends the transaction begun on it: its Connection reads Nothing then.</summary>
        Public Sub Close()
            If CurrentTransaction IsNot Nothing Then CurrentTransaction.Ended = True
            Inner.Close()
        End Sub

        Public Sub Dispose()
            Close()
            Inner.Dispose()
        End Sub

        Public Function BeginTransaction(Optional isolationLevel As IsolationLevel = IsolationLevel.ReadCommitted) As SqlTransaction
            CurrentTransaction = SqlException.Run(Function() New SqlTransaction(Me, Inner.BeginTransaction(isolationLevel)))
            Return CurrentTransaction
        End Function

        Public Function GetSchema(collectionName As String, restrictionValues As String()) As DataTable
            Return SqlException.Run(Function() Inner.GetSchema(collectionName, restrictionValues))
        End Function
    End Class

End Namespace
