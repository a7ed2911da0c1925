' Refreshes the in-memory DataSet that DBDictionary holds for a root namespace, and builds the
' requests that fetch data for it. Both GetRefreshedData overloads choose which queryStructs to
' load: either tables flagged for refresh or startup, or a list of names. They add the
' queryStructs of each chosen table's child tables and fill a new DataSet through DoTableList and
' DoSpecialQueries. RefreshDataSet applies a DataSet of fetched rows on the WPF dispatcher thread.
' It replaces newer or differing rows by primary key, merges them into dsData, calls
' ObjectCreationManager for each row and raises refreshComplete. Failures in both stages are
' logged rather than thrown.
Imports System.Threading
Imports System.Windows

Namespace DBs
    Partial Public Class DataBaseManager

#Region "Variables"

#End Region

#Region "Refresh"

        ''' <summary>
        ''' Sets dataTables in the Stock Management DB DataSet that've been updated after a certain time 
        ''' according to the WFMService's response to a request by this program 
        ''' </summary>
        ''' <param name="RootNameSpace">Root namespace of the WfM</param>
        ''' <param name="newData">Data retrieved from the WFMService (Empty except for the rows updated before the request-time)</param>
        ''' <remarks>
        ''' only updates individual rows
        ''' </remarks>
        Friend Shared Sub RefreshDataSet(ByVal RootNameSpace As String, ByVal newData As DataSet)
            ' The body runs only on the application's dispatcher thread. From any other thread the
            ' call is queued asynchronously with the same arguments and returns at once, so dsData
            ' is not yet updated when the caller continues.
            If Not Application.Current.Dispatcher.CheckAccess() Then
                Try
                    ' Only ThreadInterruptedException is swallowed here. This Try sits outside the
                    ' logging Catch below, so any other exception from queuing reaches the caller.
                    Application.Current.Dispatcher.BeginInvoke(New RefreshDataSetDelegate(AddressOf RefreshDataSet), RootNameSpace, newData)
                Catch e As ThreadInterruptedException

                End Try
            Else
                Try
                    ' A newData of Nothing, a DataSet with no tables, or an uninitialised
                    ' namespace skips the refresh with nothing logged.
                    If Not IsNothing(newData) AndAlso newData.Tables.Count > 0 AndAlso isDBInitialised(RootNameSpace) Then
                        'For each Table in newData's tables
                        For Each table_update As DataTable In newData.Tables
                            'Only tables that exist in the DB DataSet are refreshed
                            If DBDictionary(RootNameSpace).dsData.Tables.Contains(table_update.TableName) Then
                                'Find and return the table with the same name as "table_update" in the DB DataSet
                                Dim table_dsData As DataTable = DBDictionary(RootNameSpace).dsData.Tables(table_update.TableName)
                                If table_dsData.Rows.Count > 0 Then
                                    ' AcceptChanges commits every pending change in the local
                                    ' table, not only deletions. Deleted rows are removed for good
                                    ' and added or modified rows become Unchanged. This runs
                                    ' before the matching below because reading fields of a
                                    ' Deleted row throws.
                                    If table_dsData.AsEnumerable.Where(Function(x) x.RowState = DataRowState.Deleted).Any Then
                                        table_dsData.AcceptChanges() ' delete any old copies of rows
                                    End If
                                End If

                                ' A holds the incoming rows that will replace local ones. It is a
                                ' lazy query, evaluated when the loop below enumerates it.
                                Dim A As Object
                                ' Rows are joined on the first column of table_update, read as
                                ' Integer in both tables, and kept only when the incoming
                                ' ModifyTime is not null and later. Example: local id 5 at 10:00
                                ' and incoming id 5 at 10:05 is selected; incoming at 10:00 or
                                ' 09:00 is not. Incoming rows whose key has no local match never
                                ' appear in the join.
                                If table_update.Columns.Contains("ModifyTime") Then
                                    'get join
                                    Dim updates = From NewTable In table_update.AsEnumerable _
                                                  Join CurrentTable In table_dsData.AsEnumerable _
                                                  On NewTable.Field(Of Integer)(table_update.Columns(0).ColumnName) Equals CurrentTable.Field(Of Integer)(table_update.Columns(0).ColumnName) _
                                                  Select newTab = NewTable, currentTab = CurrentTable
                                    'get new entrys only
                                    Dim newr = From d In updates _
                                               Where Not d.newTab.IsNull("ModifyTime") AndAlso d.newTab.Field(Of DateTime)("ModifyTime") > d.currentTab.Field(Of DateTime)("ModifyTime") _
                                               Select d.newTab
                                    A = newr
                                Else
                                    ' DataRowComparer.Default compares every field value, so A
                                    ' holds the distinct incoming rows identical to some local
                                    ' row. Those rows are re-imported and their objects rebuilt.
                                    A = table_update.AsEnumerable.Intersect(table_dsData.AsEnumerable, DataRowComparer.Default)
                                End If


                                ' doRefresh records whether any row was taken, so the Merge and
                                ' the event below happen only when A was not empty.
                                Dim doRefresh As Boolean = False
                                ' Clone copies table_update's schema without rows. ImportRow then
                                ' copies each selected row with its values and RowState.
                                Dim table_changed As DataTable = table_update.Clone
                                'For each row in table_update that's been Updated 
                                For Each item As DataRow In A
                                    doRefresh = True
                                    table_changed.ImportRow(item)
                                    'Create or update any objects associated with the row
                                    ObjectCreationManager.CreateObjectByDataRow(item, RootNameSpace, False)
                                    'Delete the existing copy of the row
                                    Dim pk As New List(Of Object)
                                    ' Key values are read from the incoming row using the local
                                    ' table's primary key column names, so table_update must have
                                    ' columns with those names. Rows.Find needs table_dsData to
                                    ' have a primary key; without one it throws, and the outer
                                    ' Catch ends the refresh for all remaining tables.
                                    For Each column As DataColumn In table_dsData.PrimaryKey
                                        pk.Add(item(column.ColumnName))
                                    Next
                                    Dim rDelete As DataRow = table_dsData.Rows.Find(pk.ToArray)
                                    ' Rows.Remove detaches the local copy outright rather than
                                    ' marking it Deleted. The following Merge therefore adds the
                                    ' incoming row instead of combining it with the old one.
                                    If Not IsNothing(rDelete) AndAlso rDelete.Table.Equals(table_dsData) Then
                                        table_dsData.Rows.Remove(rDelete)
                                    End If
                                Next

                                If doRefresh Then
                                    'Merge the updated rows into the DB DataSet
                                    DBDictionary(RootNameSpace).dsData.Merge(table_changed)
                                    RaiseEvent refreshComplete(RootNameSpace, table_dsData.TableName)
                                End If

                                'If there are rows in table_update that aren't present in table_dsData (new row)
                                Dim B As IEnumerable(Of DataRow) = table_update.AsEnumerable.Except(table_dsData.AsEnumerable, DataRowComparer.Default)
                                If B.Any Then
                                    'Clone the dsData.Table to the table_new DataTable
                                    Dim table_new As DataTable = table_dsData.Clone
                                    'Copy the previously calculated variable to table_new DataTable
                                    B.CopyToDataTable(table_new, LoadOption.OverwriteChanges)
                                    'Add any new data to the object store
                                    For Each row As DataRow In table_new.Rows
                                        'Create or update any objects associated with the row
                                        ObjectCreationManager.CreateObjectByDataRow(row, RootNameSpace, False)
                                        'remove the existing copy of the row from table_dsData
                                        Dim pk As New List(Of Object)
                                        ' The same key lookup as above: a row whose key already
                                        ' exists locally is replaced rather than added a second
                                        ' time.
                                        For Each column As DataColumn In table_dsData.PrimaryKey
                                            pk.Add(row(column.ColumnName))
                                        Next
                                        Dim rDelete As DataRow = table_dsData.Rows.Find(pk.ToArray)
                                        If Not IsNothing(rDelete) AndAlso rDelete.Table.Equals(table_dsData) Then
                                            table_dsData.Rows.Remove(rDelete)
                                        End If
                                    Next

                                    'Merge the newly added rows into the DB DataSet
                                    DBDictionary(RootNameSpace).dsData.Merge(table_new)

                                    RaiseEvent refreshComplete(RootNameSpace, table_dsData.TableName)
                                End If

                            End If
                        Next
                    End If
                Catch ex As Exception
                    ' Any failure stops the remaining tables of newData. Tables already merged
                    ' stay merged, and the message is only logged, not rethrown.
                    LogManager.logDebug("Refresh of data failed: " & ex.Message, True, Nothing)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Selects the queryStructs flagged for refresh, or for startup when GetLoadDuringStartups
        ''' is True, and fetches them into a new DataSet. It holds RefreshLock so two calls of this
        ''' overload can't build and run their lists at the same time. The list-based overload below
        ''' does not take this lock.
        ''' </summary>
        Friend Shared Function GetRefreshedData(ByVal RootNameSpace As String, GetLoadDuringStartups As Boolean) As DataSet
            Dim retVal As New DataSet
            SyncLock RefreshLock
                Try
                    Dim newTableList As New List(Of queryStruct)
                    Dim newSpecList As New List(Of queryStruct)
                    If Not IsNothing(DBDictionary(RootNameSpace)) AndAlso Not IsNothing(DBDictionary(RootNameSpace).tableList) Then
                        For Each item As queryStruct In DBDictionary(RootNameSpace).TableList
                            ' An empty dataSetTableName falls back to tableName, so getTable below
                            ' always gets a name to look up.
                            If String.IsNullOrEmpty(item.dataSetTableName) Then item.dataSetTableName = item.tableName
                            Dim refreshTable As Boolean
                            ' A RefreshTable or loadDuringStartup of Nothing counts as False.
                            If Not IsNothing(item.RefreshTable) Then
                                refreshTable = item.RefreshTable
                            Else
                                refreshTable = False
                            End If
                            Dim loadAtStartup As Boolean
                            If Not IsNothing(item.loadDuringStartup) Then
                                loadAtStartup = item.loadDuringStartup
                            Else
                                loadAtStartup = False
                            End If
                            If refreshTable = True Or (loadAtStartup = True And GetLoadDuringStartups) Then
                                Dim dbTable As DataTable = DBDictionary(RootNameSpace).getTable(item.dataSetTableName)
                                ' Each child table of the chosen table is looked up by name. A
                                ' result with both tableName and dataSetTableName empty counts as
                                ' not found and is skipped. Children without a query go to the
                                ' plain table list, and the rest go to the special-query list.
                                If dbTable.ChildRelations.Count > 0 Then
                                    For Each child As DataRelation In dbTable.ChildRelations
                                        Dim rTable As DataTable = child.ChildTable
                                        Dim currQS As queryStruct = FindInQueryStructs(RootNameSpace, rTable.TableName)
                                        If Not (String.IsNullOrEmpty(currQS.tableName) And String.IsNullOrEmpty(currQS.dataSetTableName)) Then 'if not contains relationship, efficient.
                                            If String.IsNullOrEmpty(currQS.query) Then
                                                newTableList.Add(currQS)
                                            Else
                                                newSpecList.Add(currQS)
                                            End If
                                        End If
                                    Next
                                End If
                                ' The parent is added after its children. Nothing checks for
                                ' duplicates here, so a table reached both as a child and as a
                                ' flagged entry is added once per route.
                                newTableList.Add(item)
                            End If
                        Next
                    End If
                    ' Special queries use the same selection and child lookup, but the entry
                    ' itself always goes to newSpecList.
                    If Not IsNothing(DBDictionary(RootNameSpace)) AndAlso Not IsNothing(DBDictionary(RootNameSpace).specialQueries) Then
                        For Each item As queryStruct In DBDictionary(RootNameSpace).specialQueries
                            If String.IsNullOrEmpty(item.dataSetTableName) Then item.dataSetTableName = item.tableName
                            Dim refreshTable As Boolean
                            If Not IsNothing(item.RefreshTable) Then
                                refreshTable = item.RefreshTable
                            Else
                                refreshTable = False
                            End If
                            Dim loadAtStartup As Boolean
                            If Not IsNothing(item.loadDuringStartup) Then
                                loadAtStartup = item.loadDuringStartup
                            Else
                                loadAtStartup = False
                            End If
                            If refreshTable = True Or (loadAtStartup = True And GetLoadDuringStartups) Then ' if it's set to refresh the table then add it to the list
                                Dim dbTable As DataTable = DBDictionary(RootNameSpace).getTable(item.dataSetTableName)
                                If dbTable.ChildRelations.Count > 0 Then
                                    For Each child As DataRelation In dbTable.ChildRelations
                                        Dim rTable As DataTable = child.ChildTable
                                        Dim currQS As queryStruct = FindInQueryStructs(RootNameSpace, rTable.TableName)
                                        If Not (String.IsNullOrEmpty(currQS.tableName) And String.IsNullOrEmpty(currQS.dataSetTableName)) Then 'if not contains relationship, efficient.
                                            If String.IsNullOrEmpty(currQS.query) Then
                                                newTableList.Add(currQS)
                                            Else
                                                newSpecList.Add(currQS)
                                            End If
                                        End If
                                    Next
                                End If
                                'special query in table
                                newSpecList.Add(item)
                            End If
                        Next
                    End If
                    ' Plain tables are fetched into retVal first, then special queries.
                    DoTableList(RootNameSpace, newTableList, False, retVal, True, True)
                    DoSpecialQueries(RootNameSpace, newSpecList, False, retVal, True, True)
                    Return retVal
                Catch ex As Exception
                    ' On failure the caller still gets retVal, which may be empty or only partly
                    ' filled.
                    LogManager.logError(ex, "Could not retrieve fresh Data: ", True, False)
                    Return retVal
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Fetches the named tables and queries, plus the children of each, into a new DataSet. It
        ''' has no declared return type, so it returns an Object holding that DataSet, and it does
        ''' not take RefreshLock. A tableList of Nothing yields an empty DataSet.
        ''' </summary>
        Friend Shared Function GetRefreshedData(ByVal RootNameSpace As String, ByVal tableList As List(Of String))
            Dim retVal As New DataSet
            Try
                If Not IsNothing(tableList) Then
                    'get or create the new list to refresh
                    Dim newTableList As New List(Of queryStruct)
                    Dim newSpecList As New List(Of queryStruct)
                    'Get the data for each table in the list
                    For Each item As String In tableList
                        ' Empty names are skipped, and a name with no matching queryStruct is
                        ' skipped by the check below.
                        If item <> "" Then
                            'get the Query
                            Dim qStruct As queryStruct = FindInQueryStructs(RootNameSpace, item)
                            'check that the querystruct is valid
                            If Not (String.IsNullOrEmpty(qStruct.tableName) And String.IsNullOrEmpty(qStruct.dataSetTableName)) Then
                                ' An entry without a query is fetched as a plain table, and one
                                ' with a query as a special query.
                                If String.IsNullOrEmpty(qStruct.query) Then 'this will add related tables should they be required.
                                    ' The two names are filled from each other before getTable and
                                    ' before the Contains checks, so a struct with only one name
                                    ' still resolves.
                                    If String.IsNullOrEmpty(qStruct.dataSetTableName) Then
                                        qStruct.dataSetTableName = qStruct.tableName
                                    ElseIf String.IsNullOrEmpty(qStruct.tableName) Then
                                        qStruct.tableName = qStruct.dataSetTableName
                                    End If
                                    Dim dbTable As DataTable = DBDictionary(RootNameSpace).getTable(qStruct.dataSetTableName)
                                    If dbTable.ChildRelations.Count > 0 Then
                                        For Each child As DataRelation In dbTable.ChildRelations
                                            Dim rTable As DataTable = child.ChildTable
                                            Dim currQS As queryStruct = FindInQueryStructs(RootNameSpace, rTable.TableName)
                                            If Not (String.IsNullOrEmpty(currQS.tableName) And String.IsNullOrEmpty(currQS.dataSetTableName)) Then 'if not contains relationship, efficient.
                                                If String.IsNullOrEmpty(currQS.query) Then
                                                    ' The Contains checks skip entries already in a
                                                    ' list, so a child shared by several requested
                                                    ' tables is added only once.
                                                    If Not newTableList.Contains(currQS) Then newTableList.Add(currQS)
                                                Else
                                                    If Not newSpecList.Contains(currQS) Then newSpecList.Add(currQS)
                                                End If
                                            End If
                                        Next
                                    End If
                                    If Not newTableList.Contains(qStruct) Then newTableList.Add(qStruct)
                                Else
                                    If String.IsNullOrEmpty(qStruct.dataSetTableName) Then
                                        qStruct.dataSetTableName = qStruct.tableName
                                    ElseIf String.IsNullOrEmpty(qStruct.tableName) Then
                                        qStruct.tableName = qStruct.dataSetTableName
                                    End If
                                    Dim dbTable As DataTable = DBDictionary(RootNameSpace).getTable(qStruct.dataSetTableName)
                                    If dbTable.ChildRelations.Count > 0 Then
                                        For Each child As DataRelation In dbTable.ChildRelations
                                            Dim rTable As DataTable = child.ChildTable
                                            Dim currQS As queryStruct = FindInQueryStructs(RootNameSpace, rTable.TableName)
                                            If Not (String.IsNullOrEmpty(currQS.tableName) And String.IsNullOrEmpty(currQS.dataSetTableName)) Then 'if not contains relationship, efficient.
                                                If String.IsNullOrEmpty(currQS.query) Then
                                                    If Not newTableList.Contains(currQS) Then newTableList.Add(currQS)
                                                Else
                                                    If Not newSpecList.Contains(currQS) Then newSpecList.Add(currQS)
                                                End If
                                            End If
                                        Next
                                    End If
                                    ' As in the table branch, children are added before the entry
                                    ' itself.
                                    If Not newSpecList.Contains(qStruct) Then newSpecList.Add(qStruct)
                                End If
                            End If
                        End If
                    Next
                    ' Both lists are fetched only after the whole name list has been processed.
                    DoTableList(RootNameSpace, newTableList, False, retVal, True, True)
                    DoSpecialQueries(RootNameSpace, newSpecList, False, retVal, True, True)
                End If
                Return retVal
            Catch ex As Exception
                ' On failure the DataSet is returned as filled so far.
                LogManager.logError(ex, "Could not retrieve fresh Data from tableList: ", True, False)
                Return retVal
            End Try
        End Function

#End Region


#Region "Properties"

#End Region
    End Class
End Namespace
