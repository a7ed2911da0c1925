' Loads configured queries into datasets, checks single values against a table's column schema,
' and writes changed extra-field rows through a caller-supplied SQL command. DoSpecialQueries
' chooses the standard or WiWa connection string for each query. It sends the raw query text when
' that string starts with "Provider", and a query built by BuildSQLServerQuery otherwise. Validate
' reads column types and lengths from the shared DBDictionary entry, and decimal precision and
' scale from the "ColumnList" table. SaveExtraFields fills an insert or update template from
' GetExtraFieldCommands with parameter names and runs it only on a connection the caller has
' already opened.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports BrisaTec.DataSets

Namespace DBs
Partial Public Class DataBaseManager

    ''' <summary>
    ''' A query is loaded only when its loadDuringStartup is True, when createLocal is set, or when
    ''' a targetDataset is passed. targetDataset is handed ByRef through to DBtoDataSet for each
    ''' loaded query. Queries that are not loaded still reach SetDBRelation at the end of each pass.
    ''' </summary>
    Public Shared Sub DoSpecialQueries(RootNameSpace As String, ByVal specialQueries As List(Of queryStruct), _
                                       Optional createLocal As Boolean = False, _
                                       Optional ByRef targetDataset As DataSet = Nothing, _
                                       Optional onlyOnline As Boolean = False, _
                                       Optional useModifyTimeInsteadOfID As Boolean = False)
        ' Both connection strings are read once before the loop. They are reused for every query
        ' of the matching database type.
        Dim configString As String = DBDictionary(RootNameSpace).Config.ConnectionString
        Dim configWiWaString As String = DBDictionary(RootNameSpace).Config.WiWaConnectionString

        ' The counter advances for every query, loaded or skipped, so progress runs 1..Count. For
        ' example, the third of five queries reports 3/5 even if the first two were skipped.
        Dim counter As Integer = 0
        For Each specialQuery In specialQueries
            counter += 1
            Dim tableName = specialQuery.tableName
            ' A non-empty dataSetTableName overrides the table name used for the progress text and
            ' the dataset table. The "not found" error further down still reports
            ' specialQuery.tableName.
            If Not String.IsNullOrEmpty(specialQuery.dataSetTableName) Then
                tableName = specialQuery.dataSetTableName
            End If
            If ((Not IsNothing(specialQuery.loadDuringStartup)) AndAlso specialQuery.loadDuringStartup = True) Or createLocal Or (Not IsNothing(targetDataset)) Then
                If ProgressMessagesEnabled Then
                    RaiseEvent progressMessageEvent(New ProgressMessage With _
                                                    {.message = "Lade Tabelle " & translateTableName(tableName, "") & " ...", _
                                                     .current = counter, .total = specialQueries.Count})
                    If _logDebug Then
                        LogManager.logDebug("Lade Tabelle " & translateTableName(tableName, "") & " ...", True, Nothing)
                    End If
                End If
                ' When no database type is given, FindInTableList decides it before the Select
                ' below. Whatever it returns picks the branch, and a value matching neither case
                ' ends in the error branch.
                If IsNothing(specialQuery.dataBaseType) Then
                    If _logDebug Then
                        LogManager.logDebug("No specific database set, trying to find it in either database: " & tableName, True, Nothing)
                    End If
                    specialQuery.dataBaseType = FindInTableList(RootNameSpace, specialQuery)
                End If

                ' Connection strings starting with "Provider" get specialQuery.query unchanged.
                ' All others get a query built by BuildSQLServerQuery, which also receives
                ' useModifyTimeInsteadOfID. Both paths use ReadCommitted isolation.
                Select Case specialQuery.dataBaseType
                    Case DataBaseType.Standard
                        If configString.StartsWith("Provider") Then
                            DBtoDataSet(specialQuery.query, tableName, RootNameSpace, configString, targetDataset, True, IsolationLevel.ReadCommitted)
                        Else
                            DBtoDataSet(BuildSQLServerQuery(RootNameSpace, specialQuery, True, "", 0, 0, useModifyTimeInsteadOfID), tableName, RootNameSpace, configString, targetDataset, True, IsolationLevel.ReadCommitted)
                        End If
                    Case DataBaseType.WiWa
                        If configWiWaString.StartsWith("Provider") Then
                            DBtoDataSet(specialQuery.query, tableName, RootNameSpace, configWiWaString, targetDataset, True, IsolationLevel.ReadCommitted)
                        Else
                            DBtoDataSet(BuildSQLServerQuery(RootNameSpace, specialQuery, True, "", 0, 0, useModifyTimeInsteadOfID), tableName, RootNameSpace, configWiWaString, targetDataset, True, IsolationLevel.ReadCommitted)
                        End If
                    ' An unknown database type only logs an error. The loop then continues with
                    ' SetDBRelation and the next query.
                    Case Else
                        LogManager.logError(Nothing, "Table " & specialQuery.tableName & " was not found in any DataBase", True, False)
                End Select

            End If
            ' Runs for every query in the list, including those skipped by the load condition or
            ' ending in the error branch.
            SetDBRelation(RootNameSpace, specialQuery)
        Next
    End Sub

    ''' <summary>
    ''' Validate Data against dataset schema
    ''' </summary>
    ''' <returns>String with validation error, best put it in a messagebox. ("" = ok)</returns>
    Public Shared Function Validate(RootNameSpace As String, ColName As String, TableName As String, value As Object) As String
        ' A missing table, column or namespace is treated as valid and returns "". So does an
        ' uninitialised database, an unknown table or an unknown column, via the final Return.
        If IsNothing(TableName) Or IsNothing(ColName) Or IsNothing(RootNameSpace) Then
            Return ""
        End If
        Dim ret As String
        If isDBInitialised(RootNameSpace) Then
            If DBDictionary(RootNameSpace).dsData.Tables.Contains(TableName) AndAlso DBDictionary(RootNameSpace).getTable(TableName).Columns.Contains(ColName) Then
                Dim col As DataColumn = DBDictionary(RootNameSpace).getTable(TableName).Columns(ColName)
                ' Only Nothing counts as null here. DBNull.Value is not Nothing, so it reaches the
                ' type comparison and fails it with "Datatype mismatch".
                If Not col.AllowDBNull And IsNothing(value) Then
                    ret = "NULL Wert für dieses Feld nicht erlaubt." & Environment.NewLine & "NULL not allowed"
                ElseIf IsNothing(value) Then
                    ret = ""
                ElseIf value.GetType Is col.DataType Then
                    Select Case col.DataType
                        'Strings
                        Case GetType(String)
                            ' For non-nullable string columns, an empty string is rejected as if
                            ' it were NULL. Otherwise the length is compared with the column's
                            ' MaxLength.
                            If Not col.AllowDBNull And String.IsNullOrEmpty(value) Then
                                ret = "NULL Wert für dieses Feld nicht erlaubt." & Environment.NewLine & "NULL not allowed"
                            ElseIf value.Length <= col.MaxLength Then
                                ret = ""
                            Else
                                ret = "Feld nicht groß genug, um alle Informationen zu speichern." & Environment.NewLine & "String value too long"
                            End If
                            'Integers
                        Case GetType(Integer)
                            ' On non-nullable Integer columns, -1 is treated as a NULL marker. Any
                            ' other Integer passes, because the value is already an Integer and
                            ' TryParse succeeds.
                            If Not col.AllowDBNull And (IsNothing(value) Or value = -1) Then
                                ret = "NULL Wert für dieses Feld nicht erlaubt." & Environment.NewLine & "NULL not allowed"
                            Else
                                Dim i As Integer
                                If Integer.TryParse(value, i) Then
                                    ret = ""
                                Else
                                    ret = "Dies ist keine gültige Ganzzahl." & Environment.NewLine & "Integer parsing error, not a valid integer"
                                End If
                            End If
                            'Decimals
                        Case GetType(Decimal)
                            If Not col.AllowDBNull And IsNothing(value) Then
                                ret = "NULL Wert für dieses Feld nicht erlaubt." & Environment.NewLine & "NULL not allowed"
                            Else
                                Dim d As Decimal
                                If Decimal.TryParse(value, d) Then
                                    ' Precision and scale come from the "ColumnList" table rather
                                    ' than the DataColumn. If that table, the matching row or its
                                    ' columns are absent, the parsed decimal is accepted at the
                                    ' ret = "" below.
                                    Dim dTable As DataTable = getTable("ColumnList", RootNameSpace, "", 0, 0)
                                    If Not IsNothing(dTable) Then
                                        ' The filter is built by concatenating the table and
                                        ' column names into a DataTable.Select expression.
                                        Dim filterQ As String = "TABLE_NAME = '" & TableName & "' AND COLUMN_NAME = '" & ColName & "'"
                                        Dim selectedRows = dTable.Select(filterQ)
                                        If Not IsNothing(selectedRows) AndAlso (selectedRows.Count = 1 And dTable.Columns.Contains("NUMERIC_SCALE") And dTable.Columns.Contains("NUMERIC_PRECISION")) Then
                                            'Only validating against one entry due to possibility of multiple values. 
                                            'Those will be validated against the DB anyways.
                                            Dim scale As Integer? = If(IsDBNull(selectedRows(0)("NUMERIC_SCALE")), Nothing, selectedRows(0)("NUMERIC_SCALE"))
                                            Dim precision As Integer = -1
                                            ' A DBNull scale or a precision that cannot be parsed
                                            ' skips the range check, and the value is accepted.
                                            If scale IsNot Nothing And Integer.TryParse(If(IsDBNull(selectedRows(0)("NUMERIC_PRECISION")), Nothing, selectedRows(0)("NUMERIC_PRECISION")), precision) Then
                                                ' Digits allowed before the separator equal
                                                ' precision minus scale. For example, precision 5
                                                ' and scale 2 give 3 integer digits.
                                                Dim [integer] As Integer = precision - scale
                                                Dim sep As String = System.Globalization.NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator
                                                d = Math.Abs(d)
                                                ' Worked through with "." as separator: -123.45
                                                ' becomes 123.45, giving 3 digits before and 2
                                                ' after, 5 in total. That passes for precision 5 and
                                                ' scale 2. The value 1234.5 has 4 digits before the
                                                ' separator and is rejected.
                                                Dim digitsAfterSeparator As Integer = If(d.ToString.IndexOf(sep) > 0, d.ToString.Substring(d.ToString.IndexOf(sep) + 1).Length, 0)
                                                Dim digitsBeforeSeparator As Integer = If(d.ToString.IndexOf(sep) > 0, d.ToString.Remove(d.ToString.IndexOf(sep)).Length, d.ToString.Length)
                                                If Not d.ToString.Replace(sep, "").Length > precision AndAlso digitsBeforeSeparator <= [integer] AndAlso digitsAfterSeparator <= scale Then
                                                    ret = ""
                                                Else
                                                    ret = "Der Wert, den Sie eingegeben haben, ist zu groß. Max.. " & scale & " Nachkommastellen, Max " & [integer] & " Ganzzahlen, Max. " & precision & " Stellen insgesamt." & Environment.NewLine & "Decimal overflow error. The number you entered is too large. Scale:" & scale & ", Integer:" & [integer] & " Precision:" & precision
                                                End If
                                                ' Returns at once so the general ret = "" after the
                                                ' block cannot override the range result.
                                                Return ret
                                            End If
                                        End If
                                    End If
                                    ret = ""
                                Else
                                    ret = "Dies ist keine für dieses Feld zugelassene Dezimalzahl" & Environment.NewLine & "Decimal parsing error, no valid decimal format."
                                End If
                            End If
                            'DateTime
                        Case GetType(DateTime)
                            ' On non-nullable DateTime columns, the default DateTime value is
                            ' treated as NULL.
                            If Not col.AllowDBNull And (IsNothing(value) Or Equals(value, New DateTime)) Then
                                ret = "NULL Wert für dieses Feld nicht erlaubt." & Environment.NewLine & "NULL not allowed"
                            Else
                                Dim d As DateTime
                                If DateTime.TryParse(value.ToString, d) Then
                                    ret = ""
                                Else
                                    ret = "Dies ist kein gültiges Datum." & Environment.NewLine & "DateTime parsing error, no valid datetime format."
                                End If
                            End If
                        ' Column types other than String, Integer, Decimal and DateTime pass once
                        ' the type matches.
                        Case Else
                            ret = ""
                    End Select
                Else
                    ret = "Feld entspricht nicht dem richtigen Datentyp." & Environment.NewLine & "Datatype mismatch"
                End If
                Return ret
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Builds the UPDATE or INSERT command for the changed ExtraFields row and executes it
    ''' </summary>
    ''' <remarks>Assume that extraFieldRow.RowState is Modified or Added, 
    ''' otherwise commandText and changes cannot be extracted correctly </remarks>
    Friend Shared Sub SaveExtraFields(ByVal extraFieldRow As DataRow, tableName As String, _
                               ByVal cmd As SqlClient.SqlCommand, _
                               ByVal RootNameSpace As String)
        Try
            ' The row's table must have a column named after the table plus "ID", with a
            ' non-DBNull value, and tableName must be non-empty. Otherwise only an error is
            ' logged.
            If (Not IsNothing(extraFieldRow) AndAlso Not IsDBNull(extraFieldRow(extraFieldRow.Table.TableName & "ID"))) And Not String.IsNullOrEmpty(tableName) Then
                ' The "_Extra" suffix is added at most once. "Customer" becomes "Customer_Extra",
                ' and "Customer_Extra" stays as it is.
                If Not tableName.EndsWith("_Extra") Then tableName &= "_Extra"
                Dim valueList As New List(Of Object)
                ' Each column value is converted according to its .NET type name. Values that
                ' cannot be parsed become DBNull. List order follows column order, so the value at
                ' index i belongs to column i.
                For i As Integer = 0 To extraFieldRow.ItemArray.Count - 1
                    Select Case extraFieldRow.Table.Columns(i).DataType.Name
                        Case "Int32"
                            If IsDBNull(extraFieldRow.ItemArray(i)) Then
                                valueList.Add(DBNull.Value)
                            Else
                                Dim number As New Integer
                                If Integer.TryParse(extraFieldRow(i), number) Then
                                    valueList.Add(number)
                                Else
                                    valueList.Add(DBNull.Value)
                                End If
                            End If
                        Case "Decimal"
                            If IsDBNull(extraFieldRow.ItemArray(i)) Then
                                valueList.Add(DBNull.Value)
                            Else
                                Dim number As New Decimal
                                If Decimal.TryParse(extraFieldRow(i), number) Then
                                    valueList.Add(CDec(number))
                                Else
                                    valueList.Add(DBNull.Value)
                                End If
                            End If
                        Case "String"
                            If IsDBNull(extraFieldRow.ItemArray(i)) Then
                                valueList.Add(DBNull.Value)
                            Else
                                valueList.Add(CStr(extraFieldRow(i)))
                            End If
                        Case "DateTime"
                            If IsDBNull(extraFieldRow.ItemArray(i)) Then
                                valueList.Add(DBNull.Value)
                            Else
                                Dim dat As DateTime = extraFieldRow.ItemArray(i)
                                valueList.Add(dat)
                            End If
                        Case "Boolean"
                            If IsDBNull(extraFieldRow.ItemArray(i)) Then
                                valueList.Add(DBNull.Value)
                            Else
                                Dim ok As New Boolean
                                If Boolean.TryParse(extraFieldRow(i), ok) Then
                                    valueList.Add(ok)
                                Else
                                    valueList.Add(DBNull.Value)
                                End If
                            End If
                        Case Else
                            valueList.Add(extraFieldRow(i))
                    End Select
                Next
                Dim parameterNames As New List(Of Object)
                Dim extraParameters As New List(Of SqlClient.SqlParameter)
                For i As Integer = 0 To valueList.Count - 1
                    Dim value As Object = valueList(i)
                    ' Parameters are named @ExtraField0, @ExtraField1 and so on by column index.
                    ' The names are passed as String.Format arguments, so placeholder {i} in the
                    ' template receives the parameter for column i.
                    Dim param As New SqlClient.SqlParameter("@ExtraField" & i, value)
                    extraParameters.Add(param)
                    parameterNames.Add(param.ParameterName)
                Next
                ' An Added row uses the "Insert" template, and any other state uses "Update". If
                ' no matching template row exists, the (0) index throws and the outer Catch logs
                ' it. If commandTable is Nothing, cmd keeps its previous CommandText.
                Dim commandTable As DataTable = GetExtraFieldCommands(extraFieldRow.Table, tableName, RootNameSpace)
                If Not IsNothing(commandTable) Then
                    If extraFieldRow.RowState = DataRowState.Added Then
                        cmd.CommandText = (String.Format(commandTable.Select("CommandType = 'Insert'")(0)("CommandText").ToString, parameterNames.ToArray))
                    Else
                        cmd.CommandText = (String.Format(commandTable.Select("CommandType = 'Update'")(0)("CommandText").ToString, parameterNames.ToArray))
                    End If
                End If
                ' The command runs only on a connection the caller has already opened. The caller
                ' therefore owns the connection and any transaction. SCOPE_IDENTITY is appended,
                ' and its scalar result is only logged.
                If cmd.Connection.State = ConnectionState.Open Then
                    cmd.CommandText &= "; SELECT SCOPE_IDENTITY() AS ID"
                    LogManager.logDebug("CommandText WriteExtraFieldTable: " & extraFieldRow.Table.TableName & Environment.NewLine & cmd.CommandText, True, Nothing)
                    cmd.Parameters.AddRange(extraParameters.ToArray)
                    Try
                        LogManager.logDebug("Result: " & cmd.ExecuteScalar(), True, Nothing)
                    Finally
                        ' The added parameters are removed even when execution throws. This lets
                        ' the caller reuse cmd, including for another call here with the same
                        ' @ExtraField names.
                        For Each param As SqlClient.SqlParameter In extraParameters
                            cmd.Parameters.Remove(param)
                        Next
                    End Try
                End If
                ' AcceptChanges marks the row Unchanged. A later call with the same row would then
                ' pick the Update template rather than Insert.
                If extraFieldRow.RowState <> DataRowState.Detached Then
                    extraFieldRow.AcceptChanges()
                Else
                    LogManager.logError(Nothing, "Konnte Zusatztabelle nicht speichern. Bitte versuchen Sie es erneut.", True, False)
                End If
            Else
                LogManager.logError(Nothing, "Could not save ExtraField, ExtrafieldRow not available. (TableName = " & tableName & " ReferencedID = " & If(Not IsNothing(extraFieldRow), extraFieldRow(extraFieldRow.Table.TableName & "ID"), "<ExtraFieldRow missing>") & ")", True, False)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Could not save ExtraField. (TableName = " & tableName & " ReferencedID = " & If(Not IsNothing(extraFieldRow), extraFieldRow(extraFieldRow.Table.TableName & "ID"), "<ExtraFieldRow missing>") & ")", True, False)
        End Try
    End Sub

End Class
End Namespace
