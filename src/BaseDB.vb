Imports System.Data.SqlClient
Imports System.Windows

Partial Public MustInherit Class BaseDB
	Implements DBs.IObjectDataBase
	Implements IDataBase

	''' <summary>
	''' Shared, so every subscriber receives progress from any DB instance. The event is raised
	''' only by WriteObjects.
	''' </summary>
	Public Shared Event SavedObjectsEvent(obCounter As Integer, maxobjects As Integer) 'obCounter and maxobjects report GUI progress of writing

	Public Overridable Sub InitializeMe() Implements IDataBase.InitializeMe

	End Sub

	Protected ReadOnly Property exMessageStart As String
		Get
			Return "Failed to write in " & TableName & " Database."
		End Get
	End Property


	''' <summary>
	''' Returns the unique ID of a BaseClassData object. Writes the object in DB if the ID is nothing or the object is modified. 
	''' </summary>
	''' <param name="referencedID">if the ID you request is a referenced object and thus there could be an infinte recursive loop, set the id of the calling object here AND the table of the calling object in referencedTable</param>
	''' <param name="referencedTable">if the ID you request is a referenced object and thus there could be an infinte recursive loop, set the table of the calling object here AND the id of the calling object as referencedID</param>
	''' <param name="neverSaveObject">If set, the ID will be returned as is without checking for modifications</param>
	Protected Function getID(obj As BaseClassData, mandatory As Boolean, Optional referencedID As Integer? = Nothing, Optional referencedTable As String = "", Optional neverSaveObject As Boolean = False) As Integer?
		Dim retVal As Integer?
		If Not IsNothing(obj) Then
			LogManager.logDebug("doing getID for object " & obj.translatedDocumentName & " reruncounter: " & obj.rerunCounter & " neverSaveObject: " & neverSaveObject & " | is EditMode: " & obj.editMode & " | isModified: " & obj.isModified, True, Nothing)
			If obj.ID.HasValue _
					AndAlso Not obj.isModified Then
				retVal = obj.ID
				If Not retVal.HasValue Then
					If mandatory Then
						Throw New Exception("Document cannot be saved. " & obj.tableName & " is mandatory.")
					End If
				End If
			Else
				' The calling object is recorded only when both ID and table are given. Either
				' one alone is ignored.
				If CBool(referencedID.HasValue) And Not String.IsNullOrEmpty(referencedTable) Then
					obj.referencedID = referencedID
					obj.referencedTable = referencedTable
				End If
				' Only logs. The save goes on.
				If obj.rerunCounter > 50000000 Then
					LogManager.logError(Nothing, "Found possible infinite loop during saving object " & obj.translatedDocumentName, True, False)
				End If

				' Nothing is written. An object without an ID yields Nothing, which throws
				' below if mandatory.
				If neverSaveObject Then
					'Aufruf von außen aus der GUI. Wenn der saveButton als schreibbar indiziert ist
					'dann nehmen wir an, dass alle gebrauchten referenced Objects bereits als newID verfügbar sind, weil zuvor OK: EditClick durchgelaufen ist.
					If obj.ID.HasValue Then
						retVal = obj.ID
					End If
				Else
					' Saves the referenced object inside the caller's open connection and
					' transaction, so it commits or rolls back together with the caller.
					retVal = WriteObject(obj, True)
				End If
			End If
			If mandatory And Not retVal.HasValue Then
				Throw New Exception("Document cannot be saved. " & obj.tableName & " is mandatory.")
			End If
		Else
			' A missing object is allowed only when not mandatory, and then yields Nothing.
			If mandatory Then
				Throw New Exception("Document cannot be saved. Mandatory ID missing")
			Else
				retVal = Nothing
			End If
		End If
		Return retVal
	End Function

	''' <summary>
	''' Dictionary with English names as keys and German translations as values. Set in InitializeMe of each DB
	''' </summary>
	Protected Friend Shared dictTABGermanNames As New Dictionary(Of String, String)
	''' <summary>
	''' Translates the given English tablename into German text. Return the input if nothing found
	''' </summary>
	Public Function translateTableName(ByRef tabName As String) As String Implements DBs.IObjectDataBase.translateTableName
		' Returns the input unchanged when it is empty, unknown, or mapped to an empty
		' translation.
		If Not String.IsNullOrEmpty(tabName) AndAlso
						dictTABGermanNames.ContainsKey(tabName) AndAlso
						Not String.IsNullOrEmpty(dictTABGermanNames.Item(tabName)) Then
			Return dictTABGermanNames.Item(tabName)
		Else
			Return tabName
		End If
	End Function

	Public Function DeleteObject(delObj As BaseClassData,
																			Optional useCurrentConn As Boolean = False) As Boolean Implements DBs.IObjectDataBase.DeleteObject
		Dim deletedObject As Boolean = False
		Try

			If IsNothing(delObj) Then Return False

			If Not delObj.canMoveOrDelete Then
				Throw New Exception("Object of type " & delObj.GetType.Name & " cannot be deleted (canMoveOrDelete = false).")
			End If

			' With a usable transaction on the same connection string, the command joins it.
			' Without one, a new transaction is begun and stored through trans. A usable
			' transaction on another connection string gets a separate local transaction on
			' this Connection.
			If Not useCurrentConn AndAlso Connection.State <> ConnectionState.Open Then
				Connection.ConnectionString = IConnectionString
				Dim createdNewTransaction As Boolean = False
				If Not IsNothing(trans) AndAlso Not IsNothing(trans.Connection) AndAlso trans.Connection.ConnectionString = IConnectionString Then
					cmd.Connection = trans.Connection
				Else
					cmd.Connection = Connection
					createdNewTransaction = True
				End If
				Connection.Open()
				If IsNothing(trans) OrElse IsNothing(trans.Connection) Then
					trans = Connection.BeginTransaction(IsolationLevel.ReadCommitted)
					createdNewTransaction = False
				End If
				If createdNewTransaction Then
					Dim transactionThis As SqlTransaction = Connection.BeginTransaction(IsolationLevel.ReadCommitted)
					cmd.Transaction = transactionThis

				Else
					cmd.Transaction = trans
				End If
			End If


			With delObj


				Dim transTableName As String = ""
				If String.IsNullOrEmpty(transTableName) Then transTableName = .tableName

				If .ID.HasValue Then
					' The table name is also the ID column prefix. For example, table Article
					' and ID 5 give "DELETE FROM scheme.[Article] WHERE ArticleID = 5".
					cmd.CommandText = String.Format("DELETE FROM " & .dbScheme & ".[{0}] WHERE {0}ID = {1}; ", transTableName, .ID)
					LogManager.logDebug("CommandText Deleteobject: " & Environment.NewLine & cmd.CommandText, True, Nothing)
					Dim res As Integer = cmd.ExecuteNonQuery()
					LogManager.logDebug("Result: " & res, True, Nothing)
					If res > 0 Then deletedObject = True
				Else
					Return False
				End If
			End With

			' Commits only when this call opened the connection. With useCurrentConn the
			' caller commits.
			If Not useCurrentConn Then cmd.Transaction.Commit()

			' The object is disposed only after the commit and only when a row was actually
			' removed.
			If deletedObject Then
				delObj.Dispose()
			End If

		Catch ex As Exception
			If Not IsNothing(cmd.Transaction) AndAlso
				Not IsNothing(cmd.Transaction.Connection) Then
				cmd.Transaction.Rollback()
			End If

			deletedObject = False
			' With useCurrentConn the error is rethrown so the caller's transaction is
			' abandoned. Otherwise it is logged and False is returned.
			If useCurrentConn Then
				Throw New Exception(exMessageStart & cmd.CommandText & Environment.NewLine)
			Else
				LogManager.logError(ex, exMessageStart, True, False)
			End If
		Finally
			' Closes only a connection this call opened.
			If Not useCurrentConn Then Connection.Close()
		End Try
		Return deletedObject
	End Function

	Public Function WriteObjects(savObjList As List(Of BaseClassData), Optional allInOneTransaction As Boolean = True) As Boolean Implements DBs.IObjectDataBase.WriteObjects
		If Not IsNothing(savObjList) AndAlso savObjList.Count > 0 Then
			Dim maxObjects As Integer
			Dim dbTypeLastObj As Type = savObjList(0).GetType
			Try
				' The lock is held for the whole list. Each WriteObject takes the same lock
				' again on this thread, which SyncLock allows.
				SyncLock DBs.DataBaseManager.ConnectionLock
					If Configs.BrisaTecConfig.LogConnectionLocks Then
						LogManager.logDebug("ConnectionLock WriteObjects", True, Nothing)
					End If

					Dim retVal As Integer?
					' Without allInOneTransaction, no shared transaction is opened here, and
					' each WriteObject opens, commits and closes its own.
					If allInOneTransaction AndAlso
								Connection.State <> ConnectionState.Open Then
						Connection.ConnectionString = IConnectionString
						Dim createdNewTransaction As Boolean = False
						If Not IsNothing(trans) AndAlso Not IsNothing(trans.Connection) AndAlso trans.Connection.ConnectionString = IConnectionString Then
							cmd.Connection = trans.Connection
						Else
							cmd.Connection = Connection
							createdNewTransaction = True
						End If
						Connection.Open()
						If IsNothing(trans) OrElse IsNothing(trans.Connection) Then
							trans = Connection.BeginTransaction(IsolationLevel.ReadCommitted)
							createdNewTransaction = False
						End If
						If createdNewTransaction Then
							Dim transactionThis As SqlTransaction = Connection.BeginTransaction(IsolationLevel.ReadCommitted)
							cmd.Transaction = transactionThis

						Else
							cmd.Transaction = trans
						End If
					End If

					Dim obCounter As Integer = 0
					If Not IsNothing(savObjList) Then
						' Counts only modified objects, for the log. The progress event counts
						' every object in the list.
						maxObjects = savObjList.FindAll(Function(x) (x.isModified)).Count
						LogManager.logDebug("Saving " & maxObjects & " of " & savObjList.Count & " objects where isModified = true.", True, Nothing)
					End If

					For Each savObj As BaseClassData In savObjList
						dbTypeLastObj = savObj.GetType
						retVal = WriteObject(savObj, allInOneTransaction)
						' One object without a result aborts the rest. Under
						' allInOneTransaction the rollback below also undoes the objects
						' already written.
						If Not retVal.HasValue Then
							Throw New Exception("Saving objects of type " + dbTypeLastObj.FullName + ". failed. Save aborted.")
						End If
						obCounter += 1
						' Reports objects handled so far against list size, e.g. 3 and 10
						' after the third of ten, including skipped unmodified ones.
						RaiseEvent SavedObjectsEvent(obCounter, savObjList.Count)
					Next

					If Not IsNothing(cmd.Transaction) AndAlso
								Not IsNothing(cmd.Transaction.Connection) Then
						cmd.Transaction.Commit()
					End If
					If Configs.BrisaTecConfig.LogConnectionLocks Then
						LogManager.logDebug("END ConnectionLock WriteObjects", True, Nothing)
					End If
					Return True
				End SyncLock
			Catch ex As Exception
				If TypeOf ex Is System.Threading.ThreadAbortException _
					OrElse TypeOf ex Is UnauthorizedAccessException Then
					Throw ex
				End If
				LogManager.logError(ex, "BaseDB: Could not save objectlist of type " & dbTypeLastObj.FullName & ". ", True, False)

				If Not IsNothing(cmd.Transaction) AndAlso
					 Not IsNothing(cmd.Transaction.Connection) Then
					cmd.Transaction.Rollback()
				End If
				Return False
			Finally
				' Also runs after the Return inside the SyncLock, so the connection is closed
				' on success as well.
				If Not Connection.State = ConnectionState.Closed Then
					Connection.Close()
				End If
			End Try
		End If
		' Reached for a Nothing or empty list, without any database access.
		Return False
	End Function
	Protected Connection As New SqlConnection
	Protected cmd As New SqlCommand
	Protected adapter As New SqlDataAdapter
	Public dsData As New DataSet
	Public writeOfflineData As New DataSet
	Public updateOfflineData As New DataSet
	Public deleteOfflineData As New DataSet
	Public extraFieldOfflineQueries As New DataSet
	Public dictionaryOfflineQueries As New DataSet

	''' <summary>
	''' Reads fall back to the shared DataBaseManager.trans whenever this instance's own
	''' transaction is missing or already finished (a committed or rolled-back SqlTransaction
	''' has no Connection). Writes fill the shared slot first, so the first transaction opened
	''' becomes the one every DB instance joins.
	''' </summary>
	Protected Property trans As SqlTransaction
		Get
			If IsNothing(_trans) OrElse IsNothing(_trans.Connection) Then
				Return DBs.DataBaseManager.trans
			Else
				Return _trans
			End If
		End Get
		Set(value As SqlTransaction)
			If IsNothing(DBs.DataBaseManager.trans) OrElse IsNothing(DBs.DataBaseManager.trans.Connection) Then
				DBs.DataBaseManager.trans = value
			Else
				_trans = value
			End If
		End Set
	End Property
	Private _trans As SqlTransaction

	ReadOnly Property getFilteredTable(TableName As String, Filter As String) As DataTable Implements IDataBase.getFilteredTable
		Get
			Dim LoadedTable As DataTable = DBs.DataBaseManager.LoadIfNeeded(TableName, IRootNameSpace, Filter, 0, 0)
			' The table is read from dsData after loading. Nothing is returned when dsData has
			' no table of that name.
			If dsData.Tables.Contains(TableName) Then
				Return dsData.Tables(TableName)
			Else
				Return Nothing
			End If
		End Get
	End Property

	Public Property getTable(TableName As String, Optional Filter As String = "", Optional Offset As Integer = 0, Optional FetchNext As Integer = 0) As DataTable Implements IDataBase.getTable
		Get
			If Not String.IsNullOrEmpty(TableName) Then
				' A page (FetchNext > 0) is returned as loaded and is not taken from dsData.
				If FetchNext > 0 Then
					Dim LoadedTable As DataTable = DBs.DataBaseManager.LoadIfNeeded(TableName, IRootNameSpace, Filter, Offset, FetchNext)
					Return LoadedTable
				Else
					Dim LoadedTable As DataTable = DBs.DataBaseManager.LoadIfNeeded(TableName, IRootNameSpace, Filter, 0, 0)
					If dsData.Tables.Contains(TableName) Then
						Return dsData.Tables(TableName)
					Else
						Return Nothing
					End If
				End If
			Else
				Return Nothing
			End If
		End Get
		Set(value As DataTable)
			' The table must already be in dsData, because removing by name throws otherwise.
			dsData.Tables.Remove(TableName)
			dsData.Tables.Add(value)
		End Set
	End Property

	Private Event DBInterface_ChangedDataSet As IDataBase.ChangedDataSetEventHandler Implements IDataBase.ChangedDataSet

	Public Overridable Function WriteObject(savObj As BaseClassData,
																							Optional useCurrentConn As Boolean = False) As Integer? Implements DBs.IObjectDataBase.WriteObject
		If Not IsNothing(savObj) Then
			Dim dbTypeThis As Type = savObj.GetType
			Try
				Dim retVal As Integer?

				' Kept from before the write because writing assigns an ID to new objects. It
				' decides below between adding a new object and replacing the existing
				' instance.
				Dim oldObjID As Integer? = savObj.ID
				If savObj.isModified AndAlso
				 Not IsNothing(savObj.ID) Then
					'aber erst prüfen, ob das Objekt nicht bereits von jemand anderem geändert wurde.
					'Seit wir in der CurrentDataBase keine vollsammlung mehr halten sondern oft 
					'on the fly nachladen ist (oben) hier auch ein Objekt store nötig, das den aktuellen DB-Status aller 
					'veränderlichen Werte enthält. Dieses Objekt muss unter der selben ID im entsprechenden objekt-store liegen.
					'Dabei dürfen aber keine doppelten Instanzen von Objekten mit gleicher ID existieren. 
					Dim currentObject As BaseClassData = ObjectCreationManager.getObjectByID(savObj.ID, savObj.GetType, savObj.RootNameSpace,
																																									 ObjectCreationManager.LoadSource.SQLDataBaseOnly, IsolationLevel.ReadUncommitted)

					' No stored row for an ID that is set: the object is saved without the
					' concurrency check.
					If IsNothing(currentObject) Then
						'the refresh has not deleted this object from the workinglist, so we created it
						GoTo saveThis
					End If
					' A save is refused only if all three hold: the object has a modifyTime,
					' the stored row is newer, and another Windows user made the change. A
					' newer change by the current user does not block the save.
					If (Not savObj.modifyTime.Equals(Nothing) And currentObject.modifyTime > savObj.modifyTime) _
					 AndAlso Not IsNothing(currentObject.modifiedBy) _
					 AndAlso Not currentObject.modifiedBy.windowsUserName.Equals(ACLManager.getCurrentUser(IRootNameSpace).windowsUserName) Then
						MessageBox.Show("Die Daten von " & savObj.translatedDocumentName & ", die Sie speichern möchten, wurden in der Zwischenzeit von Benutzer '" & currentObject.modifiedBy.windowsUserName & "' verändert. Da nicht gewährleistet werden kann, dass die Informationen und Bestände korrekt dargestellt wurden, müssen Sie leider die Bearbeitung abbrechen und das Dokument erneut anfragen.", "Daten nicht mehr aktuell", MessageBoxButton.OK, MessageBoxImage.Warning)
						Throw New Exception(savObj.tableName & " " & savObj.ID & ": Row was changed in DataBase by '" _
																		& currentObject.modifiedBy.windowsUserName & "' at " & currentObject.modifyTime.ToString("dd.MM HH:mm.ss") & ", cannot save. Please refresh your Data first.")
					End If
				Else
					' Unmodified objects are not written. The edit is cancelled and the
					' current ID is returned, which is Nothing for an object that was never
					' saved.
					If Not savObj.isModified Then
						With savObj
							If Not .editMode Then

								LogManager.logDebug("[Skipped] " & .translatedDocumentName & " was not modified, is not in editmode and will not be saved to Database.", True, Nothing)
								.CancelEdit(savObj.editedByObject)
								Return .ID
							Else
								LogManager.logDebug("[Skipped] " & .translatedDocumentName & " was not modified and will not be saved to Database.", True, Nothing)
								.CancelEdit(savObj.editedByObject)
								Return .ID
							End If
						End With
					End If
				End If
