Imports System.Globalization
Imports System.Threading
Imports BrisaTec.Configs
Imports Xunit

''' <summary>
''' Stock jobs: goods receipt, production requests, stock taking, goods release,
''' the AlraVex lists, lot numbers, article import helpers and the barcode parsers. Jobs whose logic
''' sits in a tab's code-behind save the same objects through SaveObjects as the handler does.
''' </summary>
<Collection("Database")>
Public Class StockJobsTests

    ''' <summary>
    ''' The root namespace handed to every ObjectCreationManager and ACLManager call below, so that
    ''' objects are created and loaded through the fixture's namespace.
    ''' </summary>
    Private Const RNS As String = DatabaseFixture.RootNameSpace

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so the culture is set again before
    ''' every test method runs.
    ''' </summary>
    Public Sub New()
        ' The tabs set the thread culture from the configured language; the date filters of
        ' AlraVex (CStr(date)) rely on it.
        Thread.CurrentThread.CurrentCulture = New CultureInfo(BrisaTecConfig.LanguageCode)
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(BrisaTecConfig.LanguageCode)
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' Reloads by ID with SQLDataBaseOnly as the load source, so the asserts read a fresh load
    ''' rather than the instance the test has just edited. T only types the returned object.
    ''' </summary>
    Private Shared Function fromDB(Of T As BaseClassData)(id As Integer?) As T
        Return ObjectCreationManager.getObjectByID(id, GetType(T), RNS, ObjectCreationManager.LoadSource.SQLDataBaseOnly)
    End Function

    ''' <summary>
    ''' Creates an article as UCTabIncomingStock.checkChosenArticle does.
    ''' </summary>
    Private Shared Function newArticle(token As Article.TypeToken) As Article
        ' The type token decides lot tracking: the tests use L where a lot number is booked (L
        ' makes isLotNumberArticle true, see the import-helper test) and V where the pallet
        ' carries no lot.
        Dim art As New Article(True) With {
            .articleNo = DatabaseFixture.UniqueName("ART"),
            .description = "Testartikel",
            .articleTypeToken = token.ToString,
            .state = State.getState(State.DefaultStates.None, DBs.BrisaTecDB.TAB.Article)
        }
        ' Save returns a positive value when it succeeds. The request test below shows it
        ' returning Nothing for an object that cannot be saved.
        Assert.True(art.Save > 0)
        Return art
    End Function

    ''' <summary>
    ''' Books one pallet onto a new, empty location as UCTabIncomingStock.checkChosenStockLocation
    ''' and saveArticle do. Returns the location.
    ''' </summary>
    Private Shared Function bookPallet(art As Article, quantity As Decimal, Optional lotNumber As String = "LB100",
                                       Optional expiry As Date = Nothing, Optional productionReturn As Boolean = False,
                                       Optional palletLocked As Boolean = False, Optional comment As String = "") As StockLocation
        ' The location is saved empty first, then reloaded. The second edit therefore starts from
        ' the stored row, whose stock of 0 is checked before the pallet is added.
        Dim location As New StockLocation(True)
        location.BeginEdit(location)
        location.description = DatabaseFixture.UniqueName("LOC")
        location.state = State.getState(State.DefaultStates.None, "StockLocation")
        Assert.True(location.Save > 0)
        location = AlraVex.getUnDeletedStockLocation(location.stockLocationID.Value)
        Assert.Equal(0D, location.stock)

        location.BeginEdit(art)
        location.article = art
        location.incomingDate = Date.Now
        ' quantity is the amount of goods on the pallet, while stock counts pallets. Booking one
        ' pallet onto the empty location gives stock 1 and, in the first test, quantity 500.
        location.quantity = quantity
        location.stock += 1
        location.productionReturn = productionReturn
        location.palletLocked = palletLocked

        Dim rotation As New StockRotation
        rotation.BeginEdit(art)
        rotation.article = art
        ' A production return and a normal goods receipt differ only in the rotation type chosen
        ' here. getNextStockLocation later prefers production returns.
        rotation.state = State.getStockRotationState(If(productionReturn, StockRotation.StockRotationTypes.ProductionReturn, StockRotation.StockRotationTypes.IncomingStock))
        ' The rotation copies the location after the booking: amount 1 (one pallet) and the
        ' pallet's quantity, for example 500.
        rotation.amount = location.stock
        rotation.quantity = location.quantity
        rotation.palletLocked = palletLocked
        rotation.comment = comment
        ' These two lines link the rotation to the location. The booking test reads the link back
        ' as referencedID.
        rotation.referencedTable = "StockLocation"
        rotation.referencedObject = location

        ' Only lot-tracked articles get an ArticleLotNumber. For a V article, neither the location
        ' nor the rotation has a lot.
        If art.isLotNumberArticle Then
            Dim lot As New ArticleLotNumber
            lot.BeginEdit(art)
            lot.article = location.article
            ' Lot numbers are stored in upper case, so "lb123" is saved as "LB123".
            lot.lotNumber = lotNumber.ToUpper
            ' The lot points back to its incoming rotation, and the rotation points to the lot.
            ' The booking test follows lot.incomingStockRotationID to find the rotation.
            lot.incomingStockRotation = rotation
            ' An omitted expiry is stored as DateTime.MinValue.
            lot.expirationDate = If(expiry = Nothing, DateTime.MinValue, expiry)
            location.articleLotNumber = lot
            rotation.articleLotNumber = lot
        End If

        ' Only the rotation and the location are listed. The booking test still loads the lot by
        ' ID afterwards, so the lot is saved along with the objects that reference it.
        Assert.True(BaseClassData.SaveObjects(New List(Of BaseClassData) From {rotation, location}, False))
        Return location
    End Function

    ''' <summary>
    ''' The active user row of this OS user, which the Stock tab works as (ACLManager.getCurrentUser).
    ''' </summary>
    Private Shared Sub ensureCurrentUser()
        ' A user is created only when getCurrentUser does not already return a row for this OS
        ' user name. acceptRequest needs that user to record who took the request.
        If ACLManager.getCurrentUser(RNS).windowsUserName = Environment.UserName Then Return
        Dim user As New Users(True) With {.windowsUserName = Environment.UserName, .name = "Test", .surName = Environment.UserName, .stockModule = True}
        Assert.True(user.Save > 0)
    End Sub

    ''' <summary>
    ''' A new open production request for the article, as UCTabProduction.requestArticle makes it.
    ''' </summary>
    Private Shared Function newRequest(art As Article, location As StockLocation) As Request
        Dim req As New Request(True) With {
            .state = State.getRequestState(Request.RequestState.Open),
            .article = art,
            .lineID = 5,
            .stockLocation = location
        }
        Assert.True(req.Save > 0)
        Return req
    End Function

