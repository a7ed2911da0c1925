Imports BrisaTec.DBs
Imports Xunit

''' <summary>
''' The data core: start of the database, saving and reading objects, editing and deleting.
''' </summary>
<Collection("Database")>
Public Class DataCoreTests

    ''' <summary>
    ''' Exercises the data layer against the shared database for RNS, which the collection fixture
    ''' initialises before any test here runs. The helpers build objects in edit mode, the tests
    ''' save them with Save or SaveObjects, and readFromDataBase then loads the stored row so each
    ''' assertion compares against what was written rather than against the in-memory instance. Edit
    ''' mode governs what is written: changes made between BeginEdit and Save are saved, changes
    ''' made outside it are not, and CancelEdit puts back the values captured at BeginEdit. Names
    ''' come from UniqueName so that rows from repeated runs do not clash.
    ''' </summary>
    Private Const RNS As String = DatabaseFixture.RootNameSpace

    ''' <summary>
    ''' Returns an unsaved location that is already in edit mode, so the caller's later Save treats
    ''' its fields as changes. The None state of the StockLocation group gives it a state ID to
    ''' store, and an empty description makes Save refuse it.
    ''' </summary>
    Private Shared Function newStockLocation(description As String) As StockLocation
        Dim location As New StockLocation(True)
        location.BeginEdit(location)
        location.description = description
        location.state = State.getState(State.DefaultStates.None, "StockLocation")
        Return location
    End Function

    ''' <summary>
    ''' The article is saved first because the request only links to it, and its unique number keeps
    ''' repeated runs apart. The returned request itself is left unsaved, with lineID 1 and the Open
    ''' request state.
    ''' </summary>
    Private Shared Function newOpenRequest() As Request
        Dim art As New Article(True) With {.articleNo = DatabaseFixture.UniqueName("ART"), .description = "Testartikel", .articleTypeToken = "V", .state = State.getState(State.DefaultStates.None, BrisaTecDB.TAB.Article)}
        art.Save()
        Return New Request(True) With {.article = art, .lineID = 1, .state = State.getRequestState(Request.RequestState.Open)}
    End Function

    ''' <summary>
    ''' SQLDataBaseOnly forces a load from the stored row instead of returning the shared instance.
    ''' The result is converted to T on return, and a row that no longer exists comes back as
    ''' Nothing, which the delete tests check for.
    ''' </summary>
    Private Shared Function readFromDataBase(Of T As BaseClassData)(id As Integer?) As T
        Return ObjectCreationManager.getObjectByID(id, GetType(T), RNS, ObjectCreationManager.LoadSource.SQLDataBaseOnly)
    End Function

    <Fact>
    Public Sub InitialiseDataBase_LoadsTheStartTables()
        ' The fixture has already run InitialiseDataBase, so this only checks its effect: every
        ' start table named below must be in the dataset.
        Assert.True(DataBaseManager.isDBInitialised(RNS))
        Dim dataBase As BaseDB = DataBaseManager.DataBase(RNS)
        For Each tableName In {"TableList_BrisaTec", "Users", "State", "Sysopt", "UNCPath", "ObjectType", "Article", "StockLocation", "ColumnList"}
            Assert.True(dataBase.dsData.Tables.Contains(tableName), tableName & " not loaded")
        Next
        ' State must already hold at least nine rows after the start.
        Assert.True(dataBase.dsData.Tables("State").Rows.Count >= 9)
    End Sub

    <Fact>
    Public Sub SaveObjects_NewStockLocation_GetsAnIDAndIsFoundAgain()
        Dim location As StockLocation = newStockLocation(DatabaseFixture.UniqueName("Loc"))

        ' SaveObjects reports a single success for the whole list. Afterwards the object has an
        ' ID, no pending modification, and has left edit mode.
        Assert.True(BaseClassData.SaveObjects(New List(Of BaseClassData) From {location}))

        Assert.True(location.ID.HasValue)
        Assert.False(location.isModified)
        Assert.False(location.editMode)
        ' Without a load source, getObjectByID hands back the very instance that was saved, not a
        ' fresh copy.
        Assert.Same(location, ObjectCreationManager.getObjectByID(location.ID, GetType(StockLocation), RNS))
        Assert.Contains(location, AlraVex.getStockLocationList(True))
        Dim stored As StockLocation = readFromDataBase(Of StockLocation)(location.ID)
        Assert.Equal(location.description, stored.description)
        Assert.Equal(location.stateID, stored.stateID)
        ' Only the start of the creator text is compared: the machine name followed by a
        ' backslash.
        Assert.StartsWith(Environment.MachineName & "\", stored.createdByString)
    End Sub

    <Fact>
    Public Sub Save_ChangedStockLocation_IsWrittenAndReadBack()
        Dim location As StockLocation = newStockLocation(DatabaseFixture.UniqueName("Loc"))
        location.Save()
        ' The first modify time is taken from the stored row so that the later one can be compared
        ' against the database, not against memory.
        Dim firstModifyTime As Date = readFromDataBase(Of StockLocation)(location.ID).modifyTime

        location.BeginEdit(location)
        location.quantity = 12.5D
        location.palletLocked = True
        Assert.True(location.isModified)
        ' For an update, Save returns the existing ID unchanged.
        Assert.Equal(location.ID, location.Save())

        Dim stored As StockLocation = readFromDataBase(Of StockLocation)(location.ID)
        Assert.Equal(12.5D, stored.quantity)
        Assert.True(stored.palletLocked)
        ' The comparison is >= rather than > because both saves can fall within the same time
        ' resolution.
        Assert.True(stored.modifyTime >= firstModifyTime)
        ' Save copies the written modify time back onto the in-memory object, so both values
        ' match.
        Assert.Equal(stored.modifyTime, location.modifyTime)
        Assert.False(location.isModified)
    End Sub

    ''' <summary>
    ''' A location read from a row keeps an ID-less State until its state is read; saving a change
    ''' must keep its StateID, else getUnDeletedStockLocation no longer finds it.
    ''' </summary>
    <Fact>
    Public Sub Save_LocationWhoseStateWasNotRead_KeepsItsStateID()
        Dim location As StockLocation = newStockLocation(DatabaseFixture.UniqueName("Loc"))
        location.Save()
        Dim stateID As Integer? = location.stateID

        Dim loaded As StockLocation = readFromDataBase(Of StockLocation)(location.ID)
        loaded.BeginEdit(loaded)
        loaded.quantity = 3
        ' The copy read from the row saves under the same ID, so this is an update of the existing
        ' row, not an insert.
        Assert.Equal(location.ID, loaded.Save())

        Assert.Equal(stateID, readFromDataBase(Of StockLocation)(location.ID).stateID)
        Assert.NotNull(AlraVex.getUnDeletedStockLocation(location.ID.Value))
    End Sub

    <Fact>
    Public Sub Save_WithoutChangesOrInvalid_WritesNothing()
        Dim location As StockLocation = newStockLocation(DatabaseFixture.UniqueName("Loc"))
        location.Save()
        Dim savedModifyTime As Date = readFromDataBase(Of StockLocation)(location.ID).modifyTime

        ' Outside edit mode a change does not count, so nothing is written.
        location.quantity = 7
        ' Save still returns the ID although nothing is written; the unchanged stored modifyTime
        ' shows that no update ran.
        Assert.Equal(location.ID, location.Save())
        Assert.Equal(savedModifyTime, readFromDataBase(Of StockLocation)(location.ID).modifyTime)

        ' An object with an error text is not saved at all.
        Dim invalid As StockLocation = newStockLocation("")
        ' For an invalid object Save returns Nothing and assigns no ID, so callers can test the
        ' result for Nothing.
        Assert.Null(invalid.Save())
        Assert.False(invalid.ID.HasValue)
    End Sub

    <Fact>
    Public Sub CancelEdit_RestoresTheValuesFromBeginEdit()
        Dim location As StockLocation = newStockLocation(DatabaseFixture.UniqueName("Loc"))
        location.Save()
        Dim description As String = location.description
        Dim canceled As Boolean = False
        AddHandler location.CanceledEdit, Sub() canceled = True

        location.BeginEdit(location)
        location.description = "changed"
        location.stock = 3
        location.state = Nothing
        ' The stock returns to 0, its value at BeginEdit, and the state that was set to Nothing is
        ' put back as well.
        location.CancelEdit(location)

        Assert.True(canceled)
        Assert.Equal(description, location.description)
        Assert.Equal(0D, location.stock)
        Assert.NotNull(location.state)
        Assert.False(location.isModified)
        Assert.False(location.editMode)
        ' The stored row is untouched, because nothing was saved between BeginEdit and CancelEdit.
        Assert.Equal(description, readFromDataBase(Of StockLocation)(location.ID).description)
    End Sub

    <Fact>
    Public Sub Delete_IsRefusedWhenTheClassDoesNotAllowIt()
        Dim location As StockLocation = newStockLocation(DatabaseFixture.UniqueName("Loc"))
        location.Save()

        ' A StockLocation may not be deleted: Delete and the database's DeleteObject both return
        ' False, and the row stays in place.
        Assert.False(location.canMoveOrDelete)
        Assert.False(location.Delete())
        Assert.False(location.isDeleted)
        Assert.False(DirectCast(DataBaseManager.DataBase(RNS), BaseDB).DeleteObject(location))
        Assert.NotNull(readFromDataBase(Of StockLocation)(location.ID))

        ' A Request, by contrast, may be deleted; Delete returns True and the row is gone
        ' afterwards.
        Dim request As Request = newOpenRequest()
        request.Save()
        Assert.True(request.ID.HasValue)
        Assert.True(request.Delete())
        Assert.Null(readFromDataBase(Of Request)(request.ID))
    End Sub

    ''' <summary>
    ''' A request that another user has deleted meanwhile: deleting it removes no row, so it is not
    ''' reported as deleted.
    ''' </summary>
    <Fact>
    Public Sub Delete_RowAlreadyRemoved_IsNotReportedAsDeleted()
        Dim request As Request = newOpenRequest()
        request.Save()
        ' A second instance read from the row deletes it first. The original object still holds
        ' its ID, but its own Delete removes no row.
        Assert.True(readFromDataBase(Of Request)(request.ID).Delete())

        Assert.False(request.Delete())
    End Sub

    <Fact>
    Public Sub SaveObjects_WritesNewReferencedObjectsAndLinksBothWays()
        ' The state is new and unsaved, so SaveObjects has to write it before the location can
        ' store its ID.
        Dim state As New State(True) With {.stateText = DatabaseFixture.UniqueName("St"), .stateGroup = "StockLocation"}
        Dim location As StockLocation = newStockLocation(DatabaseFixture.UniqueName("Loc"))
        location.state = state
        Dim rotation As New StockRotation
        rotation.BeginEdit(rotation)
        rotation.amount = 1
        rotation.state = State.getStockRotationState(StockRotation.StockRotationTypes.IncomingStock)
        ' The lot and the rotation point at each other and both are new, so neither has an ID
        ' before the save; afterwards each stored row must hold the other's ID.
        Dim lot As New ArticleLotNumber(True) With {.lotNumber = DatabaseFixture.UniqueName("L")}
        lot.incomingStockRotation = rotation
        rotation.articleLotNumber = lot

        ' Only the location and the rotation are listed; the state and the lot are reached through
        ' their references.
        Assert.True(BaseClassData.SaveObjects(New List(Of BaseClassData) From {location, rotation}))

        Assert.True(state.ID.HasValue)
        Assert.Equal(state.ID, readFromDataBase(Of StockLocation)(location.ID).stateID)
        Assert.True(lot.ID.HasValue AndAlso rotation.ID.HasValue)
        Assert.Equal(lot.ID, readFromDataBase(Of StockRotation)(rotation.ID).articleLotNumberID)
        Assert.Equal(rotation.ID, readFromDataBase(Of ArticleLotNumber)(lot.ID).incomingStockRotationID)
        ' The in-memory lot also carries the rotation's ID after the save, not only its stored
        ' row.
        Assert.Equal(rotation.ID, lot.incomingStockRotationID)
    End Sub

    ''' <summary>
    ''' A default state missing from the database is made on first request, and later requests in the
    ''' same run find that one (a location's deleted state must be the state the lists filter by).
    ''' </summary>
    <Fact>
    Public Sub GetState_MadeOnFirstRequest_IsTheSameStateLater()
        Dim group As String = DatabaseFixture.UniqueName("Grp")
        ' A unique group has no Deleted state stored yet, so this first call has to create and
        ' save one.
        Dim made As State = State.getState(State.DefaultStates.Deleted, group)

        Assert.True(made.ID.HasValue)
        ' A second call in the same run returns the state with the same ID instead of creating
        ' another.
        Assert.Equal(made.ID, State.getState(State.DefaultStates.Deleted, group).ID)
    End Sub

End Class
