' Declares the data carriers, enums and event delegate types used by DataBaseManager, and adds
' helpers for "_Extra" companion tables. GetExtraFields checks that a companion table is named in
' the namespace's cached table lists, collects its foreign keys to Dictionary through
' TestForDictionaryReferences, loads either one row or only the schema over the Standard or WiWa
' connection, and adds an empty clone of that schema to the shared dsData. GetExtraFieldCommands
' turns such a table's columns into Insert, Update and Delete SQL templates whose {n} format
' placeholders are column indexes. The helpers share state through the DBDictionary entry for the
' given RootNameSpace.
Imports System.Data.SqlClient, System.Threading, System.Data, System.Globalization, BrisaTec, System.Timers, System.Xml, BrisaTec.ERPDb
Imports System.Text
Imports System.Windows.Threading
Imports BrisaTec.MasterDb
Imports BrisaTec.DBs.DataBaseManager.DBScheme
Imports BrisaTec.GeneralExtensions


Namespace DBs
Partial Public Class DataBaseManager
#Region "Subclasses "
    Public Structure queryStruct
        Public query As String
        Public tableName As String
        Public dataSetTableName As String
        Public loadDuringStartup As Boolean
        Public dataBaseType As DataBaseType?
        Public RelationObject As Object
        Public loadTopItems As Integer
        Public RefreshTable As Boolean
        Public doNotSaveInLocalObjectList As Boolean
        Private _databaseScheme As DBScheme
        ''' <summary>
        ''' An unset scheme reads as dbo, the enum's first member, and the getter's fallback is dbo
        ''' as well.
        ''' </summary>
        Public Property databaseScheme As DBScheme
            Get
                If Not IsNothing(_databaseScheme) Then
                    Return _databaseScheme
                Else
                    Return DBScheme.dbo
                End If
            End Get
            Set(value As DBScheme)
                If Not IsNothing(value) Then
                    _databaseScheme = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Wraps the scheme name in square brackets for use in SQL text, e.g. med gives "[med]".
        ''' </summary>
        Public ReadOnly Property databaseSchemeName As String
            Get
                Return "[" & databaseScheme.ToString() & "]"
            End Get
        End Property
    End Structure
    Public Class DBStates
        Public isDBInitialised As Boolean
        Public isInitInProgress As Boolean
        Public isLicenseFree As Boolean
        Public lastLicenseCheck As Date
    End Class
    Public Enum DBScheme
        dbo
        med
        stat
        exe
    End Enum
    ''' <summary>
    ''' Access and remote are aliases sharing the values of Standard and WiWa, so they compare equal
    ''' to them.
    ''' </summary>
    Public Enum DataBaseType
        Standard
        WiWa
        ''' <summary>The database of ConnectionString (Access or SQL Server), as Standard.</summary>
        Access = Standard
        ''' <summary>The database of WiWaConnectionString, as WiWa.</summary>
        remote = WiWa
    End Enum
    Public Structure ProgressMessage
        Public message As String
        Public current As Integer
        Public total As Integer
    End Structure
    Friend Enum QueryType
        write
        update
        delete
        extra
        dictionary
    End Enum
    Public Delegate Sub RefreshDataSetDelegate(RootNameSpace As String, newData As DataSet)
    Public Delegate Sub allOfflineEventHandler()
    Public Delegate Sub allOnlineEventHandler()
    Public Delegate Sub connectionStringOfflineEventHandler(connectionString As String)
    Public Delegate Sub connectionStringOnlineEventHandler(connectionString As String)
    Public Delegate Sub dataBaseInitializedEventHandler(RootNameSpace As String)
    ''' <summary>
    ''' ByRef lets a handler change the caller's ProgressMessage, which as a structure would
    ''' otherwise be passed as a copy.
    ''' </summary>
    Public Delegate Sub progressMessageEventEventHandler(ByRef msg As ProgressMessage)
    Public Delegate Sub refreshCompleteEventHandler(RootNameSpace As String, tableName As String)
#End Region
    ''' <summary>
    ''' Returns a DataSet holding the companion table "&lt;tableName&gt;_Extra" (one row when
    ''' referencedID is given and getData is True, otherwise only its columns) plus, when any are
    ''' found, a "ConstraintList" table of its foreign keys to Dictionary; returns Nothing when the
    ''' companion table isn't listed or the load yields no columns.
    ''' </summary>
    Public Shared Function GetExtraFields(referencedID As Integer?, tableName As String, getData As Boolean, RootNameSpace As String) As DataSet

        ' Every later step indexes DBDictionary(RootNameSpace) and one of its table lists, so
        ' empty names, an unknown namespace, or neither list being cached end the call early.
        If String.IsNullOrEmpty(RootNameSpace) OrElse String.IsNullOrEmpty(tableName) OrElse Not (DBDictionary.ContainsKey(RootNameSpace)) OrElse (Not (DBDictionary(RootNameSpace).dsData.Tables.Contains("TableList_" & DBDictionary(RootNameSpace).TableName)) And Not (DBDictionary(RootNameSpace).dsData.Tables.Contains("TableList_WiWa"))) Then Return Nothing


        Dim referencedData As New DataSet
        ' e.g. tableName "Orders" gives "Orders_Extra", whose key column the queries below take to
        ' be "Orders_ExtraID".
        Dim extraFieldTable As String = tableName & "_Extra"


        ' The Standard list is tried first; if it exists but lacks the companion table, control
        ' falls through to the WiWa list.
        If DBDictionary(RootNameSpace).dsData.Tables.Contains("TableList_" & DBDictionary(RootNameSpace).TableName) Then 'Config For Standard
            Dim searchResult As DataRow() = DBDictionary(RootNameSpace).dsData.Tables("TableList_" & DBDictionary(RootNameSpace).TableName).Select("TABLE_NAME = '" & extraFieldTable & "'")
            If Not IsNothing(searchResult) AndAlso searchResult.Count > 0 Then
                Dim constraint As DataSet = TestForDictionaryReferences(extraFieldTable, RootNameSpace)
                If Not IsNothing(constraint) AndAlso Not IsNothing(constraint.Tables("ConstraintList")) Then referencedData.Tables.Add(constraint.Tables("ConstraintList").Copy)

                ' With an ID only the matching row is read, e.g. ID 5 gives "WHERE Orders_ExtraID
                ' = 5"; without one, the always-false condition returns no rows but still yields
                ' the column schema.
                If referencedID.HasValue And getData Then

                    DBtoDataSet("SELECT * FROM " & extraFieldTable & " WHERE " & extraFieldTable & "ID = " & referencedID.Value, extraFieldTable, RootNameSpace, DBDictionary(RootNameSpace).config.ConnectionString, referencedData, True, IsolationLevel.ReadCommitted)
                Else
                    DBtoDataSet("SELECT * FROM " & extraFieldTable & " WHERE 'TRUE' = 'FALSE'", extraFieldTable, RootNameSpace, DBDictionary(RootNameSpace).config.ConnectionString, referencedData, True, IsolationLevel.ReadCommitted)
                End If

                ' A table found in the Standard list ends the search here even when loading
                ' produced no columns; the WiWa list is then not tried.
                If referencedData.Tables.Contains(extraFieldTable) AndAlso referencedData.Tables(extraFieldTable).Columns.Count > 0 Then

                    ' Only an empty clone goes into the shared dsData, so the cache learns the
                    ' schema without holding row data, and an existing entry is left untouched.
                    Dim newtab As DataTable = referencedData.Tables(extraFieldTable).Clone
                    newtab.TableName = extraFieldTable
                    If Not DBDictionary(RootNameSpace).dsData.Tables.Contains(extraFieldTable) Then
                        DBDictionary(RootNameSpace).dsData.Tables.Add(newtab)
                    End If
                    Return referencedData

                Else
                    Return Nothing

                End If
            End If

        End If

        ' Same steps as the Standard branch, but loading through WiWaConnectionString.
        If DBDictionary(RootNameSpace).dsData.Tables.Contains("TableList_Wiwa") Then 'Config For Wiwa
            Dim searchResult2 As DataRow() = DBDictionary(RootNameSpace).dsData.Tables("TableList_Wiwa").Select("TABLE_NAME = '" & extraFieldTable & "'")
            If Not IsNothing(searchResult2) AndAlso searchResult2.Count > 0 Then
                Dim cons As DataSet = TestForDictionaryReferences(extraFieldTable, RootNameSpace)
                If Not IsNothing(cons) AndAlso Not IsNothing(cons.Tables("ConstraintList")) Then referencedData.Tables.Add(cons.Tables("ConstraintList").Copy)
                If referencedID.HasValue And getData Then
                    DBtoDataSet("SELECT * FROM " & extraFieldTable & " WHERE " & extraFieldTable & "ID = " & referencedID.Value, extraFieldTable, RootNameSpace, DBDictionary(RootNameSpace).config.WiWaConnectionString, referencedData, True, IsolationLevel.ReadCommitted)

                Else
                    DBtoDataSet("SELECT * FROM " & extraFieldTable & " WHERE 'TRUE' = 'FALSE'", extraFieldTable, RootNameSpace, DBDictionary(RootNameSpace).config.WiWaConnectionString, referencedData, True, IsolationLevel.ReadCommitted)

                End If

                If referencedData.Tables.Contains(extraFieldTable) AndAlso referencedData.Tables(extraFieldTable).Columns.Count > 0 Then

                    Dim newtab As DataTable = referencedData.Tables(extraFieldTable).Clone
                    newtab.TableName = extraFieldTable
                    If Not DBDictionary(RootNameSpace).dsData.Tables.Contains(extraFieldTable) Then DBDictionary(RootNameSpace).dsData.Tables.Add(newtab)
                    Return referencedData

                Else
                    Return Nothing

                End If

            End If

        End If

        ' Reached when no cached table list names the companion table.
        Return Nothing


    End Function
    ''' <summary>
    ''' Collects rows of the cached ConstraintList whose foreign key runs from tabname to the
    ''' Dictionary table; returns Nothing after a debug log when no ConstraintList is cached, and a
    ''' DataSet without tables when nothing matches.
    ''' </summary>
    Private Shared Function TestForDictionaryReferences(tabname As String, RootNameSpace As String) As DataSet
        Dim newtab As New DataTable
        Dim constraintList As DataTable = New DataTable
        If Not DBDictionary(RootNameSpace).dsData.Tables.Contains("ConstraintList") Then
            LogManager.logDebug("DictionaryReferences cannot be loaded, ConstraintList is nothing.", True, Nothing)
            Return Nothing
        End If
        ' Clone copies the columns and the name "ConstraintList", which callers look up in the
        ' returned DataSet.
        constraintList = DBDictionary(RootNameSpace).dsData.Tables("ConstraintList").Clone
        Dim constraintData As New DataSet
        For Each row As DataRow In DBDictionary(RootNameSpace).dsData.Tables("ConstraintList").Rows
            If row("FK_TABLE_NAME") = tabname AndAlso row("PK_TABLE_NAME") = "Dictionary" Then
                ' A constraint name already imported is skipped, so rows repeating the same
                ' FK_NAME yield a single entry.
                If constraintList.Select(("FK_NAME = '" & row("FK_NAME")) & "'").Count = 0 Then constraintList.ImportRow(row)
            End If
        Next
        ' The table is added only when it has rows, which is why GetExtraFields checks
        ' Tables("ConstraintList") for Nothing.
        If constraintList.Rows.Count > 0 Then constraintData.Tables.Add(constraintList)


        Return constraintData
    End Function
    ''' <summary>
    ''' Builds a "Commands" table with three rows, Insert, Update and Delete, each holding SQL text
    ''' with {n} placeholders numbered by column index; returns Nothing for a null table.
    ''' </summary>
    Public Shared Function GetExtraFieldCommands(extraFieldTable As DataTable, tableName As String, RootNameSpace As String) As DataTable
        Dim commandsTable As New DataTable()
        commandsTable.TableName = "Commands"
        commandsTable.Columns.Add(New DataColumn("CommandType", GetType(String)))
        commandsTable.Columns.Add(New DataColumn("CommandText", GetType(String)))

        If Not IsNothing(extraFieldTable) Then
            Dim Update1 As DataRow = Nothing
            Dim Update2 As DataRow = Nothing
            Dim Update3 As DataRow = Nothing
            Dim i As Integer
            Dim insertCommand As New StringBuilder("INSERT INTO " & tableName & " (") '(Value1, Value2) VALUES ({0},{1})
            Dim insertValues As New StringBuilder("")
            Dim updateCommand As New StringBuilder("UPDATE " & tableName & " SET ")
            Dim updateValues As New StringBuilder("")
            ' The first primary-key column identifies the row; an empty PrimaryKey array makes
            ' this index throw.
            Dim primeKey As String = extraFieldTable.PrimaryKey(0).ColumnName
            Dim IDInd As Integer = extraFieldTable.Columns.IndexOf(extraFieldTable.PrimaryKey(0).ColumnName)
            For i = 0 To extraFieldTable.Columns.Count - 1
                Dim col As DataColumn = extraFieldTable.Columns.Item(i)
                Dim columnIndex As Integer = extraFieldTable.Columns.IndexOf(col.ColumnName)
                ' The key column supplies the update's WHERE clause, using its own index as
                ' placeholder.
                If i = IDInd Then updateValues.Append(" WHERE " & primeKey & " = {" & columnIndex & "}")

                ' Each column but the last is followed by ", "; the key is left out of SET but
                ' kept in the insert list.
                If i <> extraFieldTable.Columns.Count - 1 Then
                    Dim valType As String = col.DataType.Name
                    If col.ColumnName <> primeKey Then updateCommand.Append(col.ColumnName & " = {" & columnIndex & "}, ")
                    insertValues.Append("{" & columnIndex & "}, ")
                    insertCommand.Append(col.ColumnName & ", ")

                Else

                    Dim valType As String = col.DataType.Name


                    ' Worked example, tableName "Orders_Extra" with columns Orders_ExtraID, Color,
                    ' Size: insert becomes "INSERT INTO Orders_Extra (Orders_ExtraID, Color, Size)
                    ' VALUES ({0}, {1}, {2})" and update "UPDATE Orders_Extra SET Color = {1},
                    ' Size = {2}  WHERE Orders_ExtraID = {0}".
                    If col.ColumnName <> tableName & "ID" Then
                        updateCommand.Append(col.ColumnName & " = {" & columnIndex & "} ")
                        insertValues.Append("{" & columnIndex & "})")
                        insertCommand.Append(col.ColumnName & ") VALUES (")
                    Else
                        ' When the last column is named tableName & "ID" it is dropped: the
                        ' trailing ", " is trimmed from each builder before the lists are closed,
                        ' so the insert then omits that column.
                        updateCommand.Remove(updateCommand.Length - 2, 2)
                        insertValues.Remove(insertValues.Length - 2, 2)
                        insertCommand.Remove(insertCommand.Length - 2, 2)
                        insertCommand.Append(") VALUES (")
                        insertValues.Append(")")
                    End If

                End If

            Next
            insertCommand.Append(insertValues)
            updateCommand.Append(updateValues)
            Update1 = commandsTable.NewRow
            Update1("CommandType") = "Insert"
            Update1("CommandText") = insertCommand.ToString
            commandsTable.Rows.Add(Update1)

            Update2 = commandsTable.NewRow
            Update2("CommandType") = "Update"
            Update2("CommandText") = updateCommand

            commandsTable.Rows.Add(Update2)


            Update3 = commandsTable.NewRow
            Update3("CommandType") = "Delete"
            ' The delete uses placeholder {0} whatever index the key column has.
            Update3("CommandText") = "DELETE FROM " & tableName & " WHERE " & extraFieldTable.PrimaryKey(0).ColumnName & " = {0}"
            commandsTable.Rows.Add(Update3)
            Return commandsTable
        Else
            Return Nothing
        End If
    End Function




End Class

End Namespace
