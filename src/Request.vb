' Represents a material request for one article to a production line. It holds IDs read from a
' data row, and a lazily fetched object for each ID: article, lot number, stock location, user and
' state. Each ID property keeps its object in step and announces changes through
' OnPropertyChanged. acceptRequest, reopenRequest, cancelRequest and complete move the request
' between states, which are identified by the state's name. complete also books a StockRotation
' that takes stock off a location, while getNextStockLocation and selectNextStockLocation choose
' and apply the source location. Most transitions open an edit with BeginEdit before changing
' state, and their failing paths roll it back with CancelEdit.
Imports System.Windows

<Serializable>
Partial Public Class Request
    Inherits BaseClassData

    Public Overrides ReadOnly Property tableName As String
        Get
            Return DBs.BrisaTecDB.TAB.Request
        End Get
    End Property

    ''' <summary>
    ''' The request's own key serves as the base ID, so ID.HasValue is what the validation and the
    ''' location search use to tell an unsaved request from a stored one.
    ''' </summary>
    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _requestID
        End Get
    End Property

    ''' <summary>
    ''' Nothing for a request prepared through CreateNewGUIObject.
    ''' </summary>
    Private _requestID As Integer?
    Private _articleID As Integer?
    ''' <summary>
    ''' _article, _articleLotNumber, _stockLocation, _users and _state cache the objects for the
    ''' matching ID fields, and their getters reload them from those IDs on demand.
    ''' </summary>
    Private _article As Article
    Private _lineID As Integer?
    Private _articleLotNumberID As Integer?
    Private _articleLotNumber As ArticleLotNumber
    ''' <summary>
    ''' This is a plain Decimal, so a Nothing assigned through the Decimal? amount property is
    ''' stored as 0.
    ''' </summary>
    Private _amount As Decimal
    Private _stockLocationID As Integer?
    Private _stockLocation As StockLocation
    ''' <summary>
    ''' The assigned user: acceptRequest sets it to the current user, cancelRequest and
    ''' reopenRequest clear it, and complete requires it to be the current user.
    ''' </summary>
    Private _usersID As Integer?
    Private _users As Users
    ''' <summary>
    ''' Kept in step with _state; when the two disagree, the stateID getter sides with _state.
    ''' </summary>
    Private _stateID As Integer?
    Private _state As State

    ''' <summary>
    ''' States are matched by name, because stateEnum parses State.stateText into this enum, so
    ''' these numbers are never compared with stateID.
    ''' </summary>
    Enum RequestState
        Unknown = 3
        Open = 1
        InProgress = 2
        Closed = 0
        Cancelled = 4
    End Enum

#Region "constructors"


    ''' <summary>
    ''' create new empty Object of class "Request"
    ''' </summary>
    ''' <param name="createNewGuiObject"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal createNewGuiObject As Boolean)
        ' Only the constructor called with True sets defaults; a failure there is logged and the
        ' object is still constructed.
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject()
            Catch ex As Exception
                logError(ex, "Error creating new GUI object. ")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Leaves every field of this class at its default, so amount is 0 and no state is set.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal requestRow As DataRow)
        ' The base constructor receives the row first; this class's own columns are read
        ' afterwards.
        MyBase.New(requestRow)
        Try
            With requestRow
                ' A DBNull column becomes Nothing, and for the Decimal Amount column that stores
                ' 0. A missing column makes DataRow.Item throw, which skips the remaining columns
                ' and AcceptChanges and is only logged.
                _requestID = If(IsDBNull(.Item("RequestID")), Nothing, .Item("RequestID"))
                _articleID = If(IsDBNull(.Item("ArticleID")), Nothing, .Item("ArticleID"))
                _articleLotNumberID = If(IsDBNull(.Item("ArticleLotNumberID")), Nothing, .Item("ArticleLotNumberID"))
                _stockLocationID = If(IsDBNull(.Item("StockLocationID")), Nothing, .Item("StockLocationID"))
                _lineID = If(IsDBNull(.Item("LineID")), Nothing, .Item("LineID"))
                _amount = If(IsDBNull(.Item("Amount")), Nothing, .Item("Amount"))
                _stateID = If(IsDBNull(.Item("StateID")), Nothing, .Item("StateID"))
                _usersID = If(IsDBNull(.Item("UsersID")), Nothing, .Item("UsersID"))
                AcceptChanges()
            End With
        Catch ex As Exception
            logError(ex, "Error creating RequestObject. ")
        End Try
    End Sub
