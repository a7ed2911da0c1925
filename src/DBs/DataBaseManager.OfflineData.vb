Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Xml
Imports BrisaTec.DBs

Namespace DBs
Partial Public Class DataBaseManager

#Region "Offline Feature"

    ''' <summary>
    ''' Reads Offline Disk into Offline dataset
    ''' </summary>
    ''' <param name="RootNameSpace"></param>
    ''' <remarks></remarks>
    Friend Shared Sub ReadOfflineDataSet(ByVal RootNameSpace As String)
        ' An unknown namespace is ignored: no datasets are loaded and the change flag keeps its
        ' previous value.
        If DBDictionary.ContainsKey(RootNameSpace) Then
            ' Each query type gets a fresh DataSet, so in-memory contents are discarded before its
            ' XML file is read.
            DBDictionary(RootNameSpace).writeOfflineData = New DataSet
            XMLtoDataSet(RootNameSpace, DBDictionary(RootNameSpace).writeOfflineData, GetOfflineQueryDBPath(RootNameSpace, QueryType.write))
            DBDictionary(RootNameSpace).updateOfflineData = New DataSet
            XMLtoDataSet(RootNameSpace, DBDictionary(RootNameSpace).updateOfflineData, GetOfflineQueryDBPath(RootNameSpace, QueryType.update))
            DBDictionary(RootNameSpace).deleteOfflineData = New DataSet
            XMLtoDataSet(RootNameSpace, DBDictionary(RootNameSpace).deleteOfflineData, GetOfflineQueryDBPath(RootNameSpace, QueryType.delete))
            DBDictionary(RootNameSpace).extraFieldOfflineQueries = New DataSet
            XMLtoDataSet(RootNameSpace, DBDictionary(RootNameSpace).extraFieldOfflineQueries, GetOfflineQueryDBPath(RootNameSpace, QueryType.extra))
            DBDictionary(RootNameSpace).dictionaryOfflineQueries = New DataSet
            XMLtoDataSet(RootNameSpace, DBDictionary(RootNameSpace).dictionaryOfflineQueries, GetOfflineQueryDBPath(RootNameSpace, QueryType.dictionary))
            ' The flag is refreshed only after all five files have been read.
            CheckForOfflineDataChanges(RootNameSpace)
        End If
    End Sub

    Public Shared Sub CheckForOfflineDataChanges(ByVal RootNameSpace As String)
        ' Pending changes means any of the five datasets holds at least one table; rows are not
        ' counted. Or evaluates every operand, so all five datasets must already exist.
        If DBDictionary(RootNameSpace).writeOfflineData.Tables.Count > 0 Or DBDictionary(RootNameSpace).updateOfflineData.Tables.Count > 0 Or DBDictionary(RootNameSpace).deleteOfflineData.Tables.Count > 0 Or DBDictionary(RootNameSpace).extraFieldOfflineQueries.Tables.Count > 0 Or DBDictionary(RootNameSpace).dictionaryOfflineQueries.Tables.Count > 0 Then
            offlineDataChangesAvailable = True
        Else
            offlineDataChangesAvailable = False
        End If
    End Sub

    ''' <summary>
    ''' Save changes to the database
    ''' </summary>
    ''' <param name="dataSetToExecute"></param>
    ''' <param name="RootNameSpace"></param>
    ''' <returns></returns>
    Private Shared Function ExecuteOfflineQueries(ByVal dataSetToExecute As DataSet, ByVal RootNameSpace As String) As Boolean
        'get all queries from offline data set, due syncronsation of this data 
        Dim dbconnectionMine As SqlConnection = New SqlConnection()
        Try
            Dim dbcommandMine As SqlCommand = New SqlCommand
            dbconnectionMine.ConnectionString = DBDictionary(RootNameSpace).config.ConnectionString
            dbcommandMine.Connection = dbconnectionMine


            If dbcommandMine.Connection.State <> ConnectionState.Open Then
                dbconnectionMine.Open()
            End If


            If dataSetToExecute.Tables.Contains("extraFieldQueries") Then

                For Each tableRow As DataRow In dataSetToExecute.Tables("extraFieldQueries").Rows

                    If dataSetToExecute.Tables.Contains("offlineDictionaryQueryTable") Then

                        'check if extraFieldTableRowQueries with the same ID reference (Mapping) and referenced Dictionary Parameter needs to be set.
                        Dim DictionaryQueries As DataRow() = dataSetToExecute.Tables.Item("offlineDictionaryQueryTable").Select("ReferencedID = " & tableRow.Item("ReferencedID"))

                        ' Only dictionary rows whose ReferencedID matches the current extra-field
                        ' row are replayed here. For a row with ReferencedID 5, the filter is
                        ' "ReferencedID = 5".
                        For Each itemDictonaryQuery As DataRow In DictionaryQueries
                            ' Insert or Update or Delete depends Query of the dictionaryRowItem.
                            dbcommandMine.CommandText = itemDictonaryQuery.Item("Query")
                            If dbcommandMine.Connection.State = ConnectionState.Open Then
                                ' The new ID is read only when an inserting dictionary query
                                ' affected at least one row. An update, a delete or a query that
                                ' affects no rows leaves the extra-field row's dictionary column
                                ' unchanged.
                                If dbcommandMine.ExecuteNonQuery > 0 AndAlso CStr(itemDictonaryQuery.Item("Query")).TrimStart().StartsWith("INSERT", StringComparison.OrdinalIgnoreCase) Then
                                    'Return last inserted ID from this transaction to Execute the next query.   
                                    dbcommandMine.CommandText = "SELECT @@IDENTITY"
                                    ' SELECT @@IDENTITY returns the last identity value created on
                                    ' this connection in any scope, so it must run on the same
                                    ' open connection straight after the dictionary query.
                                    Dim DictionaryNewID As String = dbcommandMine.ExecuteScalar

                                    'Save Dictionary ID als Referenz to the Dictionary table for next inserts, updates or deletes during this offline query session. 
                                    tableRow.Item(itemDictonaryQuery.Item("DictionaryName")) = DictionaryNewID


                                    'Save the new inserted ID from the offline Query execution into the Offline Dictionary Query table
                                    dataSetToExecute.Tables.Item("offlineDictionaryQueryTable").BeginLoadData()
                                    ' DictionaryID may be read-only after loading, and writing to
                                    ' a read-only column throws, so the flag is cleared before the
                                    ' new ID is stored.
                                    dataSetToExecute.Tables.Item("offlineDictionaryQueryTable").Columns.Item("DictionaryID").ReadOnly = False
                                    itemDictonaryQuery.Item("DictionaryID") = DictionaryNewID


                                    'get the Table of connected offline dictionary.
                                    'import the offline dictionaRowID into the online dictionaryRowID.
                                    DBDictionary(RootNameSpace).dsData.Tables("Dictionary").ImportRow(itemDictonaryQuery)
                                End If
                            End If
                        Next
                        dataSetToExecute.Tables("offlineDictionaryQueryTable").EndLoadData()
                        dataSetToExecute.Tables("offlineDictionaryQueryTable").AcceptChanges()
                    End If

                    ' Before each extra-field query the connection is reopened if it was closed.
                    ' If the database is not online, that row's query is skipped and the method
                    ' still returns True.
                    If dbcommandMine.Connection.State <> ConnectionState.Open Then
                        dbcommandMine.Connection.ConnectionString = DBDictionary(RootNameSpace).config.ConnectionString
                        If IsDataBaseOnline(DBDictionary(RootNameSpace).config.ConnectionString) Then
                            dbcommandMine.Connection.Open()
                        End If
                    End If
                    ' The dictionary queries belonging to this row have already run by this point,
                    ' so the row holds their new IDs before its own query executes.
                    If dbcommandMine.Connection.State = ConnectionState.Open Then
                        dbcommandMine.CommandText = tableRow.Item("Query")
                        dbcommandMine.ExecuteNonQuery()
                    End If
                Next
            Else
                ' Without an "extraFieldQueries" table, dictionary queries run in row order with
                ' no ID mapping, and only while the connection is open.
                If dataSetToExecute.Tables.Contains("offlineDictionaryQueryTable") Then
                    'Execute Query from Dictionary change table without extra field.
                    For Each xDictionaryRow As DataRow In dataSetToExecute.Tables("offlineDictionaryQueryTable").Rows
                        If dbcommandMine.Connection.State = ConnectionState.Open Then
                            dbcommandMine.CommandText = xDictionaryRow.Item("Query")
                            dbcommandMine.ExecuteNonQuery()
                        End If
                    Next
                End If
            End If
            ' True only means no exception was thrown, not that every stored query was executed.
            Return True
        Catch ex As Exception
            ' Any exception, including a failed Open, is logged and turned into False. No
            ' transaction is used, so queries already executed stay in the database.
            LogManager.logError(ex, "Failed in ExecuteOfflineQueries", True, False)
            Return False
        Finally
            dbconnectionMine.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Delete the Temp file on offline disk
    ''' </summary>
    ''' <param name="dataBasePath"></param>
    Private Shared Sub DeleteOfflineDataSet(ByVal dataBasePath As String)
        Try
            ' A missing file is not an error. A failed delete is logged as fatal and not rethrown.
            If File.Exists(dataBasePath) Then
                File.Delete(dataBasePath)
            End If
        Catch ex As Exception
            LogManager.logFatalError(ex, "Konnte offlineDatenbank '" & dataBasePath & "' nicht löschen. ", True)
        End Try
    End Sub

    ''' <summary>
    ''' 'speichert die Queries für alle Erweiterten Felder, 
    ''' erwartet sind Properties mit dem Namen "asCommandTextINSERT" oder "asCommandTextUPDATE"
    ''' </summary>
    ''' <param name="ReferencedID"></param>
    ''' <param name="RootNameSpace"></param>
    ''' <param name="offlineDictionaryQueries"></param>
    ''' <param name="extraFieldCommandText"></param>
    ''' <returns></returns>
    Private Shared Function SaveExtraFieldQueryTable(ByVal ReferencedID As Integer, ByVal RootNameSpace As String, Optional ByVal offlineDictionaryQueries As System.Collections.ArrayList = Nothing, Optional ByVal extraFieldCommandText As String = "") As Boolean
        Dim newRowStatus As Boolean = False


        ' The three branches cover both inputs given, only dictionary queries, and only
        ' extra-field text. When both are empty or Nothing, nothing is stored and the result stays
        ' False.
        If Not extraFieldCommandText = "" And Not IsNothing(offlineDictionaryQueries) Then
            'Extra field is set and also a dictionary query.
            'build the extraField and dictionary query into the extraFieldOfflineQueries DataSet

            'init tables 
            Dim extraFieldQueryTable As DataTable = CreateExtraFieldQueryTable(extraFieldCommandText, ReferencedID, RootNameSpace)
            ' The tables are built outside the Try, so an exception while building them propagates
            ' to the caller instead of returning False.
            Dim offlineDictionaryQueryTable As DataTable = CreateDictionaryQueryTable(ReferencedID, offlineDictionaryQueries, RootNameSpace)

            Try
                'Add the Query Row into the corresponding table in the dataset 
                'verify that the DataSet was initiated
                If IsNothing(DBDictionary(RootNameSpace).extraFieldOfflineQueries) Then
                    'Create a new DataSet
                    DBDictionary(RootNameSpace).extraFieldOfflineQueries = New DataSet
                    'add the new rowTables to the DataSet
                    DBDictionary(RootNameSpace).extraFieldOfflineQueries.Tables.Add(extraFieldQueryTable)
                    DBDictionary(RootNameSpace).extraFieldOfflineQueries.Tables.Add(offlineDictionaryQueryTable)
                    'save the DataSet on Disk
                    newRowStatus = DataSetToXML(DBDictionary(RootNameSpace).extraFieldOfflineQueries, RootNameSpace, GetOfflineQueryDBPath(RootNameSpace, QueryType.extra))
                Else
                    'add the new rowTables to the DataSet
                    DBDictionary(RootNameSpace).extraFieldOfflineQueries.Merge(extraFieldQueryTable)
                    DBDictionary(RootNameSpace).extraFieldOfflineQueries.Merge(offlineDictionaryQueryTable)
                    'save the DataSet on Disk
                    newRowStatus = DataSetToXML(DBDictionary(RootNameSpace).extraFieldOfflineQueries, RootNameSpace, GetOfflineQueryDBPath(RootNameSpace, QueryType.extra))
                End If
            Catch ex As Exception
                ' A failure while adding or saving returns False without logging.
                Return False
            End Try
        End If
        If extraFieldCommandText = "" And Not IsNothing(offlineDictionaryQueries) Then
            'Extra Field are not set but a dictionary query.
            'build the dictionary query into the dictionaryOfflineQueries DataSet
            'build the table 
            Dim offlineDictionaryQueryTable As DataTable = CreateDictionaryQueryTable(ReferencedID, offlineDictionaryQueries, RootNameSpace)

            Try
                'add the row to the DataSet data and save on disk
                'verify that the DataSet was initiated
                If IsNothing(DBDictionary(RootNameSpace).dictionaryOfflineQueries) Then
                    'Create a new DataSet
                    DBDictionary(RootNameSpace).dictionaryOfflineQueries = New DataSet
                    'add the new rowTables to the DataSet
                    DBDictionary(RootNameSpace).dictionaryOfflineQueries.Tables.Add(offlineDictionaryQueryTable)
                    'save the DataSet on Disk
                    newRowStatus = DataSetToXML(DBDictionary(RootNameSpace).dictionaryOfflineQueries, RootNameSpace, GetOfflineQueryDBPath(RootNameSpace, QueryType.dictionary))
                Else
                    ' add the new rowTables to the DataSet
                    DBDictionary(RootNameSpace).dictionaryOfflineQueries.Merge(offlineDictionaryQueryTable)
                    'save the DataSet on Disk
                    newRowStatus = DataSetToXML(DBDictionary(RootNameSpace).dictionaryOfflineQueries, RootNameSpace, GetOfflineQueryDBPath(RootNameSpace, QueryType.dictionary))
                End If
            Catch ex As Exception
                Return False
            End Try
        End If

        If Not extraFieldCommandText = "" And IsNothing(offlineDictionaryQueries) Then
            'Extra field is set but no dictionaryQueries.
            'build the extra field query  into the extraFieldOfflineQueries DataSet
            'build the table 
            Dim extraFieldQueryTable As DataTable = CreateExtraFieldQueryTable(extraFieldCommandText, ReferencedID, RootNameSpace)

            Try
                'verify that the DataSet was initiated
                If IsNothing(DBDictionary(RootNameSpace).extraFieldOfflineQueries) Then
                    'Create a new DataSet
                    DBDictionary(RootNameSpace).extraFieldOfflineQueries = New DataSet
                    'add the new rowTables to the DataSet
                    DBDictionary(RootNameSpace).extraFieldOfflineQueries.Tables.Add(extraFieldQueryTable)
                    'save the DataSet on Disk
                    newRowStatus = DataSetToXML(DBDictionary(RootNameSpace).extraFieldOfflineQueries, RootNameSpace, GetOfflineQueryDBPath(RootNameSpace, QueryType.extra))
                Else
                    'add the new rowTables to the DataSet
                    DBDictionary(RootNameSpace).extraFieldOfflineQueries.Merge(extraFieldQueryTable)
                    'save the DataSet on Disk
                    newRowStatus = DataSetToXML(DBDictionary(RootNameSpace).extraFieldOfflineQueries, RootNameSpace, GetOfflineQueryDBPath(RootNameSpace, QueryType.extra))
                End If
            Catch ex As Exception
                Return False
            End Try
        End If

        Return newRowStatus
    End Function

    ''' <summary>
    ''' create a dataTable with empty rows and Format.
    ''' </summary>
    ''' <param name="extraFieldCommandText"></param>
    ''' <param name="ReferencedID"></param>
    ''' <param name="RootNameSpace"></param>
    ''' <returns></returns>
    Private Shared Function CreateExtraFieldQueryTable(ByVal extraFieldCommandText As String, ByVal ReferencedID As Integer, ByVal RootNameSpace As String) As DataTable
        'TableName is the Name of the original Table, to be changed. tableRow Formatting
        'create a new empty Row and set the values
        Dim extraFieldQueryTable As DataTable = New DataTable
        ' ExecuteOfflineQueries looks up this exact table name, and the dictionary filter is built
        ' from it; renaming it stops replay of these rows.
        extraFieldQueryTable.TableName = "extraFieldQueries"
        extraFieldQueryTable.Columns.Add("ReferencedID", GetType(Integer)) ' set the ID from the original table with the correct ID. 
        extraFieldQueryTable.Columns.Add("Query", GetType(String))
        extraFieldQueryTable.Columns.Add("RootNameSpace", GetType(String))

        Dim extraFieldQueryRow As DataRow = extraFieldQueryTable.NewRow
        'intert the values in the extraFieldTableRowRow (row tableRow of the offline query table)
        extraFieldQueryRow("ReferencedID") = ReferencedID
        extraFieldQueryRow("Query") = extraFieldCommandText
        ' The namespace is stored with the row, so the XML file records which database the query
        ' belongs to.
        extraFieldQueryRow("RootNameSpace") = RootNameSpace
        'save the changes into the tableRow
        extraFieldQueryRow.AcceptChanges()
        'add the new tableRow to the table 
        extraFieldQueryTable.Rows.Add(extraFieldQueryRow)
        'and return it 
        Return extraFieldQueryTable
    End Function

    ''' <summary>
    ''' A table "offlineDictionaryQueryTable" with one row per dictionary query of the object with
    ''' ReferencedID; DictionaryID is filled with the new ID when the query is replayed.
    ''' </summary>
    Private Shared Function CreateDictionaryQueryTable(ByVal ReferencedID As Integer, ByVal offlineDictionaryQueries As System.Collections.ArrayList, ByVal RootNameSpace As String) As DataTable
        Dim dictionaryQueryTable As New DataTable With {.TableName = "offlineDictionaryQueryTable"}
        dictionaryQueryTable.Columns.Add("ReferencedID", GetType(Integer))
        dictionaryQueryTable.Columns.Add("DictionaryName", GetType(String))
        dictionaryQueryTable.Columns.Add("DictionaryID", GetType(Integer))
        dictionaryQueryTable.Columns.Add("Query", GetType(String))
        dictionaryQueryTable.Columns.Add("RootNameSpace", GetType(String))
        For Each query As Object In offlineDictionaryQueries
            Dim queryRow As DataRow = dictionaryQueryTable.NewRow
            queryRow("ReferencedID") = ReferencedID
            queryRow("Query") = CStr(query)
            queryRow("RootNameSpace") = RootNameSpace
            dictionaryQueryTable.Rows.Add(queryRow)
        Next
        Return dictionaryQueryTable
    End Function

#End Region


End Class
End Namespace