saveThis:
				SyncLock DBs.DataBaseManager.ConnectionLock
					If Configs.BrisaTecConfig.LogConnectionLocks Then
						LogManager.logDebug("ConnectionLock WriteObject " & savObj.translatedFullDocumentName, True, Nothing)
					End If

					If Not useCurrentConn AndAlso
							Connection.State <> ConnectionState.Open Then
						Connection.ConnectionString = IConnectionString
						Dim createdNewTransaction As Boolean = False
						If Not IsNothing(trans) AndAlso Not IsNothing(trans.Connection) AndAlso trans.Connection.ConnectionString = IConnectionString Then
							cmd.Connection = trans.Connection
						Else
							cmd.Connection = Connection
							createdNewTransaction = True
						End If
						Connection.Open()
						' Unlike the same block in DeleteObject and WriteObjects, a live
						' transaction on another connection string is also replaced here.
						' After this, createdNewTransaction stays True only when the check
						' above picked the command's own Connection.
						If IsNothing(trans) OrElse IsNothing(trans.Connection) OrElse
							 trans.Connection.ConnectionString <> IConnectionString Then
							trans = Connection.BeginTransaction(IsolationLevel.ReadCommitted)
							createdNewTransaction = False
						End If
						If createdNewTransaction Then
							Dim transactionThis As SqlTransaction = Connection.BeginTransaction(IsolationLevel.ReadCommitted)
							cmd.Transaction = transactionThis
						Else
							cmd.Transaction = trans
						End If
					End If

					If savObj.isDeleted AndAlso savObj.canMoveOrDelete Then
						' Deletion yields 1, not an ID, or Nothing when no row was removed.
						retVal = If(DeleteObject(CTypeDynamic(savObj, dbTypeThis), useCurrentConn), 1, CType(Nothing, Integer?))
					Else