#End Region



    ''' <summary>
    ''' createTime and createdBy are filled only while still empty, so later saves keep the original
    ''' values. createdBy takes the assigned user, which is Nothing for an unassigned request.
    ''' Callers treat a result above 0 from Save(Me) as success.
    ''' </summary>
    Public Overrides Function Save() As Integer?
        If IsNothing(createTime) Then createTime = Date.Now
        If IsNothing(createdBy) Then createdBy = users
        Return Save(Me)
    End Function


    ''' <summary>
    ''' Prepares a fresh unsaved request: marked modified, with no ID, both timestamps set to now,
    ''' and amount 1. Clearing article through its property does not clear _articleID, because that
    ''' setter updates the ID only for a non-Nothing value.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        _isModified = True
        requestID = Nothing
        article = Nothing
        createTime = DateTime.Now
        modifyTime = DateTime.Now
        amount = 1
    End Sub

    ''' <summary>
    ''' Builds the validation text one line per failed check, so an empty result means no check
    ''' failed. Each failing check also raises PropertyChanged for the property it concerns.
    ''' </summary>
    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim str As String = ""


            ' A missing or negative article ID fails, in line with the setters, which treat a
            ' negative ID as "no object".
            If Not articleID.HasValue OrElse articleID < 0 Then
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleID"))
                str = str & "ArticleNr. nicht gesetzt" & Environment.NewLine
            End If
            If IsNothing(state) Then
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("state"))
                str = str & "Status nicht angegeben." & Environment.NewLine
            End If
            ' The line checks apply only to unsaved requests, so a stored request may keep any
            ' lineID.
            If Not ID.HasValue AndAlso IsNothing(lineID) Then
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("lineID"))
                str = str & "Produktionslinie nicht angegeben." & Environment.NewLine
            End If
            If Not ID.HasValue Then
                ' The comparisons are Boolean?. With lineID Nothing both are Nothing, the If
                ' treats that as False, and only the previous check reports the missing line.
                ' Example: lineID 31 makes lineIDtooHigh True and adds the message with "(31)",
                ' while 30 passes.
                Dim lineIDtooLow, lineIDtooHigh As Boolean?
                lineIDtooLow = lineID < 1
                lineIDtooHigh = lineID > 30
                If lineIDtooLow OrElse lineIDtooHigh Then
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("lineID"))
                    str = str & "Produktionslinie (" & lineID & ") muss eine Nummer zwischen 1 und 30 sein." & Environment.NewLine
                End If
            End If
            Return str
        End Get
    End Property

    ''' <summary>
    ''' Requests never block moving or deleting.
    ''' </summary>
    Public Overrides ReadOnly Property canMoveOrDelete As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Each setter in this class raises PropertyChanged only when Equals reports an actual change,
    ''' so assigning the same value again stays silent.
    ''' </summary>
    Public Property requestID As Integer?
        Get
            Return _requestID
        End Get
        Set(value As Integer?)
            If Not Equals(_requestID, value) Then
                _requestID = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("requestID"))
            End If
        End Set
    End Property

    Public Property articleID As Integer?
        Get
            Return _articleID
        End Get
        Set(value As Integer?)
            If Not Equals(_articleID, value) Then
                _articleID = value
                ' The article is reloaded through the article property, whose setter resyncs
                ' _articleID from the loaded object and raises both articleID and article. A
                ' negative ID loads nothing, and a lookup error is only logged.
                Try
                    article = If(_articleID < 0, Nothing, getObjectByID(_articleID, GetType(Article), RootNameSpace))
                Catch ex As Exception
                    logError(ex, "Error retrieving Article using ID " & _articleID & ". ")
                End Try
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleID"))
            End If
        End Set
    End Property

    Public Property article As Article
        Get
            ' Lazy load, triggered when nothing is cached (or the cached article has no ID) while
            ' an ID is set. The load goes through the property setter, so reading can raise change
            ' events. The non-short-circuit And evaluates both sides.
            If (IsNothing(_article) OrElse IsNothing(_article.ID)) And _articleID.HasValue Then
                Try
                    Me.article = If(_articleID < 0, Nothing, getObjectByID(_articleID, GetType(Article), RootNameSpace))
                Catch ex As Exception
                    logError(ex, "Error retrieving Article using ID " & _articleID & ". ")
                End Try
            ElseIf Not IsNothing(_article) Then
                ' A cached stored article is dropped once _articleID is empty, so clearing the ID
                ' also clears the object on the next read.
                If Not IsNothing(_article.ID) AndAlso Not _articleID.HasValue Then
                    _article = Nothing
                End If
            End If
            Return _article
        End Get
        Set(value As Article)
            ' Assigning Nothing clears only the object and keeps _articleID, so the getter reloads
            ' the article from that ID on the next read.
            If Not Equals(_article, value) Then
                _article = value
                If Not IsNothing(value) Then
                    _articleID = value.ID
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleID"))
                End If
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("article"))
            End If
        End Set
    End Property

    Public Property lineID As Integer?
        Get
            Return _lineID
        End Get
        Set(value As Integer?)
            If Not Equals(_lineID, value) Then
                _lineID = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("lineID"))
            End If
        End Set
    End Property

    Public Property articleLotNumberID As Integer?
        Get
            Return _articleLotNumberID
        End Get
        Set(value As Integer?)
            If Not Equals(_articleLotNumberID, value) Then
                ' Dropping the cached lot number makes the getter fetch the one for the new ID; no
                ' articleLotNumber event is raised here.
                _articleLotNumberID = value
                _articleLotNumber = Nothing
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleLotNumberID"))
            End If
        End Set
    End Property

    Public Property articleLotNumber As ArticleLotNumber
        Get
            ' Same lazy-load rule as article, but the result goes straight into the field, so
            ' reading raises no events.
            If (IsNothing(_articleLotNumber) OrElse IsNothing(_articleLotNumber.ID)) And _articleLotNumberID.HasValue Then
                Try
                    _articleLotNumber = If(_articleLotNumberID < 0, Nothing, getObjectByID(_articleLotNumberID, GetType(ArticleLotNumber), RootNameSpace))
                Catch ex As Exception
                    logError(ex, "Error retrieving articleLotNumber using ID " & _articleLotNumberID & ". ")
                End Try
            ElseIf Not IsNothing(_articleLotNumber) Then
                If Not IsNothing(_articleLotNumber.ID) AndAlso Not _articleLotNumberID.HasValue Then
                    _articleLotNumber = Nothing
                End If
            End If

            Return _articleLotNumber
        End Get
        Set(value As ArticleLotNumber)
            If Not Equals(_articleLotNumber, value) Then
                ' As with article, Nothing clears only the object; this is why
                ' selectNextStockLocation also resets articleLotNumberID when the new location
                ' brings no lot number.
                _articleLotNumber = value
                If Not IsNothing(value) Then
                    _articleLotNumberID = value.ID
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleLotNumberID"))
                End If
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("articleLotNumber"))
            End If
        End Set
    End Property

    Public Property amount As Decimal?
        Get
            Return _amount
        End Get
        Set(value As Decimal?)
            ' Equals compares the stored Decimal with the boxed Decimal?, so assigning Nothing
            ' while the amount is 0 still counts as a change, stores 0 and raises the event.
            If Not Equals(_amount, value) Then
                _amount = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("amount"))
            End If
        End Set
    End Property

    Public Property stockLocationID As Integer?
        Get
            Return _stockLocationID
        End Get
        Set(value As Integer?)
            If Not Equals(_stockLocationID, value) Then
                _stockLocationID = value
                Try
                    ' Unlike articleID, the location goes straight into the field. A negative ID
                    ' gives Nothing. The stockLocation event fires only if the lookup did not
                    ' throw, while stockLocationID is always announced.
                    _stockLocation = If(_stockLocationID < 0, Nothing, getObjectByID(_stockLocationID, GetType(StockLocation), RootNameSpace))
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stockLocation"))
                Catch ex As Exception
                    logError(ex, "Error retrieving stockLocation using ID " & _stockLocationID & ". ")
                End Try
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stockLocationID"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Switches the request to another stock location and saves it, returning True only when that
    ''' save succeeds. A loaded article is required, since alternateLocations and the lot-number
    ''' branch both read it.
    ''' </summary>
    Function selectNextStockLocation() As Boolean
        logDebug(translatedDocumentName & ": selecting next stocklocation. " & If(IsNothing(stockLocation), "", " current location is " & stockLocation.description))
        ' Stops early when the article has no unlocked location besides the current one; the
        ' message is logged as an error.
        If Not alternateLocations.Count > 0 Then
            logError(Nothing, "Artikel in keinem anderen Lagerort vorhanden.")
            Return False
        End If
        Dim newStockLocation = getNextStockLocation()
        If IsNothing(newStockLocation) Then
            logDebug(translatedDocumentName & ": No other stocklocation available. ")
            logError(Nothing, "Artikel in keinem anderen Lagerort vorhanden.")
            Return False
        End If

        ' An edit is opened only if none is running, so an edit the caller already started is
        ' reused and committed by the Save below.
        If Not editMode Then BeginEdit(Me)
        stockLocation = newStockLocation
        ' For lot articles the lot number follows the location. A running edit on the old lot is
        ' cancelled under the object that opened it, and the new location's lot is put into a
        ' nested edit under this request's editor.
        If article.isLotNumberArticle Then
            If Not IsNothing(articleLotNumber) AndAlso articleLotNumber.editMode Then
                logDebug("Stop editing previous lotnumber: " & articleLotNumber.translatedFullDocumentName)
                articleLotNumber.CancelEdit(articleLotNumber.editedByObject)
            End If
            articleLotNumber = newStockLocation.articleLotNumber
            If Not IsNothing(newStockLocation.articleLotNumber) Then
                logDebug("Start editing new lotnumber: " & articleLotNumber.translatedFullDocumentName)
                articleLotNumber.BeginNestedEdit(Me.editedByObject, False, True)
            Else
                ' The articleLotNumber setter keeps the ID when given Nothing, so the ID is reset
                ' here so that the previous lot's ID does not remain.
                articleLotNumberID = Nothing
            End If
        End If
        logDebug(translatedDocumentName & ": selected next stocklocation. " & If(IsNothing(newStockLocation), "", " new location is " & newStockLocation.description))
        ' True is returned only when the save succeeds.
        If Save() > 0 Then Return True
        ' Also reached when Save returns Nothing, because Nothing > 0 yields Nothing and the If
        ' treats that as False.
        Return False

    End Function

    ''' <summary>
    ''' Chooses the source location in stages. It builds candidates, drops those already held by
    ''' other open or in-progress requests, then prefers production returns, then the earliest lot
    ''' expiration, and finally the oldest incoming date. Returns Nothing when nothing qualifies.
    ''' </summary>
    Function getNextStockLocation() As StockLocation
        Dim nextLocations As New List(Of StockLocation)
        Try
            ' Without an article, or with an empty stockLocationList, no search runs and Nothing
            ' is returned.
            If Not IsNothing(article) AndAlso article.stockLocationList.Count > 0 Then
                'only consider locations with an incoming date later than current location
                If IsNothing(stockLocation) Then
                    ' A request without a location considers the article's full stockLocationList,
                    ' which, unlike alternateLocations, is not filtered for locked pallets.
                    nextLocations = article.stockLocationList
                Else
                    ' With a current location the search moves forward in time. It takes the
                    ' alternates with a later incoming date and wraps around to all alternates
                    ' when none is later. Example: current at time 10 and alternates at 5, 12 and
                    ' 15 give the ones at 12 and 15. With no alternates the candidate list stays
                    ' empty.
                    If alternateLocations.Count > 0 Then
                        logDebug("Searching through " & alternateLocations.Count & " alternate locations for location incoming dates newer than: " & stockLocation.incomingDate.ToString("dd.MM.yyyy HH:mm"))
                        Dim validLocations As List(Of StockLocation) = alternateLocations.FindAll(Function(x) x.incomingDate > stockLocation.incomingDate)
                        If validLocations.Count > 0 Then
                            logDebug(validLocations.Count & " newer dates found.")
                            nextLocations = validLocations
                        Else
                            logDebug("No newer dates found, starting from start.")
                            nextLocations = alternateLocations
                        End If

                    End If
                End If

                ' Applies only to unsaved requests that still have a choice. Locations held by
                ' this article's open or in-progress requests are removed, relying on
                ' StockLocation equality for Contains and Remove. Example: candidates B and C with
                ' an open request on B leave only C, which the single-candidate branch returns.
                ' Removal can also leave no candidate at all.
                If Not ID.HasValue AndAlso nextLocations.Count > 1 Then
                    Dim existingRequests As List(Of Request) = AlraVex.getRequestsOpen()
                    existingRequests.AddRange(AlraVex.getRequestInProgress)

                    existingRequests = existingRequests.FindAll(Function(x) x.articleID = article.articleID)
                    If existingRequests.Count > 0 Then
                        logDebug("Removing " & existingRequests.Count & " Stocklocation(s) for article " & article.translatedDocumentName & " that are already selected requests that are open/in progress.")
                        For Each req In existingRequests
                            If Not IsNothing(req.stockLocation) Then
                                If nextLocations.Contains(req.stockLocation) Then
                                    logDebug("Removing stocklocation '" & req.stockLocation.description & "' -> " & nextLocations.Count - 1 & " remaining.")
                                    nextLocations.Remove(req.stockLocation)
                                End If
                            End If
                        Next
                    End If
                End If


                ' With no candidate the user is told in a message box, and Nothing is returned so
                ' the request goes ahead without a location.
                If nextLocations.Count = 0 Then
                    logDebug("Die Anfrage wird ohne Lagerort erstellt, da für Artikel " & article.articleNo & " kein Lagerort gefunden wurde. (Möglicherweise ist bereits eine Anfrage für diesen Artikel offen).")
                    MsgBox("Die Anfrage wird ohne Lagerort erstellt, da für Artikel " & article.articleNo & " kein Lagerort gefunden wurde. (möglicherweise ist bereits eine Anfrage für diesen Artikel offen).")
                    Return Nothing
                ElseIf nextLocations.Count = 1 Then
                    Return nextLocations.First
                ElseIf article.isLotNumberArticle Then ' additional checks if lotnumber article and multiple locations found
                    'check for more locations:
                    logDebug("Found " & nextLocations.Count & " Stocklocations for article " & article.translatedDocumentName & ": " & String.Join(",", nextLocations.Select(Function(x) x.description)))

                    ' For lot articles with several candidates, production-return locations take
                    ' priority whenever at least one exists.
                    If nextLocations.Any(Function(x) x.productionReturn) Then
                        nextLocations = nextLocations.FindAll(Function(x) x.productionReturn)
                        logDebug("There are " & nextLocations.Count & " Stocklocations marked as returned from Production (Flag ProductionReturn), those will be used first: " & String.Join(",", nextLocations.Select(Function(x) If(IsNothing(x.articleLotNumber), x.description, x.articleLotNumber.lotNumber)).Distinct))
                    End If

                    'check for expiration date:
                    If nextLocations.Any(Function(x) Not IsNothing(x.articleLotNumber) AndAlso Not IsNothing(x.articleLotNumber.expirationDate) AndAlso x.articleLotNumber.expirationDate.Year > 2000) Then
                        ' Lot expiration decides next. If any candidate's lot has an expiration
                        ' year after 2000, only those candidates are kept and the one expiring
                        ' earliest is returned at once, whatever the incoming dates. Without such
                        ' dates the search falls through to the incoming-date ordering.
                        Dim countBefore = nextLocations.Count
                        nextLocations = nextLocations.FindAll(Function(x) Not IsNothing(x.articleLotNumber) AndAlso Not IsNothing(x.articleLotNumber.expirationDate) AndAlso x.articleLotNumber.expirationDate.Year > 2000).ToList
                        logDebug(nextLocations.Count & " of " & countBefore & " ArticleLotNumbers have an expiration date set. Selecting the oldest expirationdate. ")
                        nextLocations = nextLocations.OrderBy(Function(x) x.articleLotNumber.expirationDate).ToList
                        Return nextLocations.First
                    End If
                Else
                    'regular stocklocations for nonLot articles
                    If nextLocations.Any(Function(x) x.productionReturn) Then
                        ' Non-lot articles get only the production-return preference before the
                        ' common ordering.
                        nextLocations = nextLocations.FindAll(Function(x) x.productionReturn)
                        logDebug("There are " & nextLocations.Count & " Stocklocations marked as returned from Production (Flag ProductionReturn), those will be used first: " & String.Join(",", nextLocations.Select(Function(x) x.description).Distinct))
                    End If

                End If

                ' Every branch that has not returned yet ends here: the candidate with the oldest
                ' incoming date wins.
                nextLocations = nextLocations.OrderBy(Function(x) x.incomingDate).ToList
                If nextLocations.Count > 0 Then
                    If Not IsNothing(nextLocations.First.articleLotNumber) Then
                        logDebug("Selecting ArticleLotNumber '" & nextLocations.First.articleLotNumber.lotNumber & "', quantity '" & nextLocations.First.quantity & "'  at '" & nextLocations.First.description & "'")
                    Else
                        logDebug("Selecting quantity '" & nextLocations.First.quantity & "' at '" & nextLocations.First.description & "'")
                    End If

                    Return nextLocations.First
                End If
            End If
        Catch ex As Exception
            logError(ex, "Error while trying to determine next available StockLocation")
        End Try

        ' Candidates reach this point only after an exception. The first entry of whatever list
        ' was built before the exception is returned, without the remaining filters or ordering.
        If Not IsNothing(nextLocations) AndAlso nextLocations.Count > 0 Then
            logDebug("Returning first StockLocation " & nextLocations.First.description & " of " & nextLocations.Count & " anyway.")
            Return nextLocations.First
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Lazy load without Try, so any exception from getObjectByID reaches the caller; negative IDs
    ''' get no special handling here.
    ''' </summary>
    Public Property stockLocation As StockLocation
        Get
            If IsNothing(_stockLocation) Then
                If _stockLocationID.HasValue Then
                    _stockLocation = getObjectByID(_stockLocationID, GetType(StockLocation), _rootNameSpace)
                End If
            End If
            Return _stockLocation
        End Get
        Set(value As StockLocation)
            ' Keeps _stockLocationID in step in both directions, including clearing it for
            ' Nothing, unlike the article and lot-number setters.
            If Not Equals(_stockLocation, value) Then
                _stockLocation = value
                If Not IsNothing(value) Then
                    _stockLocationID = value.ID
                Else
                    _stockLocationID = Nothing
                End If

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stockLocation"))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stockLocationID"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lists the article's locations that have an ID, differ from stockLocationID and are not
    ''' palletLocked, oldest incoming date first. Any failure, such as no article being loaded, is
    ''' logged and gives an empty list. A new list is built on each read.
    ''' </summary>
    Public ReadOnly Property alternateLocations As List(Of StockLocation)
        Get
            Try
                Return article.stockLocationList.FindAll(Function(x) x.stockLocationID.HasValue AndAlso x.stockLocationID.Equals(stockLocationID) = False AndAlso x.palletLocked = False).OrderBy(Function(x) x.incomingDate).ToList
            Catch ex As Exception
                logError(ex, "Failed to get list of article stocklocations")
            End Try
            Return New List(Of StockLocation)
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the full list on every read; failures already surface as 0 through the empty list
    ''' from alternateLocations.
    ''' </summary>
    Public ReadOnly Property alternateLocationsCount As Integer
        Get
            Try
                Return alternateLocations.Count
            Catch ex As Exception
                'nop
            End Try
            Return 0
        End Get
    End Property

    Public Property usersID As Integer?
        Get
            Return _usersID
        End Get
        Set(value As Integer?)
            If Not Equals(_usersID, value) Then
                _usersID = value
                Try
                    ' The user is loaded through the users property, whose setter resyncs _usersID
                    ' from the object and raises both events; a negative ID gives Nothing.
                    users = If(_usersID < 0, Nothing, getObjectByID(_usersID, GetType(Users), _rootNameSpace))
                Catch ex As Exception
                    logError(ex, "Error retrieving users using ID " & _usersID & ". ")
                End Try
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("usersID"))
            End If
        End Set
    End Property

    Public Property users As Users
        Get
            ' Lazy load, triggered when no user or an unsaved one is cached; it is not wrapped in
            ' Try.
            If (IsNothing(_users) OrElse _users.ID.HasValue = False) And _usersID.HasValue Then
                _users = getObjectByID(_usersID, GetType(Users), _rootNameSpace)
            End If
            Return _users
        End Get
        Set(value As Users)
            ' Keeps _usersID in step and clears it for Nothing, which is how cancelRequest and
            ' reopenRequest unassign the request.
            If Not Equals(value, _users) Then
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
    ''' Cancelling is offered only while the request is open or in progress.
    ''' </summary>
    Public ReadOnly Property showCancelButton As Boolean
        Get
            Return isOpen OrElse isInProgress
        End Get
    End Property

    Public Property stateID As Integer?
        Get
            ' When both IDs are set and disagree, the cached State object wins and overwrites
            ' _stateID, so reading corrects the field toward the object.
            If _stateID.HasValue AndAlso Not IsNothing(_state) AndAlso
                    _state.stateID.HasValue AndAlso Not Equals(_stateID, _state.stateID) Then
                logDebug(translatedDocumentName & ": Current stateID " & _stateID & " is not fitting the state property.stateid " & _state.stateID & ", using the latter.")
                _stateID = _state.stateID
            End If

            Return _stateID

        End Get
        Set(value As Integer?)
            If Not Equals(_stateID, value) Then
                _stateID = value

                Try
                    ' The State is loaded through the state property, whose setter discards a
                    ' State outside the "Request" stateGroup; _stateID then holds the new value
                    ' with no object cached.
                    state = If(_stateID.HasValue, getObjectByID(_stateID, GetType(State), RootNameSpace), Nothing)
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("state"))
                Catch ex As Exception
                    logError(ex, "Error retrieving state using ID " & _stateID & ". ")
                End Try
                ' stateTextTranslated and isOpen are derived from the state, so their bindings are
                ' notified as well.
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stateID"))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stateTextTranslated"))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("isOpen"))
            End If
        End Set
    End Property


    ''' <summary>
    ''' Returns the German display text for each state. No stateID, or a state text that does not
    ''' parse, gives "Unbekannt".
    ''' </summary>
    Public ReadOnly Property stateTextTranslated As String
        Get
            If stateID.HasValue Then
                Select Case stateEnum
                    Case RequestState.Cancelled : Return "Abgebrochen"
                    Case RequestState.Closed : Return "Erledigt"
                    Case RequestState.InProgress : Return "In Bearbeitung"
                    Case RequestState.Open : Return "Wartend"
                End Select
            End If
            Return "Unbekannt"
        End Get
    End Property

    Public ReadOnly Property stateEnum As RequestState
        Get
            ' Parses state.stateText against the enum member names with Enum.TryParse, which is
            ' case-sensitive here. A non-empty text that fails is logged and, like a missing
            ' state, gives Unknown.
            Dim eState As RequestState
            If Not IsNothing(state) AndAlso Not String.IsNullOrEmpty(state.stateText) Then
                If [Enum].TryParse(state.stateText, eState) Then
                    Return eState
                End If

                logError(Nothing, "Error try parsing request state  to enum RequestState '" & state.stateText & "' is not a valid RequestState.")
            End If

            Return RequestState.Unknown
        End Get
    End Property


    Public Property state As State
        Get

            ' Loads only when nothing, or an unsaved State, is cached. The fetched object is
            ' accepted only if it is stored and belongs to stateGroup "Request"; otherwise the
            ' previous cache is returned.
            If IsNothing(_state) OrElse Not _state.ID.HasValue Then
                If _stateID.HasValue Then
                    Dim obj As State = getObjectByID(_stateID, GetType(State), RootNameSpace)
                    If Not IsNothing(obj) AndAlso obj.ID.HasValue AndAlso obj.stateGroup = "Request" Then
                        If Not IsNothing(_state) AndAlso Not Equals(_state.stateID, obj.stateID) Then
                            logDebug(translatedDocumentName & " (Get): State is changed from " & _state.stateID & " to " & obj.stateID)
                        End If
                        _state = obj
                    End If
                End If
            End If
            Return _state
        End Get
        Set(value As State)
            If Not Equals(value, _state) Then

                If Not IsNothing(value) AndAlso Not IsNothing(_state) Then
                    logDebug(translatedDocumentName & " (Set): Sets stateid from " & _state.stateID & " to " & value.stateID)
                End If

                ' A State from another stateGroup is discarded, and assigning Nothing leaves
                ' _stateID unchanged. In both cases the getter may reload the state from _stateID
                ' on the next read.
                _state = value
                If Not IsNothing(_state) Then
                    If _state.stateGroup = "Request" Then
                        _stateID = _state.ID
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
    ''' A lot article needs a lot number until both the lot and the location are known; a loaded
    ''' article is required.
    ''' </summary>
    Public ReadOnly Property needsArticleLotNumber As Boolean
        Get
            Return article.isLotNumberArticle AndAlso (IsNothing(articleLotNumber) OrElse IsNothing(stockLocation))
        End Get
    End Property


    ''' <summary>
    ''' A quantity must be entered whenever no location supplies one.
    ''' </summary>
    Public ReadOnly Property needsQuantity As Boolean
        Get
            Return IsNothing(stockLocation)
        End Get
    End Property

    ''' <summary>
    ''' Same condition as needsArticleLotNumber. An existing lot counts as dated only when its
    ''' expiration year is 1900 or later: a default Date (year 1) returns True, a real later year
    ''' returns False.
    ''' </summary>
    Public ReadOnly Property needsExpirationDate As Boolean
        Get
            If article.isLotNumberArticle AndAlso (IsNothing(articleLotNumber) OrElse IsNothing(stockLocation)) Then
                If Not IsNothing(articleLotNumber) AndAlso Not IsNothing(articleLotNumber.expirationDate) Then Return articleLotNumber.expirationDate.Year < 1900
                Return True
            End If
            Return False
        End Get
    End Property


