' Represents a stock request: an article, optionally a lot number and a stock location, that is
' asked for at a production line and moves through the states Open, InProgress, Closed and
' Cancelled. Rows load into private ID fields, and each paired object property (article,
' articleLotNumber, stockLocation, users, state) loads its object through
' ObjectCreationManager.getObjectByID. Setting either side of a pair keeps the ID field in step
' and raises PropertyChanged for both names. acceptRequest, cancelRequest, reopenRequest and
' complete change the state inside BeginEdit/CancelEdit and persist through Save or SaveObjects;
' complete also builds a StockRotation and books stock off the location. getNextStockLocation
' chooses a replacement location through a chain of filters, and selectNextStockLocation applies
' and saves that choice.
<Serializable()> Partial Public Class Request
    Inherits BaseClassData

    ''' <summary>
    ''' Supplies the table this type is stored in to the base class through the override.
    ''' </summary>
    Public Overrides ReadOnly Property tableName As String
        Get
            Return DBs.BrisaTecDB.TAB.Request
        End Get
    End Property

    ''' <summary>
    ''' Exposes _requestID as the object's identity; Error treats Nothing here as a new, not yet
    ''' stored request.
    ''' </summary>
    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _requestID
        End Get
    End Property

    ''' <summary>
    ''' Only when the flag is True are the GUI defaults from CreateNewGUIObject applied; a failure
    ''' there is logged and swallowed, so the object is still constructed.
    ''' </summary>
    Public Sub New(createNewGuiObject As Boolean)
        MyBase.New()
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject()
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ", True)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Leaves every field at its type default; nothing from CreateNewGUIObject is applied.
    ''' </summary>
    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' Fills the fields from a database row; the base constructor receives the same row for its own
    ''' columns.
    ''' </summary>
    Public Sub New(requestRow As DataRow)
        MyBase.New(requestRow)
        Try
            With requestRow
                ' Each DBNull column becomes Nothing; for example a DBNull UsersID leaves _usersID
                ' empty. The private fields are written directly, so no setter runs, no
                ' PropertyChanged is raised and no related object is loaded here.
                Me._requestID = If(IsDBNull(.Item("RequestID")), Nothing, .Item("RequestID"))
                Me._articleID = If(IsDBNull(.Item("ArticleID")), Nothing, .Item("ArticleID"))
                Me._articleLotNumberID = If(IsDBNull(.Item("ArticleLotNumberID")), Nothing, .Item("ArticleLotNumberID"))
                Me._stockLocationID = If(IsDBNull(.Item("StockLocationID")), Nothing, .Item("StockLocationID"))
                Me._lineID = If(IsDBNull(.Item("LineID")), Nothing, .Item("LineID"))
                Me._amount = If(IsDBNull(.Item("Amount")), Nothing, .Item("Amount"))
                Me._stateID = If(IsDBNull(.Item("StateID")), Nothing, .Item("StateID"))
                Me._usersID = If(IsDBNull(.Item("UsersID")), Nothing, .Item("UsersID"))
                
                ' Runs only after every field is assigned, so the accepted state includes all
                ' loaded columns.
                AcceptChanges()
            End With
        Catch ex As Exception
            ' A missing column or failed conversion is logged; fields assigned before the failure
            ' keep their values.
            LogManager.logError(ex, "Error creating RequestObject. ", True)
        End Try
    End Sub


    ''' <summary>
    ''' Delegates to the base Save overload; callers in this class treat a result greater than zero
    ''' as success.
    ''' </summary>
    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    ''' <summary>
    ''' Defaults for a request created in the UI: marked modified, no ID, no article, both
    ''' timestamps set to now and an amount of 1.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject()
        _isModified = True
        Me.requestID = Nothing
        Me.article = Nothing
        Me.createTime = DateTime.Now
        Me.modifyTime = DateTime.Now
        Me.amount = 1.00

    End Sub

    ''' <summary>
    ''' Builds one German message line per failed rule, and an empty string means the request
    ''' passes. Each failing property also raises PropertyChanged so a bound view re-queries it. The
    ''' production-line rules apply only while ID is Nothing, so stored requests skip them; for
    ''' example, a new request with lineID 31 yields the "muss eine Nummer zwischen 1 und 30 sein"
    ''' line.
    ''' </summary>
    Overrides ReadOnly Property [Error] As String
        Get
            Dim msg As String = ""
            ' A missing articleID and a negative articleID both count as "not set".
            If Not Me.articleID.HasValue OrElse Me.articleID < 0 Then
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleID"))
                msg &= "ArticleNr. nicht gesetzt" & Environment.NewLine

            End If
            If IsNothing(Me.state) Then
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("state"))
                msg &= "Status nicht angegeben." & Environment.NewLine
            End If
            If Me.ID Is Nothing AndAlso IsNothing(Me.lineID) Then
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("lineID"))
                msg &= "Produktionslinie nicht angegeben." & Environment.NewLine
            End If
            If Me.ID Is Nothing AndAlso (lineID < 1 OrElse lineID > 30) Then
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("lineID"))
                msg &= "Produktionslinie (" & lineID & ") muss eine Nummer zwischen 1 und 30 sein." & Environment.NewLine

            End If
            Return msg
        End Get

    End Property

    ''' <summary>
    ''' Always permits moving or deleting a request, whatever its state.
    ''' </summary>
    Public Overrides ReadOnly Property canMoveOrDelete As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Like every setter here, compares with Object.Equals first, so assigning the current value
    ''' raises no PropertyChanged.
    ''' </summary>
    Public Property requestID As Integer?
        Get
            Return Me._requestID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_requestID, value) Then
                _requestID = value

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("requestID"))

            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores the new ID, then assigns the loaded Article through the article property. A negative
    ''' ID assigns Nothing instead. A load failure is logged and the articleID notification is still
    ''' raised.
    ''' </summary>
    Public Property articleID As Integer?
        Get
            Return _articleID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_articleID, value) Then
                _articleID = value
                Try
                    article = If(_articleID < 0, Nothing, ObjectCreationManager.getObjectByID(_articleID, GetType(Article), RootNameSpace, ObjectCreationManager.LoadSource.All, Data.IsolationLevel.ReadUncommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving Article using ID " & _articleID & ". ", True)
                End Try
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleID"))

            End If

        End Set

    End Property

    ''' <summary>
    ''' The getter reloads the article when the cached one is missing or has no ID yet and an
    ''' _articleID exists. It drops the cached article when articleID was cleared. In the setter a
    ''' non-Nothing value overwrites _articleID; assigning Nothing leaves _articleID as it is, so
    ''' the next read reloads from that ID.
    ''' </summary>
    Public Property article As Article
        Get
            ' Uses a non-short-circuit And, so both sides are evaluated; the loaded object is
            ' assigned through the property setter, which raises the change notifications.
            If (IsNothing(_article) OrElse _article.ID Is Nothing) And _articleID IsNot Nothing Then
                Try
                    article = If(_articleID < 0, Nothing, ObjectCreationManager.getObjectByID(_articleID, GetType(Article), RootNameSpace, ObjectCreationManager.LoadSource.All, Data.IsolationLevel.ReadUncommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving Article using ID " & _articleID & ". ", True)
                End Try
            ElseIf Not IsNothing(_article) AndAlso _article.ID IsNot Nothing AndAlso Me.articleID Is Nothing Then
                _article = Nothing

            End If
            Return _article
        End Get
        Set(value As Article)
            If Not Object.Equals(_article, value) Then
                _article = value
                If Not IsNothing(value) Then
                    Me._articleID = value.ID
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleID"))

                End If
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("article"))

            End If
        End Set
    End Property


    ''' <summary>
    ''' Plain stored value; the 1 to 30 range is checked only in Error, not here.
    ''' </summary>
    Public Property lineID As Integer?
        Get
            Return _lineID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_lineID, value) Then
                _lineID = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("lineID"))

            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike articleID, this setter loads nothing: it clears the cached lot-number object so the
    ''' getter fetches the matching one on the next read.
    ''' </summary>
    Public Property articleLotNumberID As Integer?
        Get
            Return _articleLotNumberID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_articleLotNumberID, value) Then
                _articleLotNumberID = value
                _articleLotNumber = Nothing
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleLotNumberID"))

            End If
        End Set
    End Property

    ''' <summary>
    ''' Loads lazily on read using the same rules as article, but writes the field directly, so a
    ''' load in the getter raises no notification. A negative ID yields Nothing.
    ''' </summary>
    Public Property articleLotNumber As ArticleLotNumber
        Get
            If (IsNothing(_articleLotNumber) OrElse _articleLotNumber.ID Is Nothing) And _articleLotNumberID IsNot Nothing Then
                Try
                    _articleLotNumber = If(_articleLotNumberID < 0, Nothing, ObjectCreationManager.getObjectByID(_articleLotNumberID, GetType(ArticleLotNumber), RootNameSpace, ObjectCreationManager.LoadSource.All, Data.IsolationLevel.ReadUncommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving articleLotNumber using ID " & _articleLotNumberID & ". ", True)
                End Try
            ElseIf Not IsNothing(_articleLotNumber) AndAlso _articleLotNumber.ID IsNot Nothing AndAlso
                Me.articleLotNumberID Is Nothing Then
                _articleLotNumber = Nothing

            End If
            Return _articleLotNumber
        End Get
        Set(value As ArticleLotNumber)
            If Not Object.Equals(_articleLotNumber, value) Then
                _articleLotNumber = value
                ' As with article, a non-Nothing value overwrites the ID; Nothing leaves
                ' _articleLotNumberID unchanged.
                If Not IsNothing(value) Then
                    Me._articleLotNumberID = value.ID
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleLotNumberID"))

                End If
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleLotNumber"))

            End If
        End Set
    End Property

    ''' <summary>
    ''' The amount as a nullable decimal; CreateNewGUIObject starts it at 1.
    ''' </summary>
    Public Property amount As Decimal?
        Get
            Return _amount
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(_amount, value) Then
                _amount = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("amount"))

            End If
        End Set
    End Property

    ''' <summary>
    ''' Loads the location eagerly into the field rather than through the stockLocation property. A
    ''' negative ID yields Nothing. The "stockLocation" notification is raised only when the load
    ''' succeeds; "stockLocationID" is raised in every case.
    ''' </summary>
    Public Property stockLocationID As Integer?
        Get
            Return _stockLocationID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_stockLocationID, value) Then
                _stockLocationID = value


                Try
                    _stockLocation = If((_stockLocationID) < 0, Nothing, ObjectCreationManager.getObjectByID(_stockLocationID, GetType(StockLocation), RootNameSpace, ObjectCreationManager.LoadSource.All, Data.IsolationLevel.ReadUncommitted))
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stockLocation")) 'notify View that grid can be populated.

                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving stockLocation using ID " & _stockLocationID & ". ", True)
                End Try

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stockLocationID"))

            End If
        End Set

    End Property
    ''' <summary>
    ''' Moves the request to another location of the same article: asks getNextStockLocation for
    ''' one, enters edit mode if needed, assigns it and, for lot-number articles, takes over that
    ''' location's lot number, then saves. It returns True only when Save returns a value greater
    ''' than zero.
    ''' </summary>
    Public Function selectNextStockLocation() As Boolean
        LogManager.logDebug(Me.translatedDocumentName & ": selecting next stocklocation. " & If(Not IsNothing(Me.stockLocation), " current location is " & Me.stockLocation.description, ""), True, Nothing)
        ' With no alternate locations, or when no candidate is returned, execution reaches the
        ' warning at the end and returns False.
        If Me.alternateLocations.Count > 0 Then
            Dim sl As StockLocation = getNextStockLocation()

            If Not IsNothing(sl) Then
                If Not editMode Then
                    BeginEdit()
                End If
                Me.stockLocation = sl
                ' The request's lot number is replaced by the location's own, which may be
                ' Nothing.
                If Me.article.isLotNumberArticle Then
                    Me.articleLotNumber = sl.articleLotNumber
                End If
                LogManager.logDebug(Me.translatedDocumentName & ": selected next stocklocation. " & If(Not IsNothing(sl), " new location is " & sl.description, ""), True, Nothing)
                ' A Nothing result from Save makes the comparison Nothing, which If treats as
                ' False.
                If Me.Save() > 0 Then Return True
                Return False
            Else
                LogManager.logDebug(Me.translatedDocumentName & ": No other stocklocation available. ", True, Nothing)

            End If
        End If
        LogManager.logWarning("Artikel in keinem anderen Lagerort vorhanden.", True)
        Return False
    End Function

    ''' <summary>
    ''' Determines a new stockLocation (one with ArticleLotNumber if ArticleLotnumber tracking is activated).
    ''' First: new StockLocation must not be currentStockLocation, choose any stocklocation, otherwise select the next stockLocation after the currently selected one.
    ''' Second: Filter all alternateStockLocations to include only those having an anrticleLotnumber (or all entries if the article does not require tracking by Lotnumbers)
    ''' Third: filter those with productionReturn=true
    ''' Fourth: Choose the oldest expirationdate (if this is set)
    ''' Fifth: choose the numerical lotnumber
    ''' Sixth: choose the oldest Incoming Date
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getNextStockLocation() As StockLocation
        ' Declared outside the Try, so the fallback after the Catch can still return the first
        ' entry of whatever list the filters had reached.
        Dim newLocations As New List(Of StockLocation)
        Try
            ' Without an article or article locations, the list stays empty and the method returns
            ' Nothing at the end.
            If Not IsNothing(Me.article) AndAlso Me.article.stockLocationList.Count > 0 Then
                If IsNothing(Me.stockLocation) Then
                    ' With no current location, every location of the article is a candidate,
                    ' ordered as the article supplies them.
                    newLocations = Me.article.stockLocationList

                Else
                    If Me.alternateLocations.Count > 0 Then
                        ' Prefers alternates received after the current location, otherwise all
                        ' alternates. For example, if the current location arrived on the 5th and
                        ' the alternates on the 3rd and 7th, only the 7th remains.
                        Dim listwithIncomingDates As List(Of StockLocation) = Me.alternateLocations.FindAll(Function(x) x.incomingDate > Me.stockLocation.incomingDate)
                        If listwithIncomingDates.Count > 0 Then
                            newLocations = listwithIncomingDates
                        Else
                            newLocations = Me.alternateLocations

                        End If
                    End If
                End If
                ' A single candidate is returned as is, skipping every later filter.
                If newLocations.Count = 0 Then
                    Return Nothing

                ElseIf newLocations.Count = 1 Then
                    Return newLocations.First

                Else
                    ' The lot-number branch narrows the list in order: numeric lot number,
                    ' production return, expiration date, year letter, last year's receipts,
                    ' lowest lot value. The shared incoming-date sort follows.
                    If Me.article.isLotNumberArticle Then
                        Dim possibleLotNumberCount As Integer
                        ' The step after this log keeps only locations whose lot number has a
                        ' positive numeric value. If none has one, the user gets a message box and
                        ' Nothing is returned directly, bypassing the fallback.
                        LogManager.logDebug("Found " & newLocations.Count & " Stocklocations for article " & Me.article.translatedDocumentName & ": " & String.Join(",", newLocations.Select(Function(x) x.description)), True, Nothing)
                        'Check if At least one of the alternateLotnumbers is a lotnumber article (has a lotNumber)
                        If newLocations.Any(Function(x) Not IsNothing(x.articleLotNumber) AndAlso x.articleLotNumber.lotNumberValue IsNot Nothing AndAlso x.articleLotNumber.lotNumberValue > 0) Then
                            'only consider locations with a ArticleLotNumber
                            newLocations = newLocations.FindAll(Function(x) Not IsNothing(x.articleLotNumber) AndAlso x.articleLotNumber.lotNumberValue IsNot Nothing AndAlso x.articleLotNumber.lotNumberValue > 0).ToList
                            LogManager.logDebug("Found " & newLocations.Count & " Stocklocations with valid ArticleLotnumbers for " & Me.article.translatedDocumentName & ": " & String.Join(",", newLocations.Select(Function(x) x.articleLotNumber.lotNumber).Distinct), True, Nothing)
                        Else
                            'article is supposed to be a ArticleLotnumber article, but there are no Lotnumbers! message the unser. 
                            MsgBox("Für Artikel " & Me.article.articleNo & " gibt es " & newLocations.Count & " Lagerorte, aber die Chargennummern fehlen oder sind in keinem bekannten Format!")
                            Return Nothing
                        End If

                        ' Locations flagged productionReturn are preferred; if none is flagged,
                        ' the list is unchanged.
                        If newLocations.Any(Function(x) x.productionReturn) Then
                            newLocations = newLocations.FindAll(Function(x) x.productionReturn)
                            LogManager.logDebug("There are " & newLocations.Count & " Stocklocations marked as returned from Production (Flag ProductionReturn), those will be used first: " & String.Join(",", newLocations.Select(Function(x) x.articleLotNumber.lotNumber).Distinct), True, Nothing)
                        End If
                        'if there are ArticleLotnumbers with an expirationdate, choose the one with the earliest expiration date
                        'Check if At least one of the alternateLotnumbers is both a lotnumber article and has an expirationdate set. (if not, do not consider one as if this was a articlelotNumber article with expirationdate. stock is rotated without expirationdate.)
                        If newLocations.Any(Function(x) Not IsNothing(x.articleLotNumber) AndAlso Not IsNothing(x.articleLotNumber.expirationDate) AndAlso x.articleLotNumber.expirationDate.Year > 2000) Then

                            ' A year after 2000 is what counts as a set expiration date. If any
                            ' candidate has one, the list is cut to those, sorted ascending, and
                            ' the earliest is returned at once, ending the selection here.
                            possibleLotNumberCount = newLocations.Count
                            'only consider locations with a ArticleLotNumber

                            newLocations = newLocations.FindAll(Function(x) Not IsNothing(x.articleLotNumber) AndAlso Not IsNothing(x.articleLotNumber.expirationDate) AndAlso x.articleLotNumber.expirationDate.Year > 2000).ToList
                            LogManager.logDebug(newLocations.Count & " of " & possibleLotNumberCount & " ArticleLotNumbers have an expiration date set. Selecting the oldest expirationdate. ", True, Nothing)

                            'Sort by expirationdate;
                            newLocations = newLocations.OrderBy(Function(x) x.articleLotNumber.expirationDate).ToList
                            Return newLocations.First
                        End If
                        'search for the oldest lotNumber

                        '1994 = O,1995 = P. IF  either 1994 or 1995 exists, select 1994. if 1995 and (1996 or 197) exist, choose 1995
                        'IF 1999 and 2000 exist: choose 1999.


                        Dim maxOldLotindex As Integer = -1

                        ' Finds the smallest yearLotLetterIndex among candidates that have both an
                        ' index and a numeric value. The first sets it, and later ones replace it
                        ' only if smaller; for indices 5, 3, 4 the result is 3.
                        For Each loc In newLocations
                            If Not IsNothing(loc.articleLotNumber) AndAlso loc.articleLotNumber.yearLotLetterIndex IsNot Nothing AndAlso loc.articleLotNumber.lotNumberValue IsNot Nothing Then
                                'calculate minimum Year the article was last stocked -1 (if article previously had location at year N-1, 
                                If maxOldLotindex >= 0 AndAlso Not (loc.articleLotNumber.yearLotLetterIndex < maxOldLotindex) Then
                                    Continue For
                                End If
                                maxOldLotindex = loc.articleLotNumber.yearLotLetterIndex

                            End If

                        Next
                        ' Applied only when an index was found and it lies inside
                        ' LotNumberYearCodeArray. Every candidate has a lot number from the
                        ' earlier filter, so the lambda accesses it without a Nothing check.
                        If maxOldLotindex >= 0 AndAlso maxOldLotindex < SystemOptionsManager.LotNumberYearCodeArray.Length Then

                            newLocations = newLocations.FindAll(Function(x) x.articleLotNumber.yearLotLetterIndex IsNot Nothing AndAlso x.articleLotNumber.yearLotLetterIndex = maxOldLotindex).ToList
                            LogManager.logDebug("Selecting LotNumbers with Year Code '" & SystemOptionsManager.LotNumberYearCodeArray(maxOldLotindex) & "': " & newLocations.Count & " ArticleLotNumbers remaining: " & String.Join(",", newLocations.Select(Function(x) x.articleLotNumber.lotNumber).Distinct), True, Nothing)
                        End If
                        ' Prefers stock received before the current calendar year; if nothing
                        ' qualifies, the list is left as it was.
                        Dim filteredList As List(Of StockLocation) = newLocations.FindAll(Function(x) x.incomingDate.Year < DateTime.Today.Year).ToList
                        If filteredList.Count > 0 Then
                            newLocations = filteredList
                            LogManager.logDebug("Found " & filteredList.Count & " StockLocations with incomingDates last year with ArticleLotnumbers for " &
                                                Me.article.translatedDocumentName & ". Using these up first: " & String.Join(",", filteredList.Select(Function(x) x.description)), True, Nothing)


                        End If
                        'Order by Lotnumber

                        newLocations = newLocations.OrderBy(Function(x) x.articleLotNumber.lotNumberValue).ToList
                        ' After sorting by lot value, keeps every location sharing the lowest
                        ' value; for values 12, 12 and 40 the two with 12 remain and go on to the
                        ' incoming-date sort.
                        If newLocations.Count > 0 Then
                            'search for those with the lowest Lotnumber value
                            Dim lowestDayNumber As Integer = newLocations.First.articleLotNumber.lotNumberValue

                            newLocations = newLocations.FindAll(Function(x) Not IsNothing(x.articleLotNumber) AndAlso x.articleLotNumber.lotNumberValue = lowestDayNumber).ToList
                            LogManager.logDebug("Found  " & newLocations.Count & " LotNumbers with lowest Day number '" & lowestDayNumber & "': " & String.Join(",", newLocations.Select(Function(x) x.articleLotNumber.lotNumber).Distinct), True, Nothing)
                        End If
                    Else
                        ' Without lot numbers, the only preference is for productionReturn
                        ' locations before the incoming-date sort.
                        If newLocations.Any(Function(x) x.productionReturn) Then
                            newLocations = newLocations.FindAll(Function(x) x.productionReturn)
                            LogManager.logDebug("There are " & newLocations.Count & " Stocklocations marked as returned from Production (Flag ProductionReturn), those will be used first: " & String.Join(",", newLocations.Select(Function(x) x.description).Distinct), True, Nothing)
                        End If

                    End If
                    'sort by incoming date
                    newLocations = newLocations.OrderBy(Function(x) x.incomingDate).ToList
                    ' The oldest incoming date wins; the log names the lot number only when the
                    ' chosen location has one.
                    If newLocations.Count > 0 Then
                        If Not IsNothing(newLocations.First.articleLotNumber) Then
                            LogManager.logDebug("Selecting ArticleLotNumber '" & newLocations.First.articleLotNumber.lotNumber &
                                                "', quantity '" & newLocations.First.quantity & "'  at '" & newLocations.First.description & "'", True, Nothing)

                        Else
                            LogManager.logDebug("Selecting quantity '" & newLocations.First.quantity & "' at '" & newLocations.First.description & "'", True, Nothing)

                        End If
                        Return newLocations.First
                    End If

                End If

            End If

        Catch ex As Exception
            ' Any failure is logged and control falls through to the fallback, which returns the
            ' first entry of the list as it stood when the exception occurred.
            LogManager.logError(ex, "Error while trying to determine next available StockLocation", True)

        End Try
        'None of the filters constrained the list, if there are any StockLocations in the list at all, return the first one: 
        If Not IsNothing(newLocations) AndAlso newLocations.Count > 0 Then
            ' Reached after an exception or when the lot-number path ends with an empty list; it
            ' returns Nothing only if the list is empty.
            LogManager.logDebug("Returning first StockLocation " & newLocations.First.description & " of " & newLocations.Count & " anyway.", True, Nothing)
            Return newLocations.First
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' points to the <c>StockLocation</c> object identified by <c>StockLocationID</c>. 
    ''' If StockLocationID is changed, StockLocation will return the new object. 
    ''' If this object is changed, StockLocationID will reset to the its ID (or Nothing if set to nothing)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property stockLocation As StockLocation
        Get
            ' Loads only when the field is Nothing. Unlike article, it does not reload a cached
            ' object without an ID and does not drop the cache when the ID is cleared.
            If IsNothing(_stockLocation) AndAlso _stockLocationID IsNot Nothing Then
                _stockLocation = ObjectCreationManager.getObjectByID(_stockLocationID, GetType(StockLocation), _rootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadUncommitted)

            End If
            Return _stockLocation
        End Get
        Set(value As StockLocation)
            ' Unlike the article setter, assigning Nothing clears _stockLocationID too.
            If Not Object.Equals(_stockLocation, value) Then
                _stockLocation = value
                If Not IsNothing(value) Then
                    _stockLocationID = value.ID
                Else
                    _stockLocationID = Nothing
                End If
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stockLocation")) 'notify View that grid can be populated.
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stockLocationID"))

            End If
        End Set
    End Property

    ''' <summary>
    ''' Lists the article's other locations: it excludes the current stockLocationID and entries
    ''' without an ID, then sorts oldest incoming date first. A new list is built on every read. Any
    ''' exception, such as a missing article, is logged and an empty list is returned.
    ''' </summary>
    Public ReadOnly Property alternateLocations As List(Of StockLocation)
        Get
            Try
                Return article.stockLocationList.FindAll(Function(x) x.stockLocationID IsNot Nothing AndAlso Not x.stockLocationID.Equals(stockLocationID)).OrderBy(Function(x) x.incomingDate).ToList
            Catch ex As Exception
                LogManager.logError(ex, "Failed to get list of article stocklocations", True)

            End Try

            Return New List(Of StockLocation)
        End Get
    End Property

    ''' <summary>
    ''' Mirrors articleID: it stores the ID and assigns the loaded user through the users property;
    ''' a negative ID yields Nothing, and a load failure is only logged.
    ''' </summary>
    Public Property usersID As Integer?
        Get
            Return _usersID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_usersID, value) Then
                _usersID = value
                Try
                    users = If(_usersID < 0, Nothing, ObjectCreationManager.getObjectByID(_usersID, GetType(Users), _rootNameSpace, ObjectCreationManager.LoadSource.All, Data.IsolationLevel.ReadUncommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving users using ID " & _usersID & ". ", True)
                End Try
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("usersID"))

            End If
        End Set

    End Property

    ''' <summary>
    ''' Reloads when the cached user is missing or has no ID and _usersID is set. The setter keeps
    ''' _usersID in step, and Nothing clears it.
    ''' </summary>
    Public Property users As Users
        Get
            If (IsNothing(_users) OrElse _users.ID Is Nothing) And _usersID IsNot Nothing Then
                _users = ObjectCreationManager.getObjectByID(_usersID, GetType(Users), _rootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadUncommitted)
            End If
            Return _users
        End Get
        Set(value As Users)
            If Not Object.Equals(value, _users) Then
                _users = value
                If Not IsNothing(value) Then
                    _usersID = value.ID
                Else
                    _usersID = Nothing
                End If
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("usersID"))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("users"))

            End If
        End Set
    End Property

    ''' <summary>
    ''' True only when a state ID exists and the loaded state parses to Open.
    ''' </summary>
    Public ReadOnly Property isOpen As Boolean
        Get
            Return stateID IsNot Nothing AndAlso stateEnum = RequestState.Open
        End Get
    End Property

    ''' <summary>
    ''' The loaded state passes through the state property, so a state outside the "Request" group
    ''' is discarded there. The derived properties stateTextTranslated and isOpen are re-announced
    ''' because they depend on the state.
    ''' </summary>
    Public Property stateID As Integer?
        Get
            Return Me._stateID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_stateID, value) Then
                _stateID = value
                Try
                    state = If(_stateID Is Nothing, Nothing, ObjectCreationManager.getObjectByID(Me._stateID, GetType(State), Me.RootNameSpace, ObjectCreationManager.LoadSource.All, Data.IsolationLevel.ReadUncommitted))
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("state"))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving state using ID " & _stateID & ". ", True)
                End Try
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stateID"))

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stateTextTranslated"))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("isOpen"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' German label for the four known states; no state ID, Unknown or any other value gives
    ''' "Unbekannt".
    ''' </summary>
    Public ReadOnly Property stateTextTranslated As String
        Get
            If stateID IsNot Nothing Then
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
    ''' Converts the state's text by enum name, e.g. "InProgress" gives RequestState.InProgress. A
    ''' text that fails to parse is logged and reported as Unknown, as is a missing state or empty
    ''' text.
    ''' </summary>
    Public ReadOnly Property stateEnum As RequestState
        Get
            If Not IsNothing(Me.state) AndAlso Not String.IsNullOrEmpty(Me.state.stateText) Then
                Dim StateText As RequestState

                If [Enum].TryParse(Me.state.stateText, StateText) Then
                    Return StateText
                End If
                LogManager.logError(Nothing, "Error try parsing request state  to enum RequestState '" & Me.state.stateText & "' is not a valid RequestState.", True)
            End If

            Return RequestState.Unknown
        End Get
    End Property

    ''' <summary>
    ''' Starts as Nothing so the getter loads from _stateID on first read.
    ''' </summary>
    Private _state As State

    ''' <summary>
    ''' The getter accepts only a loaded state whose stateGroup is "Request"; otherwise the field
    ''' stays Nothing and a later read tries again.
    ''' </summary>
    Public Property state As State
        Get
            If IsNothing(_state) OrElse _state.ID Is Nothing Then
                If _stateID IsNot Nothing Then
                    Dim sta As State = ObjectCreationManager.getObjectByID(_stateID, GetType(State), Me.RootNameSpace, ObjectCreationManager.LoadSource.All, Data.IsolationLevel.ReadUncommitted)
                    If Not IsNothing(sta) AndAlso sta.stateGroup = "Request" Then
                        _state = sta
                    End If
                End If

            End If
            Return Me._state
        End Get
        Set(value As State)
            ' A state from another group is discarded, leaving _stateID at its previous value. In
            ' that case the getter reloads the old state on the next read, while all four
            ' notifications are still raised.
            If Not Object.Equals(value, _state) Then
                _state = value
                If Not IsNothing(_state) Then
                    If _state.stateGroup = "Request" Then
                        Me._stateID = _state.ID
                    Else
                        _state = Nothing

                    End If
                End If
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stateID"))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("state"))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stateTextTranslated"))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("isOpen"))

            End If
        End Set
    End Property


    ''' <summary>
    ''' A lot-number article still needs a lot number while either the lot number or the location is
    ''' missing.
    ''' </summary>
    Public ReadOnly Property needsArticleLotNumber As Boolean
        Get
            Return article.isLotNumberArticle AndAlso (IsNothing(articleLotNumber) OrElse IsNothing(stockLocation))
        End Get
    End Property
    ''' <summary>
    ''' A quantity is asked for only when no location is set, since otherwise it comes from the
    ''' location.
    ''' </summary>
    Public ReadOnly Property needsQuantity As Boolean
        Get
            Return IsNothing(stockLocation)
        End Get
    End Property
    ''' <summary>
    ''' Applies only to lot-number articles lacking a lot number or a location. A lot number that is
    ''' present needs a date only if its expiration year is before 1900; with no lot number the
    ''' answer is True.
    ''' </summary>
    Public ReadOnly Property needsExpirationDate As Boolean
        Get
            If article.isLotNumberArticle Then
                If IsNothing(articleLotNumber) OrElse IsNothing(stockLocation) Then
                    If Not IsNothing(articleLotNumber) AndAlso Not IsNothing(articleLotNumber.expirationDate) Then
                        Return articleLotNumber.expirationDate.Year < 1900
                    End If
                    Return True

                End If
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Moves an Open request to InProgress and assigns the current user; any other state cancels
    ''' the edit and logs that the request is no longer open.
    ''' </summary>
    Public Function acceptRequest() As Boolean
        Try
            Me.BeginEdit()
            LogManager.logDebug(Me.translatedDocumentName + " user accepted request, setting state to 'In Progress'. Current stateID is: " & Me.stateID, True, Nothing)
            If Me.isOpen Then
                Me.state = State.getRequestState(RequestState.InProgress)
                ' If getRequestState returned a state outside the Request group, the setter
                ' discarded it and the getter reloads the previous state. The text check then
                ' fails, the exception is logged and False is returned.
                If Me.state.stateText <> RequestState.InProgress.ToString() Then
                    Throw New Exception("Didn't find the correct StateID for State 'in Progress', found " & Me.state.stateID)
                End If

                Me.users = ACLManager.getCurrentUser(Configs.BrisaTecConfig.RootNameSpace)
                ' A save that does not return a positive number rolls back the edit before
                ' returning False.
                If Me.Save > 0 Then
                    Return True
                End If
                Me.CancelEdit()
            Else
                Me.CancelEdit()
                LogManager.logInfo(translatedDocumentName & " ist nicht mehr geöffnet.", True)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed in acceptRequest ", True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Cancels from Open or InProgress and clears the assigned user; Closed and Cancelled requests
    ''' are left unchanged and False is returned.
    ''' </summary>
    Public Function cancelRequest() As Boolean
        Try
            LogManager.logDebug(translatedDocumentName + " user cancelled request, setting state to 'Cancelled'.", True, Nothing)

            Me.BeginEdit()
            If Me.stateEnum <> RequestState.Closed AndAlso Me.stateEnum <> RequestState.Cancelled Then

                Me.state = State.getRequestState(RequestState.Cancelled)

                Me.users = Nothing

                If Me.Save > 0 Then
                    Return True
                End If
            Else
                Me.CancelEdit()
                LogManager.logInfo(translatedDocumentName & " ist nicht mehr in Bearbeitung.", True)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed in cancelRequest ", True)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns an InProgress request to Open and clears its user so another user can accept it; any
    ''' other state is rolled back and logged.
    ''' </summary>
    Public Function reopenRequest() As Boolean
        Try
            LogManager.logDebug(translatedDocumentName + " user re-opened request, setting state from 'In Progress' to 'Open'.", True, Nothing)

            Me.BeginEdit()
            If Me.stateEnum = RequestState.InProgress Then

                Me.state = State.getRequestState(RequestState.Open)

                Me.users = Nothing

                If Me.Save > 0 Then
                    Return True
                End If
            Else
                Me.CancelEdit()
                LogManager.logInfo(translatedDocumentName & " ist nicht mehr in Bearbeitung.", True)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed in reopenRequest ", True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Closes an InProgress request that the current user owns. It builds an outgoing
    ''' StockRotation, moves the lot number from the location to the request, books the quantity off
    ''' the location and saves the request and rotation together. Any failed check rolls back and
    ''' returns False.
    ''' </summary>
    Public Function complete() As Boolean
        Try
            LogManager.logDebug(translatedDocumentName + " user completed request, setting state to 'Completed'.", True, Nothing)

            If Me.stateEnum = RequestState.InProgress Then
                ' A location with zero stock offers booking straight from incoming goods. On OK,
                ' if the request is still InProgress and owned by the current user, the location
                ' is cleared and saved and the incoming path below is used. On Cancel the location
                ' is kept and the zero-stock check further down aborts.
                If Not IsNothing(stockLocation) AndAlso stockLocation.stock = 0 Then

                    If MsgBox("Anfrage nicht abschließbar: Am Lagerort " & stockLocation.description & " ist keine Lagermenge vorhanden (Menge = 0)." &
                              Environment.NewLine & "Stattdessen direkt vom Wareneingang buchen?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                        Me.BeginEdit()
                        If Me.stateEnum = RequestState.InProgress AndAlso Me.users.Equals(ACLManager.getCurrentUser(RootNameSpace)) Then

                            'ensure the stockLocation gets set to nothing only AFTER editing of the current request (to prevent editMode rollback)
                            Me.stockLocation = Nothing
                            Me.Save()

                        Else
                            Me.CancelEdit()
                            Return False
                        End If
                    End If
                End If
                ' The rotation amount is the location stock made negative, or -1 without a
                ' location; for a stock of 3 it is -3.
                Dim newStockRotation As StockRotation = New StockRotation

                newStockRotation.BeginEdit()
                newStockRotation.article = Me.article
                newStockRotation.amount = Math.Abs(If(Not IsNothing(stockLocation), stockLocation.stock, 1)) * -1

                'ensure that the stockLocation is set using the stockRotation object (setting stockLocation inside Article adds PL to the article)
                If Not IsNothing(Me.stockLocation) Then
                    newStockRotation.stockLocation = Me.stockLocation
                    newStockRotation.state = State.getStockRotationState(StockRotation.StockRotationTypes.StockToProduction)
                    ' A non-zero correctedQuantity overrides the location's quantity; without a
                    ' location, correctedQuantity is used even when it is 0.
                    newStockRotation.quantity = If(correctedQuantity <> 0, correctedQuantity, stockLocation.quantity)

                Else
                    newStockRotation.state = State.getStockRotationState(StockRotation.StockRotationTypes.IncomingToProduction)

                    newStockRotation.quantity = correctedQuantity

                End If
                If Not editMode Then
                    BeginEdit()
                End If


                ' Only the user who accepted the request may close it; for anyone else the edit is
                ' rolled back.
                If Me.users.Equals(ACLManager.getCurrentUser(Me.RootNameSpace)) = False Then
                    CancelEdit()
                    Return False
                End If
                Me.state = State.getRequestState(RequestState.Closed)

                ' For lot-number articles, a lot number held by the location takes precedence: it
                ' replaces the request's own and is detached from the location. Without one at the
                ' location, a manually entered lot number with text is accepted; with neither, the
                ' close is aborted.
                If Me.article.isLotNumberArticle Then
                    If Not IsNothing(stockLocation) Then
                        If stockLocation.editMode = False Then
                            stockLocation.BeginEdit()
                        End If
                        'The stockLocation might yet have a differnt articleLotnumber than this Requests (Due to user changing the user inside the request, using a differnt LotNumber. 
                        If Not IsNothing(stockLocation.articleLotNumber) Then
                            If stockLocation.articleLotNumber.editMode = False Then
                                stockLocation.articleLotNumber.BeginEdit()
                            End If

                            'set the Lot number of the request to the one retrieved from the stockLocation
                            If IsNothing(articleLotNumber) OrElse Not Object.Equals(articleLotNumber, stockLocation.articleLotNumber) Then
                                articleLotNumber = stockLocation.articleLotNumber
                                stockLocation.articleLotNumber = Nothing
                            End If
                        ElseIf Not IsNothing(articleLotNumber) AndAlso Not String.IsNullOrEmpty(articleLotNumber.lotNumber) Then
                            stockLocation.articleLotNumber = Nothing
                            LogManager.logDebug(Me.article.translatedDocumentName & " did not have a" &
                                                " ArticlelotNumber at StockLocation " & stockLocation.description &
                                                ", but User entered the Lotnumber manually during processing request. Assigned ArticleLotnumber is: " & articleLotNumber.lotNumber, True, Nothing)

                        Else
                            LogManager.logError(Nothing, Me.article.translatedDocumentName & " hat an Lagerort " & stockLocation.description & " keine Chargennummer zugewiesen.", True)
                            CancelEdit()
                            Return False

                        End If

                    End If
                    'the articleLotNumer of the Request and stock rotation should only be set AFTER updating the stockLocation (to prevent conflict with the modified property which sets stockLocation)
                    If Not IsNothing(articleLotNumber) Then
                        ' The lot number is booked out only if it has no outgoing date or one
                        ' before 1950. It then gets the current time and this rotation as its
                        ' outgoing rotation.
                        newStockRotation.articleLotNumber = articleLotNumber
                        If articleLotNumber.editMode = False Then
                            articleLotNumber.BeginEdit()
                        End If
                        If IsNothing(articleLotNumber.outgoingDate) OrElse articleLotNumber.outgoingDate.Year < 1950 Then
                            articleLotNumber.outgoingDate = DateTime.Now
                            articleLotNumber.outgoingStockRotation = newStockRotation
                        Else

                            Dim errMsg As String = Me.translatedDocumentName & ": Kann Chargennummer " & articleLotNumberID & "(" & articleLotNumber.lotNumber & ") nicht buchen, da sie bereits am " & articleLotNumber.outgoingDate.ToString("dd.MM.yyyy HH:mm") & " Uhr herausgebucht wurde. Anforderung wird abgebrochen."
                            LogManager.logError(Nothing, errMsg, True)
                            System.Windows.MessageBox.Show(errMsg, "Anforderung abschließen nicht möglich", System.Windows.MessageBoxButton.OK)
                            ' An already booked-out lot number aborts. cancelRequest then opens
                            ' its own edit and sets Cancelled, unless the request is already
                            ' Closed or Cancelled.
                            state = State.getState(State.DefaultStates.Open, "Request")
                            Me.CancelEdit()
                            Me.cancelRequest()
                            Return False
                        End If
                    End If
                End If
                ' Zero stock at this point aborts the close and rolls back the lot number,
                ' location and request edits in that order.
                If Not IsNothing(stockLocation) Then
                    stockLocation.BeginEdit()
                    If stockLocation.stock = 0 Then
                        LogManager.logError(Nothing, "Kann die Anforderung nicht abschließen, " & stockLocation.translatedDocumentName &
                                            " hat keine Menge vorhanden (" & stockLocation.stock & ") ", True)
                        If Not IsNothing(articleLotNumber) AndAlso articleLotNumber.editMode Then
                            articleLotNumber.CancelEdit()
                        End If
                        stockLocation.CancelEdit()
                        CancelEdit()
                        Return False
                    End If
                    'make sure the article and articleLotNumber will not be set again.
                    stockLocation.article = Nothing
                    stockLocation.articleLotNumber = Nothing


                    'Deduct the used quantity from the stockLocation's quantity:
                    stockLocation.quantity -= newStockRotation.quantity
                    ' After the quantity is reduced by the rotation quantity, the incoming date is
                    ' cleared and the negative rotation amount is added to stock. Example: stock
                    ' 1, quantity 10 and corrected quantity 4 give quantity 6 and stock 0, which
                    ' the next step raises back to 1.
                    stockLocation.incomingDate = Nothing
                    stockLocation.stock += newStockRotation.amount

                    ' While any quantity remains, the location keeps a stock of 1.
                    If stockLocation.quantity > 0 Then
                        stockLocation.stock = 1
                        LogManager.logDebug("StockLocation " & stockLocation.description & " still has a quantity of " & stockLocation.quantity & ", keeping Stocklocation.Stock amount of 1.", True, Nothing)
                    End If
                    ' A negative stock is only logged; the save below still proceeds.
                    If stockLocation.stock < 0 Then
                        LogManager.logError(Nothing, "Kann die Anforderung nicht abschließen, " & stockLocation.translatedDocumentName &
                                            " Menge darf nicht negativ werden (" & stockLocation.stock & ") ", True)
                    End If
                End If
                LogManager.logDebug("Closing request " & Me.translatedDocumentName & ", setting stateID to " & stateID, True, Nothing)

                ' Only the request and the new rotation are passed in the list. On failure the
                ' user is warned and execution reaches the CancelEdit below.
                If SaveObjects(New List(Of BaseClassData) From {Me, newStockRotation}) Then
                    Return True

                Else
                    LogManager.logError(Nothing, "Änderungen konnten nicht gespeichert werden. Möglicherweise besteht keine Verbindung zur Datenbank. Bitte starten Sie das Programm neu.", True)
                    System.Windows.MessageBox.Show("Änderungen konnten nicht gespeichert werden. Möglicherweise besteht keine Verbindung zur Datenbank. Bitte starten Sie das Programm neu.", "Speichern nicht möglich.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
                End If


            ElseIf Me.stateEnum = RequestState.Closed Then
                LogManager.logInfo("Die Anfrage wurde bereits geschlossen.", True)
            ElseIf Me.stateEnum = RequestState.Cancelled Then
                LogManager.logInfo("Die Anfrage wurde abgebrochen.", True)
            ElseIf Me.stateEnum = RequestState.Open Then
                LogManager.logInfo("Die Anfrage ist nicht in Bearbeitung (Abbrechen oder Modul neu öffnen).", True)
            Else
                LogManager.logInfo("Die Anfrage hat einen unbekannten Status: " & Me.stateEnum.ToString(), True)
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Failed completing Request " & requestID, True)

        End Try
        ' Every path that does not return True ends here, so a pending edit on the request is
        ' rolled back.
        If editMode Then
            CancelEdit()
        End If
        Return False
    End Function
    ''' <summary>
    ''' The InProgress and Closed texts read users.surName, so those states expect an assigned user.
    ''' </summary>
    Public ReadOnly Property currentStateInfo As String
        Get
            If Me.stateEnum = RequestState.InProgress Then
                Return translatedDocumentName & " wurde bereits von " & Me.users.surName & "(" & modifiedByHost & ") entgegengenommen."
            ElseIf Me.stateEnum = RequestState.Cancelled Then
                Return translatedDocumentName & " wurde abgebrochen."
            ElseIf Me.stateEnum = RequestState.Closed Then
                Return translatedDocumentName & " wurde bereits von " & Me.users.surName & "(" & modifiedByHost & ") erledigt."
            Else
                Return translatedDocumentName & ": " & Me.stateEnum.ToString()
            End If
        End Get
    End Property
    Public ReadOnly Property incomingRequestInfo As String
        Get
            Dim msg As String = article.articleNo
            msg &= If(IsNothing(stockLocation), " von unbekanntem Lagerort", " von " & stockLocation.description)
            msg &= If(IsNothing(lineID), "", " an Linie " & lineID)
            Return msg
        End Get
    End Property

    ''' <summary>
    ''' Not loaded from the row and raises no notification. In complete, 0 means "no correction"
    ''' when a location supplies the quantity.
    ''' </summary>
    Public Property correctedQuantity As Decimal
        Get
            Return _correctedQuantity
        End Get
        Set(value As Decimal)
            _correctedQuantity = value
        End Set
    End Property


    ''' <summary>
    ''' Summarises creation time and state. It shows the user's full name, or the raw usersID when
    ''' no user object loads. Any exception is swallowed and the text built so far is returned.
    ''' </summary>
    Public ReadOnly Property requestInfo As String
        Get
            Dim msg As String = translatedDocumentName
            Try
                msg &= " erstellt am " & createTime.ToString("dd.MM.yyyy HH:mm")
                Select Case Me.stateEnum
                    Case RequestState.Closed
                        msg &= Environment.NewLine & " abgeschlossen von " & If(Not IsNothing(users), users.fullName, usersID) & " am " & modifyTime.ToString("dd.MM.yyyy HH:mm")
                    Case RequestState.Open
                        msg &= Environment.NewLine & " noch nicht angenommen."
                    Case RequestState.Cancelled
                        msg &= Environment.NewLine & " abgebrochen  am " & modifyTime.ToString("dd.MM.yyyy HH:mm")
                    Case RequestState.InProgress
                        msg &= Environment.NewLine & " angenommen von " & If(Not IsNothing(users), users.fullName, usersID) & " am " & modifyTime.ToString("dd.MM.yyyy HH:mm")

                End Select
            Catch ex As Exception

            End Try
            Return msg
        End Get
    End Property

End Class
