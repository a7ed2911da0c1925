' Models a material request stored in the Request table. It loads from a DataRow, resolves the
' related article, lot number, stock location, user and state by ID through ObjectCreationManager,
' and validates itself through the Error property. Each ID property is paired with an object
' property; the two keep each other in step and raise PropertyChanged for both sides. A request
' moves from Open to InProgress through acceptRequest and from InProgress to Closed through
' complete, or to Cancelled through cancelRequest, while reopenRequest returns InProgress to Open.
' getNextStockLocation ranks the article's stock locations for picking, and complete books the
' consumption by building a StockRotation and reducing the chosen location before saving.
Imports BrisaTec.Configs.BrisaTecConfig
Imports BrisaTec.DBs.BrisaTecDB
Imports RBLicense

<Serializable()> Public Class Request
    Inherits BaseClassData

    ''' <summary>
    ''' Backing field for both ID and requestID. It is filled only from the DataRow or by the
    ''' requestID setter, so it stays Nothing for a request that has never been stored, and several
    ''' checks below use that to tell new requests apart.
    ''' </summary>
    Private _requestID As Integer?

    '#####################################################################################################
    '###############         Base MEthods
    '#####################################################################################################
    Overrides ReadOnly Property tableName() As String
        Get
            Return TAB.Request
        End Get
    End Property

    Overrides ReadOnly Property ID As Integer?
        Get
            ' ID exposes the same field as requestID, so a null ID means the request is not yet
            ' stored. Error and getNextStockLocation both branch on that.
            Return _requestID
        End Get
    End Property


    Public Sub New(ByVal createNewGuiObject As Boolean)

        ' With True, the constructor fills in the defaults of a fresh editable request. A failure
        ' there is logged rather than thrown, which leaves a partly initialised object.
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject(True)
            Catch e As Exception
                LogManager.logError(e, "Error creating new GUI object. ", True, False)
            End Try
        End If
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates a RequestObject from a DataRow of the Request Table
    ''' </summary>
    Public Sub New(ByVal requestRow As DataRow)
        ' The base constructor receives the row first. The fields below are then written directly,
        ' bypassing the property setters, so no related objects are loaded and no change events
        ' fire during construction.
        MyBase.New(requestRow)

        Try
            Dim drw As DataRow = requestRow
            ' Each column maps DBNull to Nothing. For the non-nullable _amount, a null Amount
            ' column therefore becomes 0, because Nothing converts to the Decimal default.
            _requestID = If(IsDBNull(drw("RequestID")), Nothing, drw("RequestID"))
            _articleID = If(IsDBNull(drw("ArticleID")), Nothing, drw("ArticleID"))
            _articleLotNumberID = If(IsDBNull(drw("ArticleLotNumberID")), Nothing, drw("ArticleLotNumberID"))
            _stockLocationID = If(IsDBNull(drw("StockLocationID")), Nothing, drw("StockLocationID"))
            _lineID = If(IsDBNull(drw("LineID")), Nothing, drw("LineID"))
            _amount = If(IsDBNull(drw("Amount")), Nothing, drw("Amount"))
            _stateID = If(IsDBNull(drw("StateID")), Nothing, drw("StateID"))
            _usersID = If(IsDBNull(drw("UsersID")), Nothing, drw("UsersID"))
            Me.AcceptChanges()
        Catch e As Exception
            ' A missing column or a type mismatch stops the remaining assignments. The object
            ' still exists, holding whatever fields were set before the failure, and AcceptChanges
            ' is skipped.
            LogManager.logError(e, "Error creating RequestObject. ", True, False)
        End Try

    End Sub

    Public Overrides Function Save() As Integer?
        ' Defaults are filled only when the fields are empty, so re-saving an existing request
        ' keeps its creation time. The creator becomes the user currently assigned to the request.
        If IsNothing(createTime) Then createTime = DateTime.Now
        If IsNothing(createdBy) Then createdBy = users

        ' The write is delegated to the overload that takes the object. Callers such as
        ' acceptRequest, cancelRequest and selectNextStockLocation treat a result greater than 0
        ' as success.
        Return Save(Me)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional ByVal resetAll As Boolean = True)
        ' Clearing requestID makes ID Nothing, which switches Error and getNextStockLocation to
        ' their new-request rules. amount starts at 1 instead of the field default of 0.
        _isModified = True
        Me.requestID = Nothing
        Me.article = Nothing
        Me.createTime = DateTime.Now
        Me.modifyTime = DateTime.Now
        Me.amount = 1
    End Sub

    ''' <summary>
    ''' Builds one message line per failed rule and returns them joined, so an empty string means
    ''' every check passed. Each failing rule also raises PropertyChanged for the property at fault,
    ''' so listeners read it again.
    ''' </summary>
    Overrides ReadOnly Property [Error] As String
        Get
            Dim Fehler As String = ""

            ' A missing or negative articleID adds this message.
            If Not articleID.HasValue OrElse articleID.Value < 0 Then
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(articleID)))
                Fehler &= "ArticleNr. nicht gesetzt" & Environment.NewLine
            End If

            ' state is read through its getter, so this check may trigger a load by _stateID. A
            ' state outside the 'Request' group is rejected there and counts as missing.
            If IsNothing(state) Then
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(state)))
                Fehler &= "Status nicht angegeben." & Environment.NewLine
            End If
            ' The line rules apply only to unsaved requests, where ID is Nothing. Stored requests
            ' are never checked against the line again.
            If Not (ID.HasValue) Then
                If IsNothing(lineID) Then
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(lineID)))
                    Fehler &= "Produktionslinie nicht angegeben." & Environment.NewLine
                End If
            End If
            If Not (ID.HasValue) Then
                ' When lineID is Nothing, both comparisons yield Nothing, which If treats as not
                ' true. An empty line therefore produces only the previous message, not this one.
                ' Example: a new request with lineID 31 gets 'Produktionslinie (31) muss eine
                ' Nummer zwischen 1 und 30 sein.'
                If lineID < 1 Or lineID > 30 Then
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(lineID)))
                    Fehler &= $"Produktionslinie ({lineID}) muss eine Nummer zwischen 1 und 30 sein.{Environment.NewLine}"
                End If
            End If

            Return Fehler
        End Get
    End Property

    Public Overrides ReadOnly Property canMoveOrDelete As Boolean
        Get
            ' No condition is checked, so every request may be moved or deleted whatever its
            ' state.
            Return True
        End Get
    End Property

    '#####################################################################################################
    '###############         Local Properties
    '#####################################################################################################
    Public Property requestID As Integer?
        Get
            Return _requestID
        End Get
        Set(value As Integer?)
            ' Object.Equals on the boxed nullable values treats two Nothing values as equal, so
            ' reassigning the same ID raises no event. The same guard appears in every setter
            ' below.
            If Not Object.Equals(_requestID, value) Then
                _requestID = value

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(requestID)))
            End If
        End Set
    End Property


    Private _articleID As Integer?
    Public Property articleID As Integer?
        Get
            Return _articleID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_articleID, value) Then
                _articleID = value
                Try
                    ' Assigns through the article property, whose setter copies the loaded
                    ' article's ID back into _articleID and raises both the articleID and article
                    ' events. A negative ID yields no article. Because that setter ignores Nothing
                    ' for the ID, _articleID keeps the negative value, and Error then reports
                    ' 'ArticleNr. nicht gesetzt'.
                    article = CType(If(_articleID < 0, Nothing, ObjectCreationManager.getObjectByID(_articleID, GetType(Article), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)), Article)
                Catch e As Exception
                    LogManager.logError(e, "Error retrieving Article using ID " & _articleID & ". ", True, False)
                End Try

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(articleID)))
            End If
        End Set
    End Property


    Private _article As Article
    Public Property article As Article
        Get
            ' Lazy load: the article is fetched again when nothing is cached, or the cached
            ' article has no ID, and an ID is known. The ElseIf drops a cached saved article once
            ' _articleID has been cleared. Because the load assigns through the setter, reading
            ' this property can itself raise change events.
            If (IsNothing(_article) OrElse _article.ID Is Nothing) And _articleID.HasValue Then
                Try
                    article = CType(If(_articleID < 0, Nothing, ObjectCreationManager.getObjectByID(_articleID, GetType(Article), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)), Article)
                Catch e As Exception
                    LogManager.logError(e, "Error retrieving Article using ID " & _articleID & ". ", True, False)
                End Try
            ElseIf Not IsNothing(_article) AndAlso Not _article.ID Is Nothing AndAlso Not _articleID.HasValue Then
                _article = Nothing
            End If
            Return _article
        End Get
        Set(value As Article)
            If Not Object.Equals(_article, value) Then
                _article = value
                ' Setting Nothing clears only the object and leaves _articleID as it was, so the
                ' getter loads that ID again on the next read.
                If Not IsNothing(value) Then
                    _articleID = value.ID
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(articleID)))
                End If
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(article)))
            End If
        End Set
    End Property

    Private _lineID As Integer?
    Public Property lineID As Integer?
        Get
            Return _lineID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_lineID, value) Then
                _lineID = value

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(lineID)))
            End If
        End Set
    End Property

    Private _articleLotNumberID As Integer?
    Public Property articleLotNumberID As Integer?
        Get
            Return _articleLotNumberID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_articleLotNumberID, value) Then
                _articleLotNumberID = value
                ' Changing the ID discards the cached lot object instead of loading it. The
                ' articleLotNumber getter fetches the matching object on its next read.
                _articleLotNumber = Nothing

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(articleLotNumberID)))
            End If
        End Set
    End Property

    Private _articleLotNumber As ArticleLotNumber
    Public Property articleLotNumber As ArticleLotNumber
        Get
            ' Unlike the article getter, this writes the field directly, so loading a lot number
            ' raises no change events.
            If (IsNothing(_articleLotNumber) OrElse _articleLotNumber.ID Is Nothing) And _articleLotNumberID.HasValue Then
                Try
                    _articleLotNumber = CType(If(_articleLotNumberID < 0, Nothing, ObjectCreationManager.getObjectByID(_articleLotNumberID, GetType(ArticleLotNumber), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)), ArticleLotNumber)
                Catch e As Exception
                    LogManager.logError(e, "Error retrieving articleLotNumber using ID " & _articleLotNumberID & ". ", True, False)
                End Try
            ElseIf Not IsNothing(_articleLotNumber) AndAlso Not _articleLotNumber.ID Is Nothing AndAlso Not _articleLotNumberID.HasValue Then
                _articleLotNumber = Nothing
            End If
            Return _articleLotNumber
        End Get
        Set(value As ArticleLotNumber)
            If Not Object.Equals(_articleLotNumber, value) Then
                _articleLotNumber = value
                ' As with article, assigning Nothing keeps the previous ID, so the getter reloads
                ' that lot number on the next read.
                If Not IsNothing(value) Then
                    _articleLotNumberID = value.ID
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(articleLotNumberID)))
                End If
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(articleLotNumber)))
            End If
        End Set
    End Property

    Private _amount As Decimal
    Public Property amount As Decimal?
        Get
            ' The field is a plain Decimal, so the getter never returns Nothing. A request built
            ' without data reads as 0 unless CreateNewGUIObject set it to 1.
            Return New Decimal?(_amount)
        End Get
        Set(value As Decimal?)
            ' The Decimal field is compared boxed against the Decimal? value. A differing value
            ' must not be Nothing, because .Value on an empty nullable throws
            ' InvalidOperationException, which nothing here catches.
            If Not Object.Equals(_amount, value) Then
                _amount = value.Value

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(amount)))
            End If
        End Set
    End Property

    Private _stockLocationID As Integer?

    ''' <summary>
    ''' Läd das StocklocationObject mit der ID _stockLocationID aus der Datenbank. Setzt die ID und das Object innerhalb von request
    ''' </summary>
    Public Property stockLocationID As Integer?
        Get
            Return _stockLocationID
        End Get
        Set(value As Integer?)
            ' This setter loads straight into _stockLocation instead of going through the
            ' stockLocation property, so only the events raised here fire. A negative ID clears
            ' the location object but keeps the negative ID.
            If Not Object.Equals(_stockLocationID, value) Then
                _stockLocationID = value
                Try
                    _stockLocation = CType(If(_stockLocationID < 0, Nothing, ObjectCreationManager.getObjectByID(_stockLocationID, GetType(StockLocation), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)), StockLocation)
                    ' Raised inside the Try, so a failed load logs the error and skips the
                    ' stockLocation event. stockLocationID is still announced below.
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(stockLocation)))
                Catch e As Exception
                    LogManager.logError(e, "Error retrieving stockLocation using ID " & _stockLocationID & ". ", True, False)
                End Try
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(stockLocationID)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Moves the request to another stock location and saves it immediately. Returns True only when
    ''' a location was chosen and Save returned a positive result. With no alternatives, or when
    ''' none is chosen, it falls through to the error log 'Artikel in keinem anderen Lagerort
    ''' vorhanden.' and returns False.
    ''' </summary>
    Public Function selectNextStockLocation() As Boolean
        LogManager.logDebug(Me.translatedDocumentName & ": selecting next stocklocation. " & If(Not IsNothing(stockLocation), " current location is " & stockLocation.description, ""), True, Nothing)
        If alternateLocations.Count > 0 Then
            Dim newLocation = getNextStockLocation()
            If Not IsNothing(newLocation) Then
                ' Wenn neuelocation gefunden: setze sie
                If Not editMode Then BeginEdit(Me)
                ' Assigned through the property so stockLocationID follows. For lot-number
                ' articles the request also takes over the lot number stored at the new location,
                ' which may be Nothing.
                stockLocation = newLocation

                If article.isLotNumberArticle Then
                    articleLotNumber = newLocation.articleLotNumber
                End If

                LogManager.logDebug(Me.translatedDocumentName & ": selected next stocklocation. " & If(Not IsNothing(newLocation), " new location is " & newLocation.description, ""), True, Nothing)
                If Me.Save() > 0 Then Return True
                Return False
            Else
                LogManager.logDebug(Me.translatedDocumentName & ": No other stocklocation available. ", True, Nothing)
            End If
        End If
        LogManager.logError(Nothing, "Artikel in keinem anderen Lagerort vorhanden.", True, False)
        Return False
    End Function

    ''' <summary>
    ''' Picks the stock location the next pick should come from, or returns Nothing. It first sets
    ''' the candidate list, then removes locations claimed by other pending requests, then narrows
    ''' the list rule by rule and returns the first entry of the final ordering. Any exception is
    ''' logged, and the method then returns the first entry of whatever list it had reached.
    ''' </summary>
    Public Function getNextStockLocation() As StockLocation
        '''  **************  Select next StockLocation
        ' All stocklocations for this article
        Dim availableLocations As List(Of StockLocation) = New List(Of StockLocation)
        Try
            If Not IsNothing(article) AndAlso article.stockLocationList.Count > 0 Then
                ''' 1. Wenn kein Stocklocation bisher ausgewaehlt ist, gebe es den Kopf der Liste
                ''' 2. wenn ein Stocklocation ausgewaehlt ist:
                '''     a. Suche eine Stocklocation mit juengeremDatum als die bisher ausgewaehlte
                '''     b. wenn nicht gefunden, gebe es den Kopf der Alternativliste
                If IsNothing(stockLocation) Then
                    ' First stockLocation Request
                    availableLocations = article.stockLocationList
                ElseIf alternateLocations.Count > 0 Then
                    ' Es gibt bereits ausgewählte Lagerorte
                    Dim olderLocations = alternateLocations.FindAll(Function(x) x.incomingDate > Me.stockLocation.incomingDate)
                    ' With a location already set, the candidates are the alternates whose
                    ' incomingDate is later than the current one's. Example: a current location
                    ' received on day 10 with alternates from days 5, 12 and 20 gives the day 12
                    ' and day 20 entries. If only the day 5 entry existed, all alternates would be
                    ' used.
                    If olderLocations.Count > 0 Then
                        availableLocations = olderLocations
                    Else
                        availableLocations = alternateLocations
                    End If
                End If

                ' Only for unsaved requests with more than one candidate: locations already held
                ' by any open or in-progress request for the same article are removed. A single
                ' candidate is kept even when another request holds it.
                If ID Is Nothing AndAlso availableLocations.Count > 1 Then
                    ' ignore StockLocations that are already assigned to a different, open or inprogress request (for new requests)
                    Dim CurrentOpenRequests = AlraVex.getRequestsOpen()
                    CurrentOpenRequests.AddRange(AlraVex.getRequestInProgress())
                    ' Matching is by articleID, so every pending request for this article counts.
                    ' That includes requests with no location, which the loop skips.
                    Dim olderRequests = CurrentOpenRequests.FindAll(Function(x) x.articleID = article.articleID)
                    If olderRequests.Count > 0 Then
                        LogManager.logDebug("Removing " & olderRequests.Count.ToString & " Stocklocation(s) for article " & article.translatedDocumentName & " that are already selected requests that are open/in progress.", True, Nothing)
                        For Each olderRequest In olderRequests
                            If Not IsNothing(olderRequest.stockLocation) AndAlso availableLocations.Contains(olderRequest.stockLocation) Then
                                LogManager.logDebug("Removing stocklocation '" & olderRequest.stockLocation.description & "' -> " & (availableLocations.Count - 1).ToString & " remaining.", True, Nothing)
                                availableLocations.Remove(olderRequest.stockLocation)
                            End If
                        Next
                    End If
                End If

                ' An empty candidate list ends the search with a log entry, a modal message box
                ' and Nothing. This also happens when a location is already set but the article
                ' has no other locations, because the candidate list then stays empty.
                If availableLocations.Count = 0 Then
                    LogManager.logDebug("Die Anfrage wird ohne Lagerort erstellt, da für Artikel " & article.articleNo & " kein Lagerort gefunden wurde. (Möglicherweise ist bereits eine Anfrage für diesen Artikel offen).", True, Nothing)
                    MsgBox("Die Anfrage wird ohne Lagerort erstellt, da für Artikel " & article.articleNo & " kein Lagerort gefunden wurde. (möglicherweise ist bereits eine Anfrage für diesen Artikel offen).")
                    Return Nothing
                ElseIf availableLocations.Count = 1 Then
                    Return availableLocations.First
                Else
                    ' StockLocation prüfen.
                    ' Vorrangig älteste Lotnummer nehmen
                    ' Wenn kein Lotnumber: neuestes Lagerjahr verwenden
                    ' Wenn Lagerjahr gleich: älteste Tag nummer
                    ' älteste Rückgeführt und älteste Eingang Juni 2024

                    ' LotnumberArticle:
                    If article.isLotNumberArticle Then
                        LogManager.logDebug("Found " & availableLocations.Count & " Stocklocations for article " & article.translatedDocumentName & ": " & String.Join(",", availableLocations.Select(Function(x) x.description)), True, Nothing)
                        ' only continue with stocklocations, that have lotnumbers
                        If availableLocations.Any(Function(x) Not IsNothing(x.articleLotNumber) AndAlso x.articleLotNumber.lotNumberValue.HasValue AndAlso x.articleLotNumber.lotNumberValue > 0) Then
                            ' For lot-number articles, only locations whose lot has a positive
                            ' lotNumberValue stay in play; if none has one, the user is told and
                            ' Nothing is returned. After this filter every remaining location has
                            ' a non-null articleLotNumber, and later lambdas rely on that without
                            ' checking.
                            availableLocations = availableLocations.FindAll(Function(x) Not IsNothing(x.articleLotNumber) AndAlso x.articleLotNumber.lotNumberValue.HasValue AndAlso x.articleLotNumber.lotNumberValue > 0)
                            LogManager.logDebug("Found " & availableLocations.Count & " Stocklocations with valid ArticleLotnumbers for " & article.translatedDocumentName & ": " & String.Join(",", availableLocations.Select(Function(x) x.articleLotNumber.lotNumber).Distinct), True, Nothing)
                        Else
                            MsgBox("Für Artikel " & article.articleNo & " gibt es " & availableLocations.Count & " Lagerorte, aber die Chargennummern fehlen oder sind in keinem bekannten Format!")
                            Return Nothing
                        End If

                        ' Why this? Stocklocation.incomingDate seems to change, when belonging StockRotation.outgoingdate is set?!? Dirty hack, but I noticed to late
                        If availableLocations.Any(Function(x) x.productionReturn) Then
                            ' When any candidate is flagged productionReturn, only the flagged
                            ' ones remain, so returned goods take precedence over every later
                            ' rule.
                            availableLocations = availableLocations.FindAll(Function(x) x.productionReturn)
                            LogManager.logDebug("There are " & availableLocations.Count & " Stocklocations marked as returned from Production (Flag ProductionReturn), those will be used first: " &
                                          String.Join(",", availableLocations.Select(Function(x) x.articleLotNumber.lotNumber).Distinct), True, Nothing)
                        End If

                        ' If at least one lot has an expiration date after the year 2000, lots
                        ' without such a date are dropped and the earliest expiration wins
                        ' outright. The year-letter, day-number and incoming-date steps below are
                        ' then skipped. Example: expirations in May and March of the same year
                        ' plus one lot without a date give the March location.
                        If availableLocations.Any(Function(x) Not IsNothing(x.articleLotNumber) AndAlso Not IsNothing(x.articleLotNumber.expirationDate) AndAlso x.articleLotNumber.expirationDate.Year > 2000) Then
                            ' if all ArticleLotNumbers have an expiration date set, favor that. Else use the Incoming Date as usual.
                            Dim prevCount = availableLocations.Count
                            availableLocations = availableLocations.FindAll(Function(x) Not IsNothing(x.articleLotNumber) AndAlso Not IsNothing(x.articleLotNumber.expirationDate) AndAlso x.articleLotNumber.expirationDate.Year > 2000)
                            LogManager.logDebug(availableLocations.Count & " of " & prevCount & " ArticleLotNumbers have an expiration date set. Selecting the oldest expirationdate. ", True, Nothing)
                            availableLocations = availableLocations.OrderBy(Function(x) x.articleLotNumber.expirationDate).ToList
                            Return availableLocations.First
                        End If

                        ' Get the minimum Lot Year Code Letter index available in the remaining StockLocations
                        Dim minLotYearIndex As Integer = -1
                        ' Finds the smallest yearLotLetterIndex among lots that have both an index
                        ' and a lotNumberValue. A result of -1 means no lot qualified.
                        For Each sl In availableLocations
                            If Not IsNothing(sl.articleLotNumber) AndAlso Not sl.articleLotNumber.yearLotLetterIndex Is Nothing AndAlso Not sl.articleLotNumber.lotNumberValue Is Nothing Then
                                If (minLotYearIndex < 0) OrElse sl.articleLotNumber.yearLotLetterIndex < minLotYearIndex Then
                                    ' yearlotletterindex > minLotYearIndex => newer than previous item. Skip item.
                                    minLotYearIndex = sl.articleLotNumber.yearLotLetterIndex
                                End If
                            End If
                        Next
                        ' Apply LotYearLetter filter
                        If minLotYearIndex >= 0 AndAlso minLotYearIndex < SystemOptionsManager.LotNumberYearCodeArray.Length Then
                            ' Applied only when the index is valid for LotNumberYearCodeArray, and
                            ' then only lots with exactly that index remain. Example: indexes 3, 2
                            ' and 2 leave the two lots with index 2.
                            availableLocations = availableLocations.FindAll(Function(x) x.articleLotNumber.yearLotLetterIndex.HasValue AndAlso x.articleLotNumber.yearLotLetterIndex = minLotYearIndex)
                            LogManager.logDebug("Selecting LotNumbers with Year Code '" & SystemOptionsManager.LotNumberYearCodeArray(minLotYearIndex) & "': " & availableLocations.Count & " ArticleLotNumbers remaining: " & String.Join(",", availableLocations.Select(Function(x) x.articleLotNumber.lotNumber).Distinct), True, Nothing)
                        End If

                        ' ************************************
                        ' * Return immediately StockLocations with incomingDate last year, no matter the last number in ArticleLotNumber
                        Dim SLLastYear = availableLocations.FindAll(Function(x) x.incomingDate.Year < DateTime.Today.Year)
                        ' If any remaining location was received in an earlier calendar year than
                        ' today, only those locations are kept, whatever their day numbers.
                        If SLLastYear.Count > 0 Then
                            availableLocations = SLLastYear
                            LogManager.logDebug("Found " & SLLastYear.Count & " StockLocations with incomingDates last year with ArticleLotnumbers for " & article.translatedDocumentName & ". Using these up first: " & String.Join(",", availableLocations.Select(Function(x) x.description)), True, Nothing)
                        End If

                        ' ************************************
                        ' * One Year & LotYearLetter is in Stock, Pick all oldest LotNumbers
                        availableLocations = availableLocations.OrderBy(Function(x) x.articleLotNumber.lotNumberValue).ToList
                        If availableLocations.Count > 0 Then
                            ' After ordering by lotNumberValue, every lot sharing the lowest value
                            ' is kept, narrowed to Integer here. Example: values 12, 5 and 5 keep
                            ' the two lots with 5, and the incomingDate ordering below decides
                            ' between them.
                            Dim minDayNumber As Integer = availableLocations.First.articleLotNumber.lotNumberValue
                            availableLocations = availableLocations.FindAll(Function(x) Not IsNothing(x.articleLotNumber) AndAlso x.articleLotNumber.lotNumberValue = minDayNumber)
                            LogManager.logDebug("Found  " & availableLocations.Count & " LotNumbers with lowest Day number '" & minDayNumber & "': " & String.Join(",", availableLocations.Select(Function(x) x.articleLotNumber.lotNumber).Distinct), True, Nothing)
                        End If
                    Else
                        ' ************************************
                        ' * Not LotNumberArticles * 
                        If availableLocations.Any(Function(x) x.productionReturn) Then
                            ' Non-lot articles skip all lot rules. Only the productionReturn
                            ' preference applies before the incomingDate ordering.
                            availableLocations = availableLocations.FindAll(Function(x) x.productionReturn)
                            LogManager.logDebug("There are " & availableLocations.Count & " Stocklocations marked as returned from Production (Flag ProductionReturn), those will be used first: " &
                                          String.Join(",", availableLocations.Select(Function(x) x.description).Distinct), True, Nothing)
                        End If
                    End If
                    ' get the oldest stocklocation
                    availableLocations = availableLocations.OrderBy(Function(x) x.incomingDate).ToList

                    ' The last tie-breaker for both article kinds is the earliest incomingDate.
                    ' The log line names the lot number only when the chosen location has one.
                    If availableLocations.Count > 0 Then
                        If Not IsNothing(availableLocations.First.articleLotNumber) Then
                            LogManager.logDebug("Selecting ArticleLotNumber '" & availableLocations.First.articleLotNumber.lotNumber & "', quantity '" & availableLocations.First.quantity & "'  at '" & availableLocations.First.description & "'", True, Nothing)
                        Else
                            LogManager.logDebug("Selecting quantity '" & availableLocations.First.quantity & "' at '" & availableLocations.First.description & "'", True, Nothing)
                        End If
                        Return availableLocations.First
                    End If
                End If
            End If
        Catch e As System.Exception
            ' Errors are only logged. Execution continues below with the candidate list as it
            ' stood when the failure happened.
            LogManager.logError(e, "Error while trying to determine next available StockLocation", True, False)
        End Try

        ' Reached after a caught exception, or when there is no article or the article has no
        ' locations. In the latter cases the list is still empty, so Nothing is returned.
        If Not IsNothing(availableLocations) AndAlso availableLocations.Count > 0 Then
            LogManager.logDebug($"Returning first StockLocation {availableLocations.First.description} of {availableLocations.Count} anyway.", True, Nothing)
            Return availableLocations.First
        Else
            Return Nothing
        End If
    End Function

    Private _stockLocation As StockLocation
    Public Property stockLocation As StockLocation
        Get
            ' Loads only when no object is cached. Unlike the other getters, it does not reload a
            ' cached object that lacks an ID.
            If IsNothing(_stockLocation) AndAlso _stockLocationID.HasValue Then
                _stockLocation = CType(ObjectCreationManager.getObjectByID(_stockLocationID, GetType(StockLocation), _rootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), StockLocation)
            End If
            Return _stockLocation
        End Get
        Set(value As StockLocation)
            If Not Object.Equals(_stockLocation, value) Then
                _stockLocation = value
                ' Unlike article and articleLotNumber, clearing the object here also clears the
                ' ID, so Nothing stays Nothing on the next read.
                If Not IsNothing(value) Then
                    _stockLocationID = value.ID
                Else
                    _stockLocationID = Nothing
                End If

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(stockLocation)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(stockLocationID)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns List of StockLocations for the current article of this request, excluding the one that is currently associated with this Rquest.
    ''' </summary>
    Public ReadOnly Property alternateLocations As List(Of StockLocation)
        Get
            Try
                ' Candidates are the article's locations that have an ID different from this
                ' request's stockLocationID, sorted oldest incomingDate first. When the request
                ' has no location, every location with an ID is returned. If article is Nothing,
                ' the access throws, the error is logged and an empty list results.
                Dim otherLocations = article.stockLocationList.FindAll(Function(x) x.stockLocationID.HasValue AndAlso Not x.stockLocationID.Equals(Me.stockLocationID)) ' Get list of other stocklocations where this article is in stock
                Return otherLocations.OrderBy(Function(x) x.incomingDate).ToList
            Catch e As Exception
                LogManager.logError(e, "Failed to get list of article stocklocations", True, False)
            End Try
            Return New List(Of StockLocation)
        End Get
    End Property


    Private _usersID As Integer?
    Public Property usersID As Integer?
        Get
            Return _usersID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_usersID, value) Then
                _usersID = value
                Try
                    ' Loading goes through the users property, which also copies the loaded user's
                    ' ID into _usersID and raises both events. A negative ID yields no user; if a
                    ' user object was cached before, that setter then clears _usersID as well.
                    users = CType(If(_usersID < 0, Nothing, ObjectCreationManager.getObjectByID(_usersID, GetType(Users), _rootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)), Users)
                Catch e As Exception
                    LogManager.logError(e, "Error retrieving users using ID " & _usersID & ". ", True, False)
                End Try
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(usersID)))
            End If
        End Set
    End Property

    Private _users As Users
    Property users As Users
        Get
            ' Fetches the user again when nothing is cached, or the cached user has no ID, and
            ' _usersID is set. The loaded object is written to the field directly, so no events
            ' fire.
            If (IsNothing(_users) OrElse Not _users.ID.HasValue) And _usersID.HasValue Then
                _users = CType(ObjectCreationManager.getObjectByID(_usersID, GetType(Users), _rootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), Users)
            End If
            Return _users
        End Get
        Set(value As Users)
            If Not Object.Equals(value, _users) Then
                _users = value
                ' Setting Nothing also clears the ID. cancelRequest and reopenRequest use this to
                ' detach the user from the request.
                If Not IsNothing(value) Then
                    _usersID = value.ID
                Else
                    _usersID = Nothing
                End If

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(usersID)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(users)))
            End If
        End Set
    End Property

    Public ReadOnly Property showCancelButton As Boolean
        Get
            ' Cancel is offered only for open and in-progress requests; closed, cancelled and
            ' unknown states hide it.
            Return isOpen OrElse isInProgress
        End Get
    End Property

    '#####################################################################################################
    '############################                   StateBAND
    '#####################################################################################################
    Private _stateID As Integer?
    Public Property stateID As Integer?
        Get
            ' When the cached state object disagrees with the stored ID, the object wins, and
            ' reading corrects the field as a side effect. Example: _stateID 1 with a cached state
            ' whose stateID is 2 returns 2 and logs the mismatch.
            If _stateID.HasValue AndAlso Not IsNothing(_state) AndAlso _state.stateID.HasValue AndAlso Not Object.Equals(_stateID, _state.stateID) Then
                LogManager.logDebug($"{translatedDocumentName}: Current stateID {_stateID} is not fitting the state property.stateid {_state.stateID}, using the latter.", True, Nothing)
                _stateID = _state.stateID
            End If
            Return _stateID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_stateID, value) Then
                _stateID = value
                Try
                    ' The lookup goes through the state setter, which keeps the object only if its
                    ' stateGroup is 'Request'. Otherwise the object becomes Nothing while _stateID
                    ' keeps the new value, and the state getter later tries and rejects the same
                    ' ID again.
                    state = CType(If(_stateID.HasValue, ObjectCreationManager.getObjectByID(_stateID, GetType(State), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), Nothing), State)
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(state)))
                Catch e As Exception
                    LogManager.logError(e, "Error retrieving state using ID " & _stateID & ". ", True, False)
                End Try
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(stateID)))
                ' The derived display properties are announced too, since stateTextTranslated and
                ' isOpen depend on the state.
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(stateTextTranslated)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(isOpen)))
            End If
        End Set
    End Property

    Public ReadOnly Property stateTextTranslated As String
        Get
            ' The label comes from stateEnum, which parses state.stateText; stateID only decides
            ' whether a label is looked up at all. Unknown states and a missing ID both give
            ' 'Unbekannt'.
            If stateID.HasValue Then
                Select Case stateEnum
                    Case RequestState.Cancelled
                        Return "Abgebrochen"
                    Case RequestState.Closed
                        Return "Erledigt"
                    Case RequestState.InProgress
                        Return "In Bearbeitung"
                    Case RequestState.Open
                        Return "Wartend"
                End Select
            End If
            Return "Unbekannt"
        End Get
    End Property

    ''' <summary>
    ''' stateEnum matches members by name against State.stateText with a case-sensitive TryParse, so
    ''' the member names must equal the stored state texts. A numeric text such as '2' would also
    ''' parse.
    ''' </summary>
    Enum RequestState
        Unknown = 3
        Open = 1
        InProgress = 2
        Closed = 0
        Cancelled = 4
    End Enum

    ReadOnly Property stateEnum As RequestState
        Get

            ' Reads state through its getter, which may load it. Example: stateText 'InProgress'
            ' gives RequestState.InProgress. An empty text gives Unknown silently, while a text
            ' such as 'Done' gives Unknown plus an error log.
            If Not IsNothing(state) AndAlso Not String.IsNullOrEmpty(state.stateText) Then
                Dim rState As RequestState
                If [Enum].TryParse(state.stateText, rState) Then
                    Return rState
                Else
                    LogManager.logError(Nothing, $"Error try parsing request state  to enum RequestState '{state.stateText}' is not a valid RequestState.", True, False)
                End If
            End If
            Return RequestState.Unknown
        End Get
    End Property
    Private _state As State
    Public Property state As State
        Get
            ' Fall Back, falls state nicht aus DB geladen wurde
            If Not IsNothing(_state) AndAlso _state.ID.HasValue Then
            ElseIf _stateID.HasValue Then
                ' Reached only when no saved state is cached but an ID is known; a cached state
                ' with an ID is returned as is. The loaded state replaces the cache only if it
                ' belongs to the 'Request' group; otherwise the previous cached object, possibly
                ' Nothing, is returned.
                Dim getState = CType(ObjectCreationManager.getObjectByID(_stateID, GetType(State), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), State)
                If Not IsNothing(getState) AndAlso getState.ID.HasValue AndAlso getState.stateGroup = "Request" Then
                    If Not IsNothing(_state) AndAlso Not Object.Equals(_state.stateID, getState.stateID) Then
                        LogManager.logDebug($"{Me.translatedDocumentName} (Get): State is changed from {_state.stateID} to {getState.stateID}", True, Nothing)
                    End If
                    _state = getState
                End If
            End If
            Return _state
        End Get
        Set(value As State)
            If Not Object.Equals(value, _state) Then
                If Not IsNothing(value) AndAlso Not IsNothing(_state) Then
                    LogManager.logDebug($"{Me.translatedDocumentName} (Set): Sets stateid from {_state.stateID} to {value.stateID}", True, Nothing)
                End If
                _state = value


                ' A state from another group is discarded and _stateID is left unchanged, while a
                ' Request-group state overwrites _stateID. Assigning Nothing clears the object but
                ' keeps _stateID, so the getter can reload it.
                If Not IsNothing(_state) Then
                    If _state.stateGroup = "Request" Then
                        _stateID = _state.ID
                    Else
                        _state = Nothing
                    End If
                End If

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(stateID)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(state)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(stateTextTranslated)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(isOpen)))
            End If
        End Set
    End Property

    '#####################################################################################################
    '###############         Functions Request
    '#####################################################################################################


    Public ReadOnly Property needsArticleLotNumber() As Boolean
        Get
            ' Reads article without a null check, so the request must have an article. The result
            ' is True for lot-number articles while either the lot number or the location is still
            ' missing.
            Return article.isLotNumberArticle AndAlso
                (IsNothing(articleLotNumber) OrElse IsNothing(stockLocation))
        End Get
    End Property

    Public ReadOnly Property needsQuantity() As Boolean
        Get
            ' True whenever no stock location is set. In that case complete books
            ' correctedQuantity instead of the location's quantity.
            Return IsNothing(stockLocation)
        End Get
    End Property

    ''' <summary>
    ''' Returns true, if the Article is an ArticleLotnumberArticle and neither the StockLocation nor the ArticleLotNumber are set, or if the ArticleLotNumber is already set, but the expiration date is not set.
    ''' </summary>
    Public ReadOnly Property needsExpirationDate() As Boolean
        Get
            ' Example: a lot-number article with no location and a lot whose expirationDate falls
            ' in year 1899 returns True, while a later year returns False. With no lot it returns
            ' True, and once both lot and location are set it returns False.
            If article.isLotNumberArticle AndAlso
                (IsNothing(articleLotNumber) OrElse IsNothing(stockLocation)) Then
                If Not IsNothing(articleLotNumber) AndAlso Not IsNothing(articleLotNumber.expirationDate) Then
                    Return articleLotNumber.expirationDate.Year < 1900
                Else
                    Return True
                End If
            End If
            Return False
        End Get
    End Property


    Public Function acceptRequest() As Boolean
        Try
            ' A request that is no longer open raises an exception. The Catch below logs it, so
            ' the method returns False without saving.
            If isOpen = False Then
                Throw New Exception(Me.translatedDocumentName & " ist nicht mehr geöffnet.")
            End If
            BeginEdit(Me)

            LogManager.logDebug($"{Me.translatedDocumentName} user accepted request, setting state to 'In Progress'. Current stateID is: {stateID}", True, Nothing)
            ' The open state is checked again after BeginEdit. If the request is no longer open,
            ' the edit is cancelled and nothing is saved.
            If isOpen Then ' check if state is still open. If not => Abort process
                If isOpen Then state = State.getRequestState(RequestState.InProgress)
                ' The state returned by the lookup must carry the text 'InProgress'. Any other
                ' text throws into the Catch, which cancels the edit.
                If state.stateText <> RequestState.InProgress.ToString Then
                    Throw New Exception("Didn't find the correct StateID for State 'in Progress', found " & state.stateID)
                End If
                ' Accepting assigns the request to the current user, and complete later refuses to
                ' close it for any other user.
                users = ACLManager.getCurrentUser(BrisaTec.Configs.BrisaTecConfig.RootNameSpace)
                If Save() > 0 Then
                    Return True
                End If
                If editMode Then CancelEdit(Me)
            Else
                CancelEdit(Me)
                LogManager.logInfo(Me.translatedDocumentName & " ist nicht mehr geöffnet.", True, False)
            End If
        Catch e As Exception
            LogManager.logError(e, "Failed in acceptRequest ", True, False)
            If editMode Then CancelEdit(Me)
        End Try
        Return False
    End Function

    Public Function cancelRequest() As Boolean
        Try
            ' The object is refreshed through reloadDataFromDataBase before its state is checked.
            ' Closed and cancelled requests are left untouched, and the method returns False for
            ' them.
            reloadDataFromDataBase(False, False)
            ' User clicks 'Cancel' at open request, which is imlemented as quit request
            If stateEnum = RequestState.Closed OrElse stateEnum = RequestState.Cancelled Then
                LogManager.logInfo(Me.translatedDocumentName & " ist nicht mehr in Bearbeitung.", True, False)
                Return False ' can not quit closed or cancelled request
            Else
                LogManager.logDebug($"{Me.translatedDocumentName} user cancelled request, setting state to 'Cancelled'.", True, Nothing)

                BeginEdit(Me)
                ' Checked again after BeginEdit. Both open and in-progress requests move to
                ' Cancelled, and the user is detached before saving.
                If stateEnum <> RequestState.Closed AndAlso stateEnum <> RequestState.Cancelled Then ' check if state is still neither closed nor cancelled. If not => Abort process
                    state = State.getRequestState(RequestState.Cancelled)
                    users = Nothing
                    If Save() > 0 Then
                        Return True
                    End If
                Else
                    CancelEdit(Me)
                    LogManager.logInfo(Me.translatedDocumentName & " ist nicht mehr in Bearbeitung.", True, False)
                End If
            End If
        Catch e As Exception
            LogManager.logError(e, "Failed in cancelRequest ", True, False)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Ändert den Status der Request von 'In Progress' auf 'Open' 
    ''' Um den Request erneut aufzumachen
    ''' </summary>
    ''' <returns></returns>
    Public Function reopenRequest() As Boolean
        Try
            LogManager.logDebug($"{Me.translatedDocumentName} user re-opened request, setting state from 'In Progress' to 'Open'.", True, Nothing)

            BeginEdit(Me)
            ' Only InProgress may go back to Open. The assigned user is cleared, and acceptRequest
            ' checks no user, so any user can accept the request again.
            If stateEnum = RequestState.InProgress Then ' check if state is still in progress. If not => Abort process
                state = State.getRequestState(RequestState.Open)
                users = Nothing
                If Save() > 0 Then
                    Return True
                End If
            Else
                CancelEdit(Me)
                LogManager.logInfo(Me.translatedDocumentName & " ist nicht mehr in Bearbeitung.", True, False)
            End If
        Catch e As Exception
            LogManager.logError(e, "Failed in reopenRequest ", True, False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Books the request as done. It validates the state and stock, builds a StockRotation with a
    ''' negative amount, moves the lot number from the location to the request, reduces the
    ''' location, and saves the request and the rotation in one call. Every path that does not
    ''' return True ends at the CancelEdit after the Try.
    ''' </summary>
    Public Function complete() As Boolean
        Try
            LogManager.logDebug($"{Me.translatedDocumentName} user completed request, setting state to 'Completed'.", True, Nothing)
            If stateEnum = RequestState.InProgress Then ' check if state is still inProgress. If not => Abort process

                ' A location with stock 0 cannot be picked from. On OK, if the request is still in
                ' progress and belongs to the current user, the location is dropped and the
                ' request saved, so the booking below takes the incoming-goods path; on OK for
                ' anyone else the method returns False. On Cancel nothing changes here, and the
                ' stock check further below aborts the completion.
                If Not IsNothing(stockLocation) AndAlso stockLocation.stock = 0 Then
                    If MsgBox($"Anfrage nicht abschließbar: Am Lagerort {stockLocation.description} ist keine Lagermenge vorhanden (Menge = 0).{Environment.NewLine}Stattdessen direkt vom Wareneingang buchen?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                        If stateEnum = RequestState.InProgress AndAlso users.Equals(ACLManager.getCurrentUser(RootNameSpace)) Then
                            stockLocation = Nothing
                            Save()
                        Else
                            Return False
                        End If
                    End If
                End If


                ' Create Stockrotation to mark the stockLocation/article to be used(reserved) by Request
                Dim stockrot = New StockRotation
                stockrot.BeginEdit(Me)
                stockrot.request = Me
                stockrot.article = article
                ' The amount is the negative absolute stock of the location, or -1 when there is
                ' no location. Example: stock 3 gives -3.
                stockrot.amount = Math.Abs(If(Not IsNothing(stockLocation), stockLocation.stock, 1)) * (-1) ' stock from StockLocation in locals from stockrootation

                If Not IsNothing(stockLocation) Then
                    stockrot.stockLocation = stockLocation
                    stockrot.state = State.getStockRotationState(StockRotation.StockRotationTypes.StockToProduction)
                    ' Comparing correctedQuantity with Nothing is a comparison with 0, so any
                    ' non-zero correction overrides the location's quantity. Example: a correction
                    ' of 0 with location quantity 100 books 100, and a correction of 40 books 40.
                    ' Without a location the corrected value is used as is, even 0.
                    stockrot.quantity = If(correctedQuantity <> Nothing, correctedQuantity, stockLocation.quantity)
                Else
                    stockrot.state = State.getStockRotationState(StockRotation.StockRotationTypes.IncomingToProduction)
                    stockrot.quantity = correctedQuantity
                End If

                If Not editMode Then BeginEdit(Me)
                ' Only the user who accepted the request can close it. users must not be Nothing
                ' here, or the Equals call throws and the Catch logs it.
                If Not users.Equals(ACLManager.getCurrentUser(RootNameSpace)) Then ' check if the request still belongs to the current user. If not => Abort process
                    CancelEdit(Me)
                    Return False
                End If

                ' The Closed state is set before the lot-number checks, and those checks may still
                ' abort the completion.
                state = State.getRequestState(RequestState.Closed)

                If article.isLotNumberArticle Then
                    If Not IsNothing(stockLocation) Then
                        If Not stockLocation.editMode Then stockLocation.BeginEdit(Me)

                        If Not IsNothing(stockLocation.articleLotNumber) Then
                            If Not stockLocation.articleLotNumber.editMode Then stockLocation.articleLotNumber.BeginEdit(Me)

                            ' The lot moves from the location to the request: the request takes
                            ' the location's lot when it has none or a different one, and the
                            ' location's link is cleared. If both already point to the same lot,
                            ' the location keeps it until its fields are cleared further below.
                            If IsNothing(articleLotNumber) OrElse Not Object.Equals(articleLotNumber, stockLocation.articleLotNumber) Then
                                articleLotNumber = stockLocation.articleLotNumber
                                stockLocation.articleLotNumber = Nothing
                            End If
                        ElseIf Not IsNothing(articleLotNumber) AndAlso Not String.IsNullOrEmpty(articleLotNumber.lotNumber) Then
                            ' Stocklocation was assigned to ArticleLotNumber after RE. ignore for now
                            stockLocation.articleLotNumber = Nothing
                            LogManager.logDebug($"{article.translatedDocumentName} did not have a ArticlelotNumber at StockLocation {stockLocation.description}, but User entered the Lotnumber manually during processing request. Assigned ArticleLotnumber is: {articleLotNumber.lotNumber}", True, Nothing)
                        Else
                            ' A lot-number article with neither a lot at the location nor a lot
                            ' number entered on the request cannot be closed.
                            LogManager.logError(Nothing, article.translatedDocumentName & " hat an Lagerort " & stockLocation.description & " keine Chargennummer zugewiesen.", True, False)
                            CancelEdit(Me)
                            Return False
                        End If
                    End If

                    ' Set outgoingDate of the articlelotNumber to todays date

                    If Not IsNothing(articleLotNumber) Then
                        stockrot.articleLotNumber = articleLotNumber

                        If Not articleLotNumber.editMode Then articleLotNumber.BeginEdit(Me)
                        ' An outgoing date in year 1950 or later counts as an existing outgoing
                        ' booking. Earlier years, for example year 1, count as not yet booked out.
                        If Not IsNothing(articleLotNumber.outgoingDate) AndAlso articleLotNumber.outgoingDate.Year >= 1950 Then
                            ' Error because outgoingDate has already been set.
                            Dim errORMessage As String = Me.translatedDocumentName & ": Kann Chargennummer " & articleLotNumberID & "(" & articleLotNumber.lotNumber &
                                ") nicht buchen, da sie bereits am " & articleLotNumber.outgoingDate.ToString("dd.MM.yyyy HH:mm") & " Uhr herausgebucht wurde. Anforderung wird abgebrochen."
                            LogManager.logError(Nothing, errORMessage, True, False)
                            System.Windows.MessageBox.Show(errORMessage, "Anforderung abschließen nicht möglich", System.Windows.MessageBoxButton.OK)
                            ' The request is set to Open and its edit cancelled, and then
                            ' cancelRequest moves it to Cancelled if the stored state allows that.
                            Me.state = State.getState(State.DefaultStates.Open, "Request")
                            CancelEdit(Me)
                            cancelRequest()
                            Return False
                        End If
                        ' The lot is stamped as booked out now and linked to the rotation built
                        ' above.
                        articleLotNumber.outgoingDate = DateTime.Now
                        articleLotNumber.outgoingStockRotation = stockrot
                    End If
                End If

                If Not IsNothing(stockLocation) Then
                    stockLocation.BeginEdit(Me)
                    ' Reached with stock 0 when the earlier prompt was answered with Cancel. The
                    ' edits on the lot number, the location and the request are all cancelled.
                    If stockLocation.stock = 0 Then
                        LogManager.logError(Nothing, "Kann die Anforderung nicht abschließen, " & stockLocation.translatedDocumentName & " hat keine Menge vorhanden (" & stockLocation.stock & ") ", True, False)
                        If Not IsNothing(articleLotNumber) Then articleLotNumber.CancelEdit(Me)
                        stockLocation.CancelEdit(Me)
                        CancelEdit(Me)
                        Return False
                    End If
                    ' The location loses its article, lot and incoming date. Its quantity then
                    ' drops by the booked quantity, and its stock changes by the rotation amount.
                    ' Example: stock 1, quantity 100, booked quantity 40 and amount -1 give
                    ' quantity 60 and stock 0; the next step raises the stock back to 1 because
                    ' quantity remains. Booking all 100 leaves quantity 0 and stock 0.
                    stockLocation.article = Nothing
                    stockLocation.articleID = Nothing
                    stockLocation.articleLotNumber = Nothing
                    stockLocation.quantity -= stockrot.quantity
                    stockLocation.incomingDate = Nothing
                    stockLocation.stock += stockrot.amount
                    If stockLocation.quantity > 0 Then
                        stockLocation.stock = 1
                        LogManager.logDebug("StockLocation " & stockLocation.description & " still has a quantity of " & stockLocation.quantity & ", keeping Stocklocation.Stock amount of 1.", True, Nothing)
                    End If
                    ' A negative stock is only logged, and the save below still runs.
                    If stockLocation.stock < 0 Then
                        LogManager.logError(Nothing, "Kann die Anforderung nicht abschließen, " & stockLocation.translatedDocumentName & " Menge darf nicht negativ werden (" & stockLocation.stock & ") ", True, False)
                    End If
                End If

                LogManager.logDebug("Closing request " & Me.translatedDocumentName & ", setting stateID to " & Me.stateID, True, Nothing)
                ' The request and the rotation are saved together through SaveObjects. The edits
                ' on the location and the lot number are not part of this list.
                If BaseClassData.SaveObjects(New List(Of BaseClassData) From {Me, stockrot}, False) Then
                    Return True
                Else
                    LogManager.logError(Nothing, "Änderungen konnten nicht gespeichert werden. Möglicherweise besteht keine Verbindung zur Datenbank. Bitte starten Sie das Programm neu.", True, False)
                    System.Windows.MessageBox.Show("Änderungen konnten nicht gespeichert werden. Möglicherweise besteht keine Verbindung zur Datenbank. Bitte starten Sie das Programm neu.", "Speichern nicht möglich.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                End If
            ElseIf stateEnum = RequestState.Closed Then
                LogManager.logInfo("Die Anfrage wurde bereits geschlossen.", True, False)
            ElseIf stateEnum = RequestState.Cancelled Then
                LogManager.logInfo("Die Anfrage wurde abgebrochen.", True, False)
            ElseIf stateEnum = RequestState.Open Then
                LogManager.logInfo("Die Anfrage ist nicht in Bearbeitung (Abbrechen oder Modul neu öffnen).", True, False)
            Else
                LogManager.logInfo("Die Anfrage hat einen unbekannten Status: " & stateEnum.ToString, True, False)
            End If
        Catch e As Exception
            LogManager.logError(e, "Failed completing Request " & requestID, True, False)
        End Try
        ' Every path that did not return True ends here, which ends any edit still open on the
        ' request.
        If editMode Then CancelEdit(Me)
        Return False
    End Function

    ReadOnly Property currentStateInfo As String
        Get
            ' The InProgress text needs an assigned user, while the Closed text falls back to
            ' 'unbekannt' when none is set.
            If stateEnum = RequestState.InProgress Then
                Return translatedDocumentName & " wurde bereits von " & users.surName & "(" & modifiedByHost & ") entgegengenommen."
            ElseIf stateEnum = RequestState.Cancelled Then
                Return translatedDocumentName & " wurde abgebrochen."
            ElseIf stateEnum = RequestState.Closed Then
                Return translatedDocumentName & " wurde bereits von " & If(Not IsNothing(users), users.surName, "unbekannt") & "(" & modifiedByHost & ") erledigt."
            Else
                Return translatedDocumentName & ": " & stateEnum.ToString
            End If
        End Get
    End Property
    ReadOnly Property incomingRequestInfo As String
        Get
            Return article.articleNo & If(Not IsNothing(stockLocation), " von " & stockLocation.description, " von unbekanntem Lagerort") & If(IsNothing(lineID), "", " an Linie " & lineID)
        End Get
    End Property

    ''' <summary>
    ''' Speichert die Mengenänderung der Request.
    ''' </summary>
    Private _correctedQuantity As Decimal
    ''' <summary>
    ''' A plain property without change notification. complete reads it as the quantity to book,
    ''' where 0 means no correction when a location is set.
    ''' </summary>
    Public Property correctedQuantity As Decimal
        Get
            Return _correctedQuantity
        End Get
        Set(value As Decimal)
            _correctedQuantity = value
        End Set
    End Property

    Public ReadOnly Property requestInfo As String
        ' Zur Weitergabe an Monitoring
        Get
            Dim infoText As String = Me.translatedDocumentName
            Try
                ' Any failure while the text is built is swallowed, and the text built so far is
                ' returned, which is at least the document name.
                infoText &= " erstellt am " + createTime.ToString("dd.MM.yyyy HH:mm") + ", "
                Select Case stateEnum
                    Case RequestState.Closed
                        ' Closed and InProgress show the user's full name, or the raw usersID when
                        ' no user object is available, together with modifyTime.
                        infoText &= Environment.NewLine & " abgeschlossen von " & If(Not IsNothing(users), users.fullName, usersID) & " am " & modifyTime.ToString("dd.MM.yyyy HH:mm Uhr.")
                    Case RequestState.Open
                        infoText &= Environment.NewLine + " noch nicht angenommen."
                    Case RequestState.Cancelled
                        infoText &= Environment.NewLine + " abgebrochen am " + modifyTime.ToString("dd.MM.yyyy HH:mm Uhr.")
                    Case RequestState.InProgress
                        infoText &= Environment.NewLine & " angenommen von " & If(Not IsNothing(users), users.fullName, usersID) & " am " & modifyTime.ToString("dd.MM.yyyy HH:mm Uhr.")
                End Select

            Catch ex As Exception

            End Try

            Return infoText

        End Get
    End Property

    Public ReadOnly Property isOpen As Boolean
        Get
            ' Each state flag needs a stateID in addition to the parsed state, so a request
            ' without a state reports all four flags as False.
            Return stateID.HasValue AndAlso stateEnum = RequestState.Open
        End Get
    End Property

    Public ReadOnly Property isInProgress As Boolean
        Get
            Return stateID.HasValue AndAlso stateEnum = RequestState.InProgress
        End Get
    End Property

    Public ReadOnly Property isClosed As Boolean
        Get
            Return stateID.HasValue AndAlso stateEnum = RequestState.Closed
        End Get
    End Property
    Public ReadOnly Property isCancelled As Boolean
        Get
            Return stateID.HasValue AndAlso stateEnum = RequestState.Cancelled
        End Get
    End Property

    Public ReadOnly Property endTime As DateTime?
        Get
            ' Closed and cancelled requests use their last modification time as end time, and open
            ' or in-progress requests return Nothing.
            If Me.isClosed OrElse Me.isCancelled Then Return Me.modifyTime
            Return Nothing
        End Get
    End Property

End Class
