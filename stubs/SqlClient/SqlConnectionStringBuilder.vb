' Stands in for System.Data.SqlClient.SqlConnectionStringBuilder (SQL Server connection strings): the
' keywords read here, each under SQL Server's names for it.
Imports System.Data.Common

Namespace System.Data.SqlClient

    Public Class SqlConnectionStringBuilder
        Inherits DbConnectionStringBuilder

        ''' <summary>
        ''' These properties only read the keywords. SQL Server's builder also lets each one be set,
        ''' which writes its keyword back into ConnectionString.
        ''' </summary>
        Public ReadOnly Property DataSource As String
            Get
                Return Read("Data Source", "Server", "Address", "Addr", "Network Address")
            End Get
        End Property

        Public ReadOnly Property InitialCatalog As String
            Get
                Return Read("Initial Catalog", "Database")
            End Get
        End Property

        Public ReadOnly Property IntegratedSecurity As Boolean
            Get
                Return {"true", "yes", "sspi"}.Contains(Read("Integrated Security", "Trusted_Connection").ToLowerInvariant())
            End Get
        End Property

        Public ReadOnly Property UserID As String
            Get
                Return Read("User ID", "UID", "User")
            End Get
        End Property

        Public ReadOnly Property Password As String
            Get
                Return Read("Password", "PWD")
            End Get
        End Property

        ''' <summary>Seconds to wait for the server, 15 unless the string says otherwise.</summary>
        Friend ReadOnly Property ConnectTimeout As Integer
            Get
                Dim seconds As String = Read("Connect Timeout", "Connection Timeout", "Timeout")
                Return If(seconds = "", 15, CInt(seconds))
            End Get
        End Property

        Private Function Read(ParamArray keywords As String()) As String
            For Each keyword As String In keywords
                Dim value As Object = Nothing
                If TryGetValue(keyword, value) Then Return CStr(value).Trim()
            Next
            Return ""
        End Function
    End Class

End Namespace