#Disable Warning BC42016 ' A late-bound call has an argument that is inferred to be "Object." This will be an error when Option Strict is set to "On".
						' The insert or update is done late-bound by writeThatObject of the
						' root namespace's database. retVal stays Nothing if no database is
						' registered.
						Dim dataBase As Object = DBs.DataBaseManager.DataBase(IRootNameSpace)
						If Not IsNothing(dataBase) Then 'Return datatype and called method has an argument that is inferred to be "Object".
							retVal = dataBase.writeThatObject(CTypeDynamic(savObj, dbTypeThis), useCurrentConn)
						End If
#Enable Warning BC42016 ' Conversion from "Object" to "Boolean" is not allowed when the target type is inferred and Option Strict is on or Option Infer is off.
					End If
					If retVal.HasValue Then
						savObj.AcceptChanges()
						' New objects are added to the object store and known ones are
						' replaced, so only one instance exists per ID.
						If Not oldObjID.HasValue Then
							ObjectCreationManager.addObjectToList(savObj, IRootNameSpace, Not useCurrentConn)
						Else
							ObjectCreationManager.doReplaceObjects(New List(Of BaseClassData) From {savObj}, savObj.GetType, savObj.RootNameSpace, True)
						End If

						LogManager.logDebug(savObj.translatedDocumentName & " wurde " & If(savObj.isDeleted, "gelöscht.", "gespeichert."), True, Nothing)
					Else
						LogManager.logError(Nothing, savObj.translatedDocumentName & ": " & "Saving has returned no result. Unclear if save was successful", True, False)
					End If
					If Configs.BrisaTecConfig.LogConnectionLocks Then
						LogManager.logDebug("END ConnectionLock WriteObject " & savObj.translatedFullDocumentName, True, Nothing)
					End If
					Return retVal
				End SyncLock
			Catch ex As Exception
				' These two exception types pass through unchanged. Other errors are rethrown
				' with the last SQL when the caller owns the transaction, so it can roll back.
				' Otherwise they are logged and Nothing is returned.
				If TypeOf ex Is UnauthorizedAccessException _
				 Or TypeOf ex Is GlobalEvents.RowEditedBySomeoneElseException Then
					Throw ex
				Else
					If useCurrentConn Then
						Throw New Exception("Failed to write in database (WriteObject BaseClassData). " & ex.Message &
																				Environment.NewLine & "Last SQL:" & cmd.CommandText)
					Else
						LogManager.logError(ex, "Error saving type " & dbTypeThis.FullName & " in RNS " & savObj.RootNameSpace, True, False)
					End If
				End If
			Finally
				If Not useCurrentConn Then Connection.Close()
			End Try
		End If
		Return Nothing
	End Function

	Public Shared Function isAccessGranted(savObj As BaseClassData) As Boolean
		Return True
	End Function
End Class