#Region "Helpers"

    ''' <summary>
    ''' Moves an open request to InProgress under the current user and saves it. Returns False,
    ''' rolling back a running edit, when the request is no longer open, the InProgress state cannot
    ''' be found, or saving fails.
    ''' </summary>
    Public Function acceptRequest() As Boolean
        Try
            ' A request that is not open is rejected through the catch, so it is logged as an
            ' error.
            If Not isOpen Then Throw New Exception(translatedDocumentName & " ist nicht mehr geöffnet.")
            BeginEdit(Me)
            logDebug(translatedDocumentName & " user accepted request, setting state to 'In Progress'. Current stateID is: " & stateID)
            If isOpen Then
                If isOpen Then state = State.getRequestState(RequestState.InProgress)
                ' Guards against State.getRequestState returning a state whose text is not
                ' "InProgress".
                If state.stateText <> RequestState.InProgress.ToString Then Throw New Exception("Didn't find the correct StateID for State 'in Progress', found " & state.stateID)
                users = ACLManager.getCurrentUser(Configs.BrisaTecConfig.RootNameSpace)
                ' A Save result above 0 counts as success; otherwise the edit is cancelled.
                If Save() > 0 Then
                    Return True
                End If
                If editMode Then CancelEdit(Me)
            Else
                CancelEdit(Me)
                logInfo(translatedDocumentName & " ist nicht mehr geöffnet.")
            End If

        Catch ex As Exception
            logError(ex, "Failed in acceptRequest ")
            If editMode Then CancelEdit(Me)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Cancels any request not yet closed or cancelled and unassigns its user.
    ''' reloadDataFromDataBase runs first, and the state is checked both before and after BeginEdit.
    ''' </summary>
    Public Function cancelRequest() As Boolean
        Try
            reloadDataFromDataBase()
            If Not stateEnum = RequestState.Closed AndAlso Not stateEnum = RequestState.Cancelled Then
                logDebug(translatedDocumentName & " user cancelled request, setting state to 'Cancelled'.")
                BeginEdit(Me)
                If Not stateEnum = RequestState.Closed AndAlso Not stateEnum = RequestState.Cancelled Then
                    state = State.getRequestState(RequestState.Cancelled)
                    users = Nothing
                    If Save() > 0 Then
                        Return True
                    End If
                Else
                    CancelEdit(Me)
                    logInfo(translatedDocumentName & " ist nicht mehr in Bearbeitung.")
                End If
            Else
                logInfo(translatedDocumentName & " ist nicht mehr in Bearbeitung.")
            End If

        Catch ex As Exception
            logError(ex, "Failed in cancelRequest ")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Only an InProgress request returns to Open, with its user cleared; any other state cancels
    ''' the edit and returns False. The debug message is written before the state is checked.
    ''' </summary>
    Function reopenRequest() As Boolean
        Try
            logDebug(translatedDocumentName & " user re-opened request, setting state from 'In Progress' to 'Open'.")
            BeginEdit(Me)
            If stateEnum = RequestState.InProgress Then
                state = State.getRequestState(RequestState.Open)
                users = Nothing
                If Save() > 0 Then
                    Return True
                End If
            Else
                CancelEdit(Me)
                logInfo(translatedDocumentName & " ist nicht mehr in Bearbeitung.")
            End If

        Catch ex As Exception
            logError(ex, "Failed in reopenRequest ")
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Closes an InProgress request assigned to the current user and books its withdrawal. It
    ''' creates a negative StockRotation, taken from the location or from incoming goods when there
    ''' is none. It then marks the lot number as booked out, takes stock and quantity off the
    ''' location, and hands the request and the rotation to SaveObjects. Every path that reaches the
    ''' end with an edit open rolls it back and returns False.
    ''' </summary>
    Public Function complete() As Boolean
        Try
            logDebug(translatedDocumentName & " user completed request, setting state to 'Completed'.")
            If stateEnum = RequestState.InProgress Then
                ' An empty location (stock 0) offers booking straight from incoming goods instead.
                ' On OK the location is cleared and saved first, but only if the request is still
                ' InProgress and assigned to the current user. On Cancel the location is kept, and
                ' the stock-0 check further down later rejects the completion.
                If Not IsNothing(stockLocation) AndAlso stockLocation.stock = 0 Then
                    If MsgBox("Anfrage nicht abschließbar: Am Lagerort " & stockLocation.description & " ist keine Lagermenge vorhanden (Menge = 0)." & Environment.NewLine & "Stattdessen direkt vom Wareneingang buchen?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                        If stateEnum = RequestState.InProgress AndAlso users.Equals(ACLManager.getCurrentUser(RootNameSpace)) Then
                            'set stocklocation to none and save (to create rotation directly from incoming
                            stockLocation = Nothing
                            Save()
                        Else
                            Return False
                        End If
                    End If
                End If

                Dim returnStock As StockRotation = New StockRotation

                ' The rotation is edited under this request and refers to it and to its article.
                returnStock.BeginEdit(Me)
                returnStock.request = Me
                returnStock.article = article
                ' The rotation amount is never positive: minus the location's stock, or -1 without
                ' a location. Example: stock 3 gives -3.
                returnStock.amount = Math.Abs(If(Not IsNothing(stockLocation), stockLocation.stock, 1)) * (-1)
                If Not IsNothing(stockLocation) Then
                    returnStock.stockLocation = stockLocation
                    returnStock.state = State.getStockRotationState(StockRotation.StockRotationTypes.StockToProduction)
                    ' A non-zero correctedQuantity overrides the location's quantity; without a
                    ' location it is used as it is, even when 0.
                    returnStock.quantity = If(Not correctedQuantity = 0, correctedQuantity, stockLocation.quantity)
                Else
                    returnStock.state = State.getStockRotationState(StockRotation.StockRotationTypes.IncomingToProduction)
                    returnStock.quantity = correctedQuantity
                End If

                If Not editMode Then BeginEdit(Me)
                ' Only the user assigned by acceptRequest may complete; for anyone else the edit
                ' is cancelled.
                If Not users.Equals(ACLManager.getCurrentUser(RootNameSpace)) Then
                    CancelEdit(Me)
                    Return False
                End If
                ' Closed is set before the lot and location checks, and their failure paths cancel
                ' the edit again.
                state = State.getRequestState(RequestState.Closed)
                If article.isLotNumberArticle Then
                    If Not IsNothing(stockLocation) Then
                        If Not stockLocation.editMode Then stockLocation.BeginEdit(Me)

                        ' A lot held by the location moves to the request when the two differ. A
                        ' location without a lot is accepted only if the user typed a lot number
                        ' by hand; otherwise the completion fails.
                        If Not IsNothing(stockLocation.articleLotNumber) Then
                            If Not stockLocation.articleLotNumber.editMode Then stockLocation.articleLotNumber.BeginEdit(Me)
                            If IsNothing(articleLotNumber) OrElse Not Equals(articleLotNumber, stockLocation.articleLotNumber) Then
                                articleLotNumber = stockLocation.articleLotNumber
                                stockLocation.articleLotNumber = Nothing
                            End If
                        ElseIf Not IsNothing(articleLotNumber) AndAlso Not String.IsNullOrEmpty(articleLotNumber.lotNumber) Then
                            stockLocation.articleLotNumber = Nothing
                            logDebug(article.translatedDocumentName & " did not have a ArticlelotNumber at StockLocation " & stockLocation.description & ", but User entered the Lotnumber manually during processing request. Assigned ArticleLotnumber is: " & articleLotNumber.lotNumber)
                        Else
                            logError(Nothing, article.translatedDocumentName & " hat an Lagerort " & stockLocation.description & " keine Chargennummer zugewiesen.")
                            CancelEdit(Me)
                            Return False
                        End If
                    End If

                    If Not IsNothing(articleLotNumber) Then
                        ' The lot is attached to the rotation.
                        returnStock.articleLotNumber = articleLotNumber

                        If Not articleLotNumber.editMode Then articleLotNumber.BeginEdit(Me)
                        ' A lot whose outgoingDate year is 1950 or later has already been booked
                        ' out. In that case the state is reset, the edit is cancelled and
                        ' cancelRequest runs. Otherwise the lot is stamped as outgoing now and
                        ' linked to this rotation.
                        If Not IsNothing(articleLotNumber.outgoingDate) AndAlso articleLotNumber.outgoingDate.Year >= 1950 Then
                            Dim errorText As String = translatedDocumentName & ": Kann Chargennummer " & articleLotNumberID & "(" & articleLotNumber.lotNumber & ") nicht buchen, da sie bereits am " & articleLotNumber.outgoingDate.ToString("dd.MM.yyyy HH:mm") & " Uhr herausgebucht wurde. Anforderung wird abgebrochen."
                            logError(Nothing, errorText)
                            MessageBox.Show(errorText, "Anforderung abschließen nicht möglich", MessageBoxButton.OK)
                            state = State.getState(State.DefaultStates.Open, "Request")
                            CancelEdit(Me)
                            cancelRequest()
                            Return False
                        Else
                            articleLotNumber.outgoingDate = Date.Now
                            articleLotNumber.outgoingStockRotation = returnStock
                        End If

                    End If
                End If
                If Not IsNothing(stockLocation) Then
                    ' The location loses its article, lot and incoming date. Its quantity drops by
                    ' the rotation quantity, and the negative rotation amount is added to its
                    ' stock. A remaining quantity keeps stock at 1. Example: stock 1 and quantity
                    ' 50 with a rotation of -1 and quantity 20 give quantity 30 and stock 0, which
                    ' is then reset to 1.
                    stockLocation.BeginEdit(Me)
                    If stockLocation.stock = 0 Then
                        logError(Nothing, "Kann die Anforderung nicht abschließen, " & stockLocation.translatedDocumentName & " hat keine Menge vorhanden (" & stockLocation.stock & ") ")
                        If Not IsNothing(articleLotNumber) Then articleLotNumber.CancelEdit(Me)
                        stockLocation.CancelEdit(Me)
                        CancelEdit(Me)
                        Return False
                    Else
                        stockLocation.article = Nothing
                        stockLocation.articleID = Nothing
                        stockLocation.articleLotNumber = Nothing
                        stockLocation.quantity -= returnStock.quantity
                        stockLocation.incomingDate = Nothing
                        stockLocation.stock += returnStock.amount
                        If stockLocation.quantity > 0 Then
                            stockLocation.stock = 1
                            logDebug("StockLocation " & stockLocation.description & " still has a quantity of " & stockLocation.quantity & ", keeping Stocklocation.Stock amount of 1.")
                        End If
                        ' A negative stock is only logged; the save below still runs.
                        If stockLocation.stock < 0 Then
                            logError(Nothing, "Kann die Anforderung nicht abschließen, " & stockLocation.translatedDocumentName & " Menge darf nicht negativ werden (" & stockLocation.stock & ") ")

                        End If
                    End If
                End If

                logDebug("Closing request " & translatedDocumentName & ", setting stateID to " & stateID)
                ' Returns True only if SaveObjects reports success; a failure is logged and shown
                ' to the user.
                If SaveObjects(New List(Of BaseClassData) From {Me, returnStock}) Then
                    Return True
                Else
                    logError(Nothing, "Änderungen konnten nicht gespeichert werden. Möglicherweise besteht keine Verbindung zur Datenbank. Bitte starten Sie das Programm neu.")
                    MessageBox.Show("Änderungen konnten nicht gespeichert werden. Möglicherweise besteht keine Verbindung zur Datenbank. Bitte starten Sie das Programm neu.", "Speichern nicht möglich.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If
            ElseIf stateEnum = RequestState.Closed Then
                logInfo("Die Anfrage wurde bereits geschlossen.")
            ElseIf stateEnum = RequestState.Cancelled Then
                logInfo("Die Anfrage wurde abgebrochen.")
            ElseIf stateEnum = RequestState.Open Then
                logInfo("Die Anfrage ist nicht in Bearbeitung (Abbrechen oder Modul neu öffnen).")
            Else
                logInfo("Die Anfrage hat einen unbekannten Status: " & stateEnum.ToString)
            End If

        Catch ex As Exception
            logError(ex, "Failed completing Request " & requestID)
        End Try

        ' Shared exit for the unsuccessful paths that left this request in edit mode.
        If editMode Then
            CancelEdit(Me)
        End If
        Return False
    End Function

    Public ReadOnly Property currentStateInfo As String
        Get
            If stateEnum = RequestState.InProgress Then
                ' The InProgress text reads users.surName directly, while the Closed text falls
                ' back to "unbekannt" when no user is set.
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

    Public ReadOnly Property incomingRequestInfo As String
        Get
            Dim Info As String
            ' Short text made of the article number, the source location and the target line when
            ' known; a loaded article is required.
            Info = article.articleNo

            Info &= If(Not IsNothing(stockLocation), " von " & stockLocation.description, " von unbekanntem Lagerort")
            Info &= If(IsNothing(lineID), "", " an Linie " & lineID)
            Return Info
        End Get
    End Property

    ''' <summary>
    ''' The quantity complete uses in place of the location's quantity. The DataRow constructor does
    ''' not read it, so it starts at 0 for loaded requests.
    ''' </summary>
    Public Property correctedQuantity As Decimal

    Public ReadOnly Property requestInfo As String
        Get
            Dim Info As String = translatedDocumentName
            ' Any exception while formatting is swallowed and the text built so far is returned;
            ' an Unknown state adds nothing after the creation time.
            Try
                Info &= " erstellt am " & createTime.ToString("dd.MM.yyyy HH:mm") & ", "
                Select Case stateEnum
                    Case RequestState.Closed : Info &= Environment.NewLine & " abgeschlossen von " & If(Not IsNothing(users), users.fullName, usersID) & " am " & modifyTime.ToString("dd.MM.yyyy HH:mm Uhr.")
                    Case RequestState.Open : Info &= Environment.NewLine & " noch nicht angenommen."
                    Case RequestState.Cancelled : Info &= Environment.NewLine & " abgebrochen am " & modifyTime.ToString("dd.MM.yyyy HH:mm Uhr.")
                    Case RequestState.InProgress : Info &= Environment.NewLine & " angenommen von " & If(Not IsNothing(users), users.fullName, usersID) & " am " & modifyTime.ToString("dd.MM.yyyy HH:mm Uhr.")
                End Select
            Catch ex As Exception

            End Try

            Return Info
        End Get
    End Property

    Public ReadOnly Property isOpen As Boolean
        Get
            ' Each is* check needs a stateID and a matching parsed state name, so a state text
            ' that does not parse makes all four False.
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

    Public ReadOnly Property endTime As Date?
        Get
            ' For closed or cancelled requests the last modification time serves as the end time;
            ' otherwise Nothing is returned.
            If isClosed OrElse isCancelled Then
                Return modifyTime
            Else
                Return Nothing
            End If
        End Get
    End Property


#End Region

End Class
