Imports System.Data.SqlClient
Imports System.Reflection

''' <summary>
''' The part of BaseDB that a derived database (e.g. DBs.BrisaTecDB) configures: its name,
''' configuration and table lists, and the writing of one object's row.
''' </summary>
Partial Public MustInherit Class BaseDB

	''' <summary>
	''' The configuration with the connection strings and the root namespace of this database.
	''' </summary>
	Public MustOverride ReadOnly Property Config As IConfig

	''' <summary>
	''' The name of the database; its table list is kept in dsData as "TableList_" &amp; TableName.
	''' </summary>
	Public MustOverride ReadOnly Property TableName As String Implements IDataBase.TableName

	Public ReadOnly Property IRootNameSpace As String Implements IDataBase.RootNameSpace, DBs.IObjectDataBase.RootNameSpace
		Get
			Return Config.IRootNameSpace
		End Get
	End Property

	Protected ReadOnly Property IConnectionString As String
		Get
			Return Config.IConnectionString
		End Get
	End Property

	''' <summary>
	''' The tables of this database (loadDuringStartup: read by InitialiseDataBase).
	''' </summary>
	Public Property tableList As New List(Of DBs.DataBaseManager.queryStruct) Implements IDataBase.tableList

	''' <summary>
	''' Predefined queries whose result is kept in dsData under dataSetTableName.
	''' </summary>
	Public Property specialQueries As New List(Of DBs.DataBaseManager.queryStruct) Implements IDataBase.specialQueries

	''' <summary>
	''' Objects whose row is being written right now (a reference back to one of them is completed
	''' after it has its ID, see pendingReferences).
	''' </summary>
	Private ReadOnly writingObjects As New List(Of BaseClassData)
	''' <summary>
	''' Saved object, its column and the object (still without ID) that column refers to.
	''' </summary>
	Private ReadOnly pendingReferences As New List(Of Tuple(Of BaseClassData, String, BaseClassData))

	''' <summary>
	''' Writes the row of obj: an INSERT for an object without ID, else an UPDATE, with all values as
	''' parameters, on cmd (connection and transaction prepared by WriteObject). Each column takes the
	''' property of the same name (ObjectCreationManager.CreateDataRowFromObject); a column "XID" of a
	''' referenced object X takes its ID through getID, which saves X first if needed. Without
	''' useCurrentConn the transaction is committed here. Returns the object's ID.
	''' </summary>
	Public Function writeThatObject(obj As BaseClassData, useCurrentConn As Boolean) As Integer?
		obj.rerunCounter += 1
		Dim objectRow As DataRow = ObjectCreationManager.CreateDataRowFromObject(obj)
		If IsNothing(objectRow) Then Throw New Exception("Table " & obj.tableName & " not found.")

		Dim keyColumn As String = obj.tableName & "ID"
		Dim isNew As Boolean = Not obj.ID.HasValue
		Dim saveTime As Date = Date.Now
		saveTime = saveTime.AddTicks(-(saveTime.Ticks Mod TimeSpan.TicksPerMillisecond))
		Dim userString As String = Environment.MachineName & "\" & Environment.UserName
		Dim createTime As Date = If(obj.createTime.Year < 1900, saveTime, obj.createTime)
		Dim createdBy As String = If(String.IsNullOrEmpty(obj.createdByString), userString, obj.createdByString)

		Dim columnNames As New List(Of String)
		Dim parameters As New List(Of SqlParameter)
		writingObjects.Add(obj)
		Try
			For Each column As DataColumn In objectRow.Table.Columns
				Dim value As Object
				Select Case column.ColumnName.ToUpper
					Case keyColumn.ToUpper
						Continue For
					Case "CREATETIME"
						If Not isNew Then Continue For
						value = createTime
					Case "CREATEDBY"
						If Not isNew Then Continue For
						value = createdBy
					Case "MODIFYTIME"
						value = saveTime
					Case "MODIFIEDBY"
						value = userString
					Case Else
						Dim valueProperty As PropertyInfo = findProperty(obj, column.ColumnName)
						value = If(IsNothing(valueProperty), DBNull.Value, objectRow(column))
						If Not IsNothing(valueProperty) AndAlso IsDBNull(value) Then value = valueProperty.GetValue(obj)
						If column.ColumnName.EndsWith("ID", StringComparison.OrdinalIgnoreCase) Then
							Dim referenced As BaseClassData = findReferencedObject(obj, column.ColumnName)
							If Not IsNothing(referenced) Then
								value = referencedID(obj, column.ColumnName, value, referenced, Not IsNothing(valueProperty))
							ElseIf IsNothing(valueProperty) Then
								Continue For
							End If
							' -1 stands for "no ID" (as in DataBaseManager.GetIntegerNullString)
							If TypeOf value Is Integer AndAlso CInt(value) = -1 Then value = Nothing
						ElseIf IsNothing(valueProperty) Then
							Continue For
						End If
				End Select
				columnNames.Add(column.ColumnName)
				parameters.Add(New SqlParameter("@Value" & parameters.Count, toDataBaseValue(value)))
			Next
		Finally
			writingObjects.Remove(obj)
		End Try

		Dim table As String = obj.dbScheme & ".[" & obj.tableName & "]"
		Dim retVal As Integer?
		If isNew Then
			cmd.CommandText = "INSERT INTO " & table & " ([" & String.Join("], [", columnNames) & "]) VALUES (" &
				String.Join(", ", parameters.Select(Function(x) x.ParameterName)) & "); SELECT SCOPE_IDENTITY();"
			retVal = CInt(executeWithParameters(parameters, True))
			setPropertyValue(obj, keyColumn, retVal)
		Else
			cmd.CommandText = "UPDATE " & table & " SET " &
				String.Join(", ", columnNames.Select(Function(x, i) "[" & x & "] = " & parameters(i).ParameterName)) &
				" WHERE [" & keyColumn & "] = @KeyValue"
			parameters.Add(New SqlParameter("@KeyValue", obj.ID.Value))
			executeWithParameters(parameters, False)
			retVal = obj.ID
		End If
		obj.setSavedValues(If(isNew, createTime, obj.createTime), If(isNew, createdBy, obj.createdByString), saveTime, userString)

		writePendingReferences(obj)
		If Not useCurrentConn AndAlso Not IsNothing(cmd.Transaction) Then cmd.Transaction.Commit()
		Return retVal
	End Function

	''' <summary>
	''' Runs cmd with the parameters (ExecuteScalar or ExecuteNonQuery) and takes them off again.
	''' </summary>
	Private Function executeWithParameters(parameters As List(Of SqlParameter), scalar As Boolean) As Object
		LogManager.logDebug("CommandText writeThatObject: " & Environment.NewLine & cmd.CommandText, True, Nothing)
		cmd.Parameters.AddRange(parameters.ToArray)
		Try
			If scalar Then Return cmd.ExecuteScalar()
			Return cmd.ExecuteNonQuery()
		Finally
			For Each parameter As SqlParameter In parameters
				cmd.Parameters.Remove(parameter)
			Next
		End Try
	End Function

	''' <summary>
	''' The ID for the column of a referenced object. If the object's own ID property holds another
	''' ID, the ID property wins (the reference was changed by ID). A reference to
	''' an object being written right now gets its ID once that object has one. An unmodified
	''' object without ID (a placeholder) is no new reference: the column keeps idValue.
	''' </summary>
	Private Function referencedID(obj As BaseClassData, columnName As String, idValue As Object, referenced As BaseClassData, hasIDProperty As Boolean) As Object
		If hasIDProperty AndAlso referenced.ID.HasValue AndAlso Not IsNothing(idValue) AndAlso Not IsDBNull(idValue) AndAlso Not Object.Equals(idValue, referenced.ID.Value) Then Return idValue
		If writingObjects.Contains(referenced) Then
			If Not referenced.ID.HasValue Then pendingReferences.Add(Tuple.Create(obj, columnName, referenced))
			Return referenced.ID
		End If
		If Not referenced.ID.HasValue AndAlso Not referenced.isModified Then Return idValue
		' No calling object is passed: writingObjects already stops a save loop, and the referenced
		' object keeps its own referencedTable/referencedID.
		Dim newID As Integer? = getID(referenced, False)
		If hasIDProperty Then setPropertyValue(obj, columnName, newID)
		Return newID
	End Function

	''' <summary>
	''' Writes the ID of written into the columns that referred to it while it had none.
	''' </summary>
	Private Sub writePendingReferences(written As BaseClassData)
		For Each pending In pendingReferences.FindAll(Function(x) x.Item3 Is written)
			pendingReferences.Remove(pending)
			Dim dependent As BaseClassData = pending.Item1
			If Not dependent.ID.HasValue Then Continue For
			cmd.CommandText = "UPDATE " & dependent.dbScheme & ".[" & dependent.tableName & "] SET [" & pending.Item2 & "] = @Value0 WHERE [" & dependent.tableName & "ID] = @KeyValue"
			executeWithParameters(New List(Of SqlParameter) From {New SqlParameter("@Value0", written.ID.Value), New SqlParameter("@KeyValue", dependent.ID.Value)}, False)
			setPropertyValue(dependent, pending.Item2, written.ID)
		Next
	End Sub

	''' <summary>
	''' The property for a column: the column name with a lower-case first letter (as
	''' CreateDataRowFromObject looks it up), else the name in any case.
	''' </summary>
	Private Shared Function findProperty(obj As BaseClassData, columnName As String) As PropertyInfo
		Dim flags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance
		Dim found As PropertyInfo = obj.GetType.GetProperty(columnName.Substring(0, 1).ToLower & columnName.Substring(1), flags)
		If IsNothing(found) Then
			found = obj.GetType.GetProperties(flags).FirstOrDefault(Function(x) x.Name.Equals(columnName, StringComparison.OrdinalIgnoreCase) AndAlso x.GetIndexParameters.Length = 0)
		End If
		Return found
	End Function

	''' <summary>
	''' The object a column "XID" refers to: the field "_X" if the class has one (so nothing is
	''' loaded), else the property X or XObject, if it holds a BaseClassData.
	''' </summary>
	Private Shared Function findReferencedObject(obj As BaseClassData, columnName As String) As BaseClassData
		Dim referenceName As String = columnName.Substring(0, columnName.Length - 2)
		If String.IsNullOrEmpty(referenceName) Then Return Nothing
		Dim currentType As Type = obj.GetType
		While Not IsNothing(currentType) AndAlso currentType IsNot GetType(BaseClassData)
			Dim field As FieldInfo = currentType.GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly).FirstOrDefault(
				Function(x) x.Name.Equals("_" & referenceName, StringComparison.OrdinalIgnoreCase) AndAlso GetType(BaseClassData).IsAssignableFrom(x.FieldType))
			If Not IsNothing(field) Then Return field.GetValue(obj)
			currentType = currentType.BaseType
		End While
		For Each name As String In {referenceName, referenceName & "Object"}
			Dim referenceProperty As PropertyInfo = obj.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance).FirstOrDefault(
				Function(x) x.Name.Equals(name, StringComparison.OrdinalIgnoreCase) AndAlso x.GetIndexParameters.Length = 0 AndAlso GetType(BaseClassData).IsAssignableFrom(x.PropertyType))
			If Not IsNothing(referenceProperty) Then Return referenceProperty.GetValue(obj)
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Sets the object's property for a column (e.g. the new ID) if it can be written and differs.
	''' </summary>
	Private Shared Sub setPropertyValue(obj As BaseClassData, columnName As String, value As Integer?)
		Dim valueProperty As PropertyInfo = findProperty(obj, columnName)
		If IsNothing(valueProperty) OrElse Not valueProperty.CanWrite Then Return
		If Not Object.Equals(valueProperty.GetValue(obj), value) Then valueProperty.SetValue(obj, value)
	End Sub

	''' <summary>
	''' The parameter value: DBNull for Nothing, an enum as its number, and a date before 1900 as
	''' 1900-01-01 (the empty date, as in DataBaseManager.GetDateNullString).
	''' </summary>
	Private Shared Function toDataBaseValue(value As Object) As Object
		If IsNothing(value) OrElse IsDBNull(value) Then Return DBNull.Value
		If TypeOf value Is Date AndAlso CDate(value).Year < 1900 Then Return New Date(1900, 1, 1)
		If value.GetType.IsEnum Then Return Convert.ToInt32(value)
		Return value
	End Function

End Class
