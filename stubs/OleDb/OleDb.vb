' Stand-in for the OLE DB data provider (System.Data.OleDb), with the members ExcelImport,
' HelperClasses.importDataFromExcel and DataBaseManager's Access branch use.
' - Excel: a connection string with Provider=Microsoft.ACE.OLEDB.* or Microsoft.Jet.OLEDB.* and a
'   Data Source ending in .xls, .xlsx, .xlsm or .xlsb opens, and
'   New OleDbDataAdapter("SELECT * FROM [Sheet$]", connection).Fill(dataSet, name) reads that whole
'   sheet with the ExcelDataReader package, the first row giving the column names (HDR=YES, the
'   form every caller passes; an empty heading becomes F1, F2, ... by position). Wholly empty rows
'   are skipped. A column whose values all have one type keeps it, other columns hold text.
' - No Access database engine is had: a Data Source ending in .mdb or .accdb, and any other
'   provider, is refused by Open with OleDbException. So are SQL statements other than that
'   whole-sheet SELECT, transactions, schema queries and commands run outside a data adapter.
Imports System.Data.Common
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports ExcelDataReader

Namespace System.Data.OleDb

    Public Class OleDbException
        Inherits DbException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Friend Shared Function NotSupported(what As String) As OleDbException
            Return New OleDbException(what & " is not supported: this OLE DB stand-in only reads whole Excel sheets through OleDbDataAdapter.Fill.")
        End Function
    End Class

    Public Class OleDbConnection
        Implements IDisposable

        Public Property ConnectionString As String = ""
        Public ReadOnly Property State As ConnectionState = ConnectionState.Closed

        Shared Sub New()
            ' ExcelDataReader needs the Windows code pages to read .xls files.
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Private ReadOnly Property DataSource As String
            Get
                Dim builder As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
                Return If(builder.ContainsKey("Data Source"), CStr(builder("Data Source")), "")
            End Get
        End Property

        Public Sub Open()
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Dim provider As String = If(builder.ContainsKey("Provider"), CStr(builder("Provider")), "")
            Dim extension As String = Path.GetExtension(DataSource).ToLowerInvariant()
            If extension = ".mdb" OrElse extension = ".accdb" Then
                Throw New OleDbException("Cannot open the Access database '" & DataSource & "': no Access database engine is available.")
            End If
            If Not (provider.StartsWith("Microsoft.ACE.OLEDB", StringComparison.OrdinalIgnoreCase) OrElse provider.StartsWith("Microsoft.Jet.OLEDB", StringComparison.OrdinalIgnoreCase)) OrElse
                    Not {".xls", ".xlsx", ".xlsm", ".xlsb"}.Contains(extension) Then
                Throw New OleDbException("The '" & provider & "' provider is not registered on the local machine for the data source '" & DataSource & "'.")
            End If
            If Not File.Exists(DataSource) Then
                Throw New OleDbException("Could not find file '" & DataSource & "'.")
            End If
            _State = ConnectionState.Open
        End Sub

        Public Sub Close()
            _State = ConnectionState.Closed
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Public Function BeginTransaction() As OleDbTransaction
            Throw OleDbException.NotSupported("BeginTransaction")
        End Function

        Public Function GetSchema(collectionName As String, restrictionValues As String()) As DataTable
            Throw OleDbException.NotSupported("GetSchema")
        End Function

        ''' <summary>
        ''' Reads the sheet named in "SELECT * FROM [Name$]" from the open workbook.
        ''' </summary>
        Friend Function ReadSheet(commandText As String) As DataTable
            If State <> ConnectionState.Open Then Throw New InvalidOperationException("Fill requires an open connection; the connection's current state is closed.")
            Dim m As Match = Regex.Match(commandText, "^\s*SELECT\s+\*\s+FROM\s+\[(?<name>[^\]]*)\]\s*;?\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw OleDbException.NotSupported("The statement '" & commandText & "'")
            Dim objectName As String = m.Groups("name").Value
            If objectName.EndsWith("$") Then
                Dim sheetName As String = objectName.Substring(0, objectName.Length - 1)
                Using stream As New FileStream(DataSource, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                        Do
                            If String.Equals(reader.Name, sheetName, StringComparison.OrdinalIgnoreCase) Then Return ReadTable(reader)
                        Loop While reader.NextResult()
                    End Using
                End Using
            End If
            Throw New OleDbException("The Microsoft Access database engine could not find the object '" & objectName & "'. Make sure the object exists and that you spell its name and the path name correctly.")
        End Function

        Private Shared Function ReadTable(reader As IExcelDataReader) As DataTable
            Dim table As New DataTable
            If Not reader.Read() Then Return table
            For i As Integer = 0 To reader.FieldCount - 1
                Dim heading As String = Convert.ToString(reader.GetValue(i)).Trim()
                If heading = "" OrElse table.Columns.Contains(heading) Then heading = "F" & (i + 1)
                table.Columns.Add(heading, GetType(Object))
            Next
            Dim rows As New List(Of Object())
            While reader.Read()
                Dim values(table.Columns.Count - 1) As Object
                For i As Integer = 0 To values.Length - 1
                    values(i) = If(i < reader.FieldCount, reader.GetValue(i), Nothing)
                Next
                If values.Any(Function(v) Not IsNothing(v)) Then rows.Add(values)
            End While
            ' Each column gets the one type its values share, else text.
            For i As Integer = 0 To table.Columns.Count - 1
                Dim index As Integer = i
                Dim types As List(Of Type) = rows.Where(Function(r) Not IsNothing(r(index))).Select(Function(r) r(index).GetType()).Distinct().ToList()
                If types.Count = 1 Then
                    table.Columns(i).DataType = types(0)
                Else
                    table.Columns(i).DataType = GetType(String)
                    For Each r In rows
                        If Not IsNothing(r(index)) Then r(index) = Convert.ToString(r(index))
                    Next
                End If
            Next
            For Each r In rows
                table.Rows.Add(r.Select(Function(v) If(IsNothing(v), DBNull.Value, v)).ToArray())
            Next
            Return table
        End Function
    End Class

    ''' <summary>
    ''' No transaction is ever begun (BeginTransaction refuses), so there are no instances.
    ''' </summary>
    Public MustInherit Class OleDbTransaction
        Public MustOverride Sub Commit()
        Public MustOverride Sub Rollback()
    End Class

    ''' <summary>
    ''' No reader is ever made (ExecuteReader refuses), so there are no instances.
    ''' </summary>
    Public MustInherit Class OleDbDataReader
        Public MustOverride Function Read() As Boolean
        Public MustOverride Function GetValue(ordinal As Integer) As Object
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property Transaction As OleDbTransaction
        Public Property CommandText As String = ""

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Throw OleDbException.NotSupported("ExecuteNonQuery")
        End Function

        Public Function ExecuteScalar() As Object
            Throw OleDbException.NotSupported("ExecuteScalar")
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Throw OleDbException.NotSupported("ExecuteReader")
        End Function
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand
        Public Property MissingSchemaAction As MissingSchemaAction = MissingSchemaAction.Add

        Public Sub New()
        End Sub

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        ''' <summary>
        ''' Like DbDataAdapter.Fill: opens the connection for the read when it is closed, and adds
        ''' the rows to the table srcTable of dataSet, creating it when missing.
        ''' </summary>
        Public Function Fill(dataSet As DataSet, srcTable As String) As Integer
            Dim connection As OleDbConnection = SelectCommand.Connection
            Dim openedHere As Boolean = connection.State <> ConnectionState.Open
            If openedHere Then connection.Open()
            Try
                Dim table As DataTable = connection.ReadSheet(SelectCommand.CommandText)
                table.TableName = srcTable
                If dataSet.Tables.Contains(srcTable) Then
                    dataSet.Tables(srcTable).Merge(table, False, MissingSchemaAction)
                Else
                    dataSet.Tables.Add(table)
                End If
                Return table.Rows.Count
            Finally
                If openedHere Then connection.Close()
            End Try
        End Function
    End Class

End Namespace
