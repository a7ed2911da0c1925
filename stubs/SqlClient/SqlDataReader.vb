' Stands in for System.Data.SqlClient.SqlDataReader (SQL Server): reads MySqlConnector's reader, as
' DataTable.Load and the program's Read/GetValue do.
Imports System.Collections
Imports System.Data.Common
Imports MySqlConnector

Namespace System.Data.SqlClient

    ''' <summary>
    ''' Only DbDataReader's members are here. SQL Server's reader also has Sql-typed getters such as
    ''' GetSqlString and GetSqlInt32.
    ''' </summary>
    Public Class SqlDataReader
        Inherits DbDataReader

        Private ReadOnly Inner As MySqlDataReader

        Friend Sub New(inner As MySqlDataReader)
            Me.Inner = inner
        End Sub

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return Inner.Depth
            End Get
        End Property
        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return Inner.FieldCount
            End Get
        End Property
        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return Inner.HasRows
            End Get
        End Property
        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return Inner.IsClosed
            End Get
        End Property
        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return Inner.RecordsAffected
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return Inner(ordinal)
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return Inner(name)
            End Get
        End Property

        Public Overrides Function Read() As Boolean
            Return SqlException.Run(Function() Inner.Read())
        End Function
        Public Overrides Function NextResult() As Boolean
            Return SqlException.Run(Function() Inner.NextResult())
        End Function
        Public Overrides Sub Close()
            Inner.Close()
        End Sub
        Public Overrides Function GetSchemaTable() As DataTable
            Return Inner.GetSchemaTable()
        End Function
        ''' <summary>
        ''' Values come in MariaDB's .NET types, so an unsigned column gives UInt32 or UInt64 and
        ''' GetFieldType reports it. SQL Server's reader never returns these types.
        ''' </summary>
        Public Overrides Function GetValue(ordinal As Integer) As Object
            Return Inner.GetValue(ordinal)
        End Function
        Public Overrides Function GetValues(values As Object()) As Integer
            Return Inner.GetValues(values)
        End Function
        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return Inner.IsDBNull(ordinal)
        End Function
        Public Overrides Function GetName(ordinal As Integer) As String
            Return Inner.GetName(ordinal)
        End Function
        Public Overrides Function GetOrdinal(name As String) As Integer
            Return Inner.GetOrdinal(name)
        End Function
        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return Inner.GetDataTypeName(ordinal)
        End Function
        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Return Inner.GetFieldType(ordinal)
        End Function
        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return Inner.GetBoolean(ordinal)
        End Function
        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return Inner.GetByte(ordinal)
        End Function
        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer As Byte(), bufferOffset As Integer, length As Integer) As Long
            Return Inner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function
        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return Inner.GetChar(ordinal)
        End Function
        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer As Char(), bufferOffset As Integer, length As Integer) As Long
            Return Inner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function
        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return Inner.GetDateTime(ordinal)
        End Function
        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return Inner.GetDecimal(ordinal)
        End Function
        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return Inner.GetDouble(ordinal)
        End Function
        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return Inner.GetFloat(ordinal)
        End Function
        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return Inner.GetGuid(ordinal)
        End Function
        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return Inner.GetInt16(ordinal)
        End Function
        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return Inner.GetInt32(ordinal)
        End Function
        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return Inner.GetInt64(ordinal)
        End Function
        Public Overrides Function GetString(ordinal As Integer) As String
            Return Inner.GetString(ordinal)
        End Function
        Public Overrides Function GetEnumerator() As IEnumerator
            Return Inner.GetEnumerator()
        End Function
    End Class

End Namespace
