' Declares a table source that holds query lists and exposes a ChangedDataSet event. It returns
' DataTables by name, with an optional filter and paging.
Imports System.ComponentModel
Imports BrisaTec.DBs
Public Interface IDataBase

    ReadOnly Property TableName As String
    ReadOnly Property RootNameSpace As String
    Sub InitializeMe()
    Property tableList As List(Of DataBaseManager.queryStruct)
    Property specialQueries As List(Of DataBaseManager.queryStruct)
    Event ChangedDataSet()
    ''' <summary>
    ''' Because this property is Default, callers can index the object directly with a table name.
    ''' </summary>
    Default Property getTable(ByVal TableName As String, Optional ByVal Filter As String = "",
                               Optional Offset As Integer = 0, Optional FetchNext As Integer = 0) As DataTable
    ReadOnly Property getFilteredTable(ByVal TableName As String, ByVal Filter As String) As DataTable

End Interface