#End Region

    ''' <summary>
    ''' The test reloads each saved object and follows the chain from location to lot to incoming
    ''' rotation, checking every link and copied value.
    ''' </summary>
    <Fact>
    Public Sub BookingAPallet_SavesLocationRotationAndLot()
        Dim art = newArticle(Article.TypeToken.L)
        ' The lower-case lot number, the locked flag and the comment check that each value reaches
        ' the stored lot and rotation.
        Dim location = bookPallet(art, 500, "lb123", New Date(2031, 3, 15), palletLocked:=True, comment:="Lieferung 7")

        Dim storedLocation = fromDB(Of StockLocation)(location.ID)
        Assert.Equal(art.ID, storedLocation.articleID)
        Assert.Equal(1D, storedLocation.stock)
        Assert.Equal(500D, storedLocation.quantity)
        Assert.True(storedLocation.palletLocked)

        Dim lot = fromDB(Of ArticleLotNumber)(storedLocation.articleLotNumberID)
        Assert.Equal("LB123", lot.lotNumber)
        Assert.Equal(New Date(2031, 3, 15), lot.expirationDate)
        Assert.Equal(art.ID, lot.articleID)

        Dim rotation = fromDB(Of StockRotation)(lot.incomingStockRotationID)
        Assert.Equal(AlraVex.rotationTypeIncomingStock.ID, rotation.stateID)
        Assert.Equal(location.ID, rotation.referencedID)
        Assert.Equal(500D, rotation.quantity)
        Assert.True(rotation.palletLocked)
        Assert.Equal("Lieferung 7", rotation.comment)
        Assert.Equal(lot.ID, rotation.articleLotNumberID)
        Assert.True(rotation.isIncoming)
    End Sub

    <Fact>
    Public Sub ProductionRequest_IsAcceptedGivenBackCompletedAndCancelled()
        ensureCurrentUser()
        Dim art = newArticle(Article.TypeToken.L)
        Dim location = bookPallet(art, 50, "LB200", New Date(2030, 1, 1))
        Dim lotID = location.articleLotNumberID

        ' Accept, give back, complete.
        Dim req = newRequest(art, location)
        ' Accepting a request puts it in progress and assigns the current user. That is why
        ' ensureCurrentUser runs at the start of the test.
        Assert.True(req.acceptRequest())
        Assert.True(fromDB(Of Request)(req.ID).isInProgress)
        Assert.Equal(ACLManager.getCurrentUser(RNS).ID, req.usersID)
        ' Giving a request back reopens it and clears usersID. The clearing is checked on the
        ' in-memory object.
        Assert.True(req.reopenRequest())
        Assert.True(fromDB(Of Request)(req.ID).isOpen)
        Assert.Null(req.usersID)
        Assert.True(req.acceptRequest())
        ' Completing a request is expected to write one ToProduction rotation with amount -1 and
        ' the whole pallet quantity of 50. It also closes the lot with an outgoing date and
        ' rotation, and empties the location.
        Assert.True(req.complete())

        Assert.True(fromDB(Of Request)(req.ID).isClosed)
        ' Single fails unless exactly one rotation references the request.
        Dim rotation = ObjectCreationManager.getListByFilter("RequestID = " & req.ID, GetType(StockRotation), RNS).Cast(Of StockRotation).Single
        Assert.Equal(AlraVex.rotationTypeToProduction.ID, rotation.stateID)
        Assert.Equal(-1D, rotation.amount)
        Assert.Equal(50D, rotation.quantity)
        Assert.Equal(location.ID, rotation.referencedID)
        Dim lot = fromDB(Of ArticleLotNumber)(lotID)
        ' A year of at least 1950 shows that a real outgoing date was written.
        Assert.True(lot.outgoingDate.Year >= 1950)
        Assert.Equal(rotation.ID, lot.outgoingStockRotationID)
        Dim emptied = fromDB(Of StockLocation)(location.ID)
        Assert.Equal(0D, emptied.stock)
        Assert.Null(emptied.articleID)
        Assert.Null(emptied.articleLotNumberID)
        ' A closed request cannot be completed again.
        Assert.False(req.complete())

        ' Cancel an open request.
        Dim other = newRequest(art, Nothing)
        ' An open request without a location can be cancelled once. A second cancelRequest returns
        ' False because the request is already cancelled.
        Assert.True(other.cancelRequest())
        Assert.True(fromDB(Of Request)(other.ID).isCancelled)
        Assert.False(other.cancelRequest())
    End Sub

    ''' <summary>
    ''' Three lot pallets expire on 2031-01-01, 2030-06-01 and 2032-01-01, so the 2030-06-01 pallet
    ''' is picked. A production return expiring even later, in 2033, then wins over all three.
    ''' </summary>
    <Fact>
    Public Sub NextStockLocation_TakesProductionReturnFirstThenEarliestExpiry()
        Dim art = newArticle(Article.TypeToken.L)
        bookPallet(art, 10, "LB010", New Date(2031, 1, 1))
        Dim earliestExpiry = bookPallet(art, 10, "LB020", New Date(2030, 6, 1))
        bookPallet(art, 10, "LB030", New Date(2032, 1, 1))

        ' The request is never saved. getNextStockLocation works from its article alone.
        Dim req As New Request(True) With {.article = art}
        Assert.Equal(earliestExpiry.ID, req.getNextStockLocation().ID)

        Dim returned = bookPallet(art, 10, "LB040", New Date(2033, 1, 1), productionReturn:=True)
        Assert.Equal(returned.ID, req.getNextStockLocation().ID)
    End Sub

    ''' <summary>
    ''' A pallet booked before the article was switched to lot tracking has no lot number; a
    ''' production return of it does not keep the earliest expiry from being taken.
    ''' </summary>
    <Fact>
    Public Sub NextStockLocation_ProductionReturnWithoutLot_StillTakesEarliestExpiry()
        ' The article starts untracked, so its first pallet, a production return, has no lot.
        Dim art = newArticle(Article.TypeToken.V)
        bookPallet(art, 10, productionReturn:=True)
        art.BeginEdit(art)
        art.articleTypeToken = Article.getTypeToken("Chargen")
        Assert.True(BaseClassData.SaveObjects(New List(Of BaseClassData) From {art}))
        ' Of the two lot returns, 2030-06-01 must win over 2031-06-01 and over the lotless return
        ' booked earlier.
        Dim earliestExpiry = bookPallet(art, 10, "LB050", New Date(2030, 6, 1), productionReturn:=True)
        bookPallet(art, 10, "LB060", New Date(2031, 6, 1), productionReturn:=True)

        Dim req As New Request(True) With {.article = art}
        Assert.Equal(earliestExpiry.ID, req.getNextStockLocation().ID)
    End Sub

    ''' <summary>A production request needs an article: without one it is not saved.</summary>
    <Fact>
    Public Sub ProductionRequest_WithoutArticle_IsNotSaved()
        ' The request has no article, so Save is expected to return Nothing. The Finally block
        ' removes it in case it was stored anyway.
        Dim req As New Request(True) With {.state = State.getRequestState(Request.RequestState.Open), .lineID = 5}
        Try
            Assert.Null(req.Save())
        Finally
            ' An open request without an article would disturb getNextStockLocation for every article.
            If req.ID.HasValue Then req.Delete()
        End Try
    End Sub

    <Fact>
    Public Sub AlraVexLists_ReturnWhatWasSaved()
        ensureCurrentUser()
        Dim art = newArticle(Article.TypeToken.V)
        ' A locked pallet of an untracked article. This one pallet must appear in the article,
        ' location, release, rotation and request lists below.
        Dim locked = bookPallet(art, 20, palletLocked:=True)
        Dim req = newRequest(art, locked)

        Assert.Contains(AlraVex.getArticleList(True), Function(x) x.ID = art.ID)
        Assert.Contains(AlraVex.getStockLocationList(True, False), Function(x) x.ID = locked.ID)
        Assert.Contains(AlraVex.getStockLocationToReleaseList(True), Function(x) x.ID = locked.ID)
        ' The same date returns the pallet's incoming rotation with the first flag set, but not
        ' when only the second flag is set.
        Assert.Contains(AlraVex.getStockRotationList(Date.Today, True, False, False), Function(x) x.referencedID = locked.ID)
        Assert.DoesNotContain(AlraVex.getStockRotationList(Date.Today, False, True, False), Function(x) x.referencedID = locked.ID)
        Assert.Contains(AlraVex.getRequestList(), Function(x) x.ID = req.ID)
        Assert.Contains(AlraVex.getRequestsOpen(), Function(x) x.ID = req.ID)
        Assert.Contains(AlraVex.getStockRotationListByArticleNameQuery(art.articleNo, True, True, True), Function(x) x.referencedID = locked.ID)
    End Sub

    <Fact>
    Public Sub StockTaking_CorrectsQuantityAndClearsStock()
        Dim art = newArticle(Article.TypeToken.L)
        Dim location = bookPallet(art, 50, "LB300", New Date(2030, 1, 1))
        Dim lotID = location.articleLotNumberID

        ' UCTabStockTaking.btnEditQuantity/btnSaveStockLocation with 45 counted.
        location.BeginEdit(location)
        ' 45 units are counted on a pallet that was booked with 50.
        location.quantity = Decimal.Parse("45")
        Assert.True(location.isModified)
        Dim correction = stockTakingRotation(location)
        ' The sign follows the direction of the change, and the quantity is its size. Counting 45
        ' against a previous 50 gives amount -1 and quantity 5.
        correction.amount = If(location.quantity > location.previousQuantity, 1, If(location.quantity < location.previousQuantity, -1, 0))
        correction.quantity = Math.Abs(location.quantity - location.previousQuantity)
        Assert.True(BaseClassData.SaveObjects(New List(Of BaseClassData) From {correction, location}, False))
        Assert.Equal(45D, fromDB(Of StockLocation)(location.ID).quantity)
        Dim storedCorrection = fromDB(Of StockRotation)(correction.ID)
        Assert.Equal(-1D, storedCorrection.amount)
        Assert.Equal(5D, storedCorrection.quantity)
        Assert.Equal(AlraVex.rotationTypeStockTaking.ID, storedCorrection.stateID)

        ' UCTabStockTaking.btnClearStock.
        location.BeginEdit(location)
        ' The clearing rotation is built while the location still holds its article, its lot and a
        ' stock of 1. stockTakingRotation copies those values, so this call must come before the
        ' lines below clear them. The amount becomes -1.
        Dim clearing = stockTakingRotation(location)
        clearing.amount = -location.stock
        ' The lot is closed with the clearing rotation as its outgoing rotation. The lot is not in
        ' the save list, yet its stored outgoing data is checked afterwards.
        location.articleLotNumber.BeginEdit(location)
        location.articleLotNumber.outgoingDate = Date.Now
        location.articleLotNumber.outgoingStockRotation = clearing
        clearing.articleLotNumber = location.articleLotNumber
        location.stock = 0
        location.quantity = 0
        location.incomingDate = Nothing
        location.article = Nothing
        location.articleLotNumber = Nothing
        Assert.True(BaseClassData.SaveObjects(New List(Of BaseClassData) From {location, clearing}, False))

        Dim cleared = fromDB(Of StockLocation)(location.ID)
        Assert.Equal(0D, cleared.stock)
        Assert.Null(cleared.articleID)
        Dim lot = fromDB(Of ArticleLotNumber)(lotID)
        Assert.True(lot.outgoingDate.Year >= 1950)
        Assert.Equal(clearing.ID, lot.outgoingStockRotationID)
        Assert.Equal(-1D, fromDB(Of StockRotation)(clearing.ID).amount)
    End Sub

    ''' <summary>UCTabStockTaking.createStockTakingStockRotation.</summary>
    Private Shared Function stockTakingRotation(stockLoc As StockLocation) As StockRotation
        ' The function copies the location's article, stock, quantity and lot into a StockTaking
        ' rotation. The caller then overwrites amount and quantity to fit the correction.
        Dim stockRot As New StockRotation
        stockRot.BeginEdit(stockLoc)
        stockRot.article = stockLoc.article
        stockRot.state = State.getStockRotationState(StockRotation.StockRotationTypes.StockTaking)
        stockRot.amount = stockLoc.stock
        stockRot.quantity = stockLoc.quantity
        stockRot.stockLocation = stockLoc
        stockRot.articleLotNumber = stockLoc.articleLotNumber
        Return stockRot
    End Function

    <Fact>
    Public Sub ReleasingAPallet_UnlocksItAndDropsItFromTheReleaseList()
        Dim art = newArticle(Article.TypeToken.V)
        Dim location = bookPallet(art, 20, palletLocked:=True)
        Assert.Contains(AlraVex.getStockLocationToReleaseList(True), Function(x) x.ID = location.ID)

        ' UCTabGoodsRelease.btnRelease_Click.
        location.BeginEdit(location)
        ' Releasing a pallet only clears palletLocked. The pallet must then drop out of
        ' getStockLocationToReleaseList.
        location.palletLocked = False
        Assert.True(location.Save > 0)

        Assert.False(fromDB(Of StockLocation)(location.ID).palletLocked)
        Assert.DoesNotContain(AlraVex.getStockLocationToReleaseList(True), Function(x) x.ID = location.ID)
    End Sub

    <Fact>
    Public Sub DeletingAnEmptyLocation_HidesItUntilItIsRestored()
        Dim location As New StockLocation(True)
        location.BeginEdit(location)
        location.description = DatabaseFixture.UniqueName("LOC")
        location.state = State.getState(State.DefaultStates.None, "StockLocation")
        Assert.True(location.Save > 0)

        ' UCTabStockTaking.toggleDeleteStockLocation, delete and then restore.
        location.BeginEdit(location)
        ' A location is deleted by giving it the Deleted default state of its own type name. It is
        ' restored by setting the None state again.
        location.state = State.getState(State.DefaultStates.Deleted, location.GetType.Name)
        Assert.True(location.Save > 0)
        Assert.True(fromDB(Of StockLocation)(location.ID).inDeletedState)
        ' getUnDeletedStockLocation returns Nothing for a location in the deleted state.
        Assert.Null(AlraVex.getUnDeletedStockLocation(location.ID.Value))
        ' The list with deleted locations, then a default call: the second shows no deleted one.
        Assert.Contains(AlraVex.getStockLocationList(False, True), Function(x) x.ID = location.ID)
        ' The call without arguments must leave out the deleted location that the (False, True)
        ' call above included.
        Assert.DoesNotContain(AlraVex.getStockLocationList(), Function(x) x.ID = location.ID)

        location.BeginEdit(location)
        location.state = State.getState(State.DefaultStates.None, location.GetType.Name)
        Assert.True(location.Save > 0)
        Assert.NotNull(AlraVex.getUnDeletedStockLocation(location.ID.Value))
    End Sub

    <Fact>
    Public Sub LotNumberCheck_AcceptsLNumbersAndRejectsMalformedOnes()
        ' An empty result means the lot number is valid. Upper and lower case pass, while an empty
        ' string, a number without the leading L, and a number with a space fail.
        Assert.Equal("", ArticleLotNumber.checkIsValidLotNumber("LB123"))
        Assert.Equal("", ArticleLotNumber.checkIsValidLotNumber("lb123"))
        Assert.NotEqual("", ArticleLotNumber.checkIsValidLotNumber(""))
        Assert.NotEqual("", ArticleLotNumber.checkIsValidLotNumber("B123"))
        Assert.NotEqual("", ArticleLotNumber.checkIsValidLotNumber("L B12"))
    End Sub

    <Fact>
    Public Sub ArticleImportHelpers_GiveTokenAndCleanDescription()
        ' ExcelImport reads the type column through getTypeToken and compares its result.
        Assert.Equal("L", Article.getTypeToken("Chargen"))
        ' Surrounding spaces and lower case still give the token L. An unknown name gives an empty
        ' token.
        Assert.Equal("L", Article.getTypeToken(" l "))
        Assert.Equal("V", Article.getTypeToken("Kein Lager"))
        Assert.Equal("", Article.getTypeToken("Unbekannt"))
        Assert.Equal("Chargen", Article.articleTypeTranslated("L"))
        Dim lotArticle As New Article With {.articleTypeToken = Article.getTypeToken("Chargen")}
        Assert.True(lotArticle.isLotNumberArticle)
        ' CR LF and tab are each replaced by the given separator, and the ends are trimmed.
        Assert.Equal("Schraube M8 verzinkt", Article.sanitizeDescription(" Schraube" & vbCrLf & "M8" & vbTab & "verzinkt ", " "))
    End Sub

    <Fact>
    Public Sub Barcodes_ParseArticleLotExpiryAndLocation()
        ' Article number after "FS".
        Assert.Equal("12345678", BarcodeHelper.parseArticleNoBarcode("FS12345678"))
        ' Without the FS prefix, no article number is parsed.
        Assert.Equal("", BarcodeHelper.parseArticleNoBarcode("12345678"))
        ' "99", two characters, yyMMdd, "10", then the lot from L on.
        Assert.Equal("15.03.2027", BarcodeHelper.parseExpirationDateFromBarcode("9901270315" & "10" & "LB12345678"))
        ' The lot is everything from the L after the "10" marker.
        Assert.Equal("LB12345678", BarcodeHelper.parseArticleLotNoFromBarcode("9901270315" & "10" & "LB12345678"))
        ' Month 13 is not a valid yyMMdd date, so no expiry is returned.
        Assert.Equal("", BarcodeHelper.parseExpirationDateFromBarcode("9901271315" & "10" & "LB12345678"))
        ' Without an L after "10", no lot number is returned.
        Assert.Equal("", BarcodeHelper.parseArticleLotNoFromBarcode("9901270315" & "10" & "XB12345678"))
        ' Location after "XXX".
        Assert.Equal("0102", BarcodeHelper.parseStockLocationBarcode("XXX0102"))
        ' Without the XXX prefix, no location is parsed.
        Assert.Equal("", BarcodeHelper.parseStockLocationBarcode("A-0102"))
    End Sub

End Class
