' Loads warehouse data (articles, stock locations, stock rotations and requests) by building
' filter strings or SQL and passing them to ObjectCreationManager, with RNS as the namespace. Each
' state needed for those filters is looked up once through State and kept in a shared field, so
' later reads cost nothing. Article and location lists are also kept in shared fields and reused
' until a caller forces a refresh or the cached content no longer fits. requestHistoryChanged
' keeps its own shared timestamp, so its answer depends on when it was last called. Most query
' methods log failures and return an empty list rather than throwing.
Imports System.Data

Imports BrisaTec.Configs.BrisaTecConfig

Public Class AlraVex

    ''' <summary>
    ''' Passed as the namespace argument to every ObjectCreationManager call below. It has no As
    ''' clause, so the field is typed Object.
    ''' </summary>
    Public Shared RNS = BrisaTec.Configs.BrisaTecConfig.RootNameSpace


#Region "Attributes"
    ''' <summary>
    ''' Every shared field below is Nothing until its matching property is first read. They hold the
    ''' resolved rotation-type states and state IDs for the whole process.
    ''' </summary>
    Private Shared _rotationTypeIncomingStock As State
    Private Shared _rotationTypeProductionReturn As State
    Private Shared _rotationTypeToProduction As State
    Private Shared _rotationTypeDirectToProduction As State
    Private Shared _rotationTypeStockTaking As State
    ''' <summary>
    ''' Nothing means "not resolved yet". If a lookup itself yields Nothing, the property re-runs
    ''' the lookup on every read instead of caching a failure.
    ''' </summary>
    Private Shared _articleStateDeletedID As Integer?
    Private Shared _stockLocationStateDeletedID As Integer?

    Private Shared _requestStateOpenID As Integer?
    Private Shared _requestStateClosedID As Integer?
    Private Shared _requestStateCancelledID As Integer?
    Private Shared _requestStateInProgressID As Integer?

    ''' <summary>
    ''' These caches are shared by all callers. The getters return the cached list object itself, so
    ''' a caller that changes the returned list changes the cache.
    ''' </summary>
    Private Shared _articleList As New List(Of Article)
    Private Shared _locationList As New List(Of StockLocation)
    Private Shared _locationsLockedList As New List(Of StockLocation)
    Private Shared _requestList As New List(Of Request)
    ''' <summary>
    ''' Starts at a fixed early date, so the first requestHistoryChanged call reports any request
    ''' modified after that point.
    ''' </summary>
    Private Shared _requestHistoryLastCheck As DateTime = New DateTime(2000, 1, 1)

#End Region

#Region "Properties"
    ''' <summary>
    ''' Lazy lookup: State is queried only on the first read. Later reads return the stored State
    ''' even if the database changes afterwards.
    ''' </summary>
    Public Shared ReadOnly Property rotationTypeIncomingStock As State
        Get
            If IsNothing(_rotationTypeIncomingStock) Then
                _rotationTypeIncomingStock = State.getStockRotationState(StockRotation.StockRotationTypes.IncomingStock)
            End If
            Return _rotationTypeIncomingStock
        End Get
    End Property
    ''' <summary>
    ''' Returns a result only when exactly one non-deleted row has this ID. Zero matches and several
    ''' matches both give Nothing. Reading stockLocationStateDeletedID here may trigger its one-time
    ''' lookup.
    ''' </summary>
    Public Shared Function getUnDeletedStockLocation(ID As Integer) As StockLocation
        Dim lst As List(Of StockLocation) = ObjectCreationManager.getListByFilter("StockLocationID = " + CStr(ID) + " AND StateID <> " + CStr(stockLocationStateDeletedID), GetType(StockLocation), RNS).Cast(Of StockLocation).ToList
        If lst.Count = 1 Then
            Return lst.First
        Else
            Return Nothing
        End If
    End Function
    Public Shared ReadOnly Property rotationTypeProductionReturn As State
        Get
            If IsNothing(_rotationTypeProductionReturn) Then
                _rotationTypeProductionReturn = State.getStockRotationState(StockRotation.StockRotationTypes.ProductionReturn)
            End If
            Return _rotationTypeProductionReturn
        End Get
    End Property
    Public Shared ReadOnly Property rotationTypeToProduction As State
        Get
            If IsNothing(_rotationTypeToProduction) Then
                _rotationTypeToProduction = State.getStockRotationState(StockRotation.StockRotationTypes.StockToProduction)
            End If
            Return _rotationTypeToProduction
        End Get
    End Property
    Public Shared ReadOnly Property rotationTypeDirectToProduction As State
        Get
            If IsNothing(_rotationTypeDirectToProduction) Then
                _rotationTypeDirectToProduction = State.getStockRotationState(StockRotation.StockRotationTypes.IncomingToProduction)
            End If
            Return _rotationTypeDirectToProduction
        End Get
    End Property
    Public Shared ReadOnly Property rotationTypeStockTaking As State
        Get
            If IsNothing(_rotationTypeStockTaking) Then
                _rotationTypeStockTaking = State.getStockRotationState(StockRotation.StockRotationTypes.StockTaking)
            End If
            Return _rotationTypeStockTaking
        End Get
    End Property
    ''' <summary>
    ''' Resolves the Deleted state for the "Article" entity. getArticleList uses it to exclude
    ''' deleted articles in the query.
    ''' </summary>
    Public Shared ReadOnly Property articleStateDeletedID As Integer?
        Get
            If IsNothing(_articleStateDeletedID) Then
                _articleStateDeletedID = State.getState(State.DefaultStates.Deleted, "Article").stateID
            End If
            Return _articleStateDeletedID
        End Get
    End Property
    Public Shared ReadOnly Property stockLocationStateDeletedID As Integer?
        Get
            If IsNothing(_stockLocationStateDeletedID) Then
                _stockLocationStateDeletedID = State.getState(State.DefaultStates.Deleted, "StockLocation").stateID
            End If
            Return _stockLocationStateDeletedID
        End Get
    End Property
    ''' <summary>
    ''' The four request-state IDs follow the same lazy pattern. getRequests*, getRequestList and
    ''' getRequestHistory build their StateID filters from them.
    ''' </summary>
    Public Shared ReadOnly Property requestStateOpenID As Integer?
        Get
            If IsNothing(_requestStateOpenID) Then
                _requestStateOpenID = State.getRequestState(Request.RequestState.Open).stateID
            End If
            Return _requestStateOpenID
        End Get
    End Property
    Public Shared ReadOnly Property requestStateClosedID As Integer?
        Get
            If IsNothing(_requestStateClosedID) Then
                _requestStateClosedID = State.getRequestState(Request.RequestState.Closed).stateID
            End If
            Return _requestStateClosedID
        End Get
    End Property
    Public Shared ReadOnly Property requestStateCancelledID As Integer?
        Get
            If IsNothing(_requestStateCancelledID) Then
                _requestStateCancelledID = State.getRequestState(Request.RequestState.Cancelled).stateID
            End If
            Return _requestStateCancelledID
        End Get
    End Property
    Public Shared ReadOnly Property requestStateInProgressID As Integer?
        Get
            If IsNothing(_requestStateInProgressID) Then
                _requestStateInProgressID = State.getRequestState(Request.RequestState.InProgress).stateID
            End If
            Return _requestStateInProgressID
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Reloads only when the cache is empty or forceRefresh is set. If the database has no
    ''' undeleted articles, the cache stays empty and every call reloads.
    ''' </summary>
    Public Shared Function getArticleList(Optional forceRefresh As Boolean = False) As List(Of Article)
        If _articleList.Count = 0 Or forceRefresh Then
            _articleList.Clear()
            ' When the Deleted state ID is known, deleted rows are filtered out in the query.
            ' Otherwise the full list is loaded and filtered in memory at the next step.
            If Not (articleStateDeletedID) Is Nothing Then
                If forceRefresh Then
                    ObjectCreationManager.getObjectList(GetType(Article), RNS, True, False, True)
                End If

                _articleList.AddRange(ObjectCreationManager.getListByFilter("stateID <> " + CStr(articleStateDeletedID), GetType(Article), RNS).Cast(Of Article).ToList)
            Else
                _articleList.AddRange(ObjectCreationManager.getObjectList(GetType(Article), RNS, True, False, True).Cast(Of Article).ToList)
            End If
            ' Drops articles flagged inDeletedState on both paths, so the cache never holds
            ' deleted articles.
            _articleList = _articleList.FindAll(Function(x) x.inDeletedState = False)
        End If

        ' Sorting runs on every call, cached or not. Each call builds a new list ordered by
        ' articleNo and stores it as the cache.
        _articleList = _articleList.OrderBy(Function(x) x.articleNo).ToList
        Return _articleList
    End Function
    Public Shared Function getStockLocationList(Optional forceRefresh As Boolean = False, Optional showDeleted As Boolean = False) As List(Of StockLocation)
        ' A call with showDeleted = True always reloads. It replaces the shared cache with the
        ' deleted locations, so a later call that finds deleted locations in the cache reloads too.
        If _locationList.Count = 0 Or forceRefresh Or showDeleted Or _locationList.Exists(Function(x) x.inDeletedState) Then
            _locationList.Clear()
            _locationList.AddRange(ObjectCreationManager.getObjectList(GetType(StockLocation), RNS, True, False, True).Cast(Of StockLocation).ToList)
            ' Keeps only the rows whose deleted flag equals showDeleted. The default False keeps
            ' live locations; True keeps only deleted ones.
            _locationList = _locationList.FindAll(Function(x) x.inDeletedState = showDeleted).Cast(Of StockLocation).ToList
            _locationList = _locationList.OrderBy(Function(x) x.description).ToList
        End If

        Return _locationList
    End Function
    ''' <summary>
    ''' Kept in its own cache, separate from _locationList. It holds every location with
    ''' palletLocked set, regardless of deleted state, sorted by description.
    ''' </summary>
    Public Shared Function getStockLocationToReleaseList(Optional forceRefresh As Boolean = False) As List(Of StockLocation)
        If _locationsLockedList.Count = 0 Or forceRefresh Then
            _locationsLockedList.Clear()
            _locationsLockedList.AddRange(ObjectCreationManager.getObjectList(GetType(StockLocation), RNS, True, False, True).Cast(Of StockLocation).ToList)
            _locationsLockedList = _locationsLockedList.FindAll(Function(x) x.palletLocked = True).Cast(Of StockLocation).ToList
            _locationsLockedList = _locationsLockedList.OrderBy(Function(x) x.description).ToList
        End If
        Return _locationsLockedList
    End Function
    ''' <summary>
    ''' Selects rotations created in the one-day window starting at dat. For a dat at midnight, that
    ''' is createTime from that midnight up to, but not including, the next midnight. If dat has a
    ''' time part, the window starts at that time instead. The bounds are written with CStr, so
    ''' their text format follows the current culture.
    ''' </summary>
    Public Shared Function getStockRotationList(dat As Date, incoming As Boolean, outgoing As Boolean, stocktaking As Boolean) As List(Of StockRotation)
        Try
            ' At least one direction is required. A call with only stocktaking set logs a message
            ' and returns an empty list.
            If Not incoming And Not outgoing Then
                LogManager.logInfo("Für die Suche muss wenigstens 'Eingehend' oder 'Ausgehend' ausgewählt sein..", True, False)
                Return New List(Of StockRotation)
            End If
            Dim stateIDList As New List(Of Integer)

            If incoming Then
                ' Incoming adds two state IDs and outgoing adds two more; stocktaking adds a
                ' fifth. .Value throws if a rotation state has no ID, and the Catch below turns
                ' that into a logged error and an empty list.
                stateIDList.AddRange({rotationTypeIncomingStock.ID.Value, rotationTypeProductionReturn.ID.Value})
            End If
            If outgoing Then
                stateIDList.AddRange({rotationTypeDirectToProduction.ID.Value, rotationTypeToProduction.ID.Value})
            End If
            If stocktaking Then
                stateIDList.Add(rotationTypeStockTaking.ID.Value)
            End If

            If stateIDList.Count > 0 Then
                Return ObjectCreationManager.getListByFilter("createTime >=  '" + CStr(dat) + "' AND createTime < '" + CStr(dat.AddDays(1)) + "' AND stateID IN (" + String.Join(",", stateIDList) + ")", GetType(StockRotation), BrisaTec.Configs.BrisaTecConfig.RootNameSpace).Cast(Of StockRotation).ToList
            Else
                Throw New Exception("States For Incoming StockRotation Types are missing.")
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed in getStockRotationList", True, False)
        End Try

        Return New List(Of StockRotation)
    End Function
    ''' <summary>
    ''' Same state selection as getStockRotationList, but looks the rotations up through the stock
    ''' location whose description matches query.
    ''' </summary>
    Public Shared Function getStockRotationListByLocationNameQuery(query As String, incoming As Boolean, outgoing As Boolean, stocktaking As Boolean) As List(Of StockRotation)
        Try
            If Not incoming And Not outgoing Then
                LogManager.logDebug("Neither incoming nor outgoing selected in getStockRotationList.", True, Nothing)
                Return New List(Of StockRotation)
            End If
            Dim stateIDList As New List(Of Integer)

            If incoming Then
                stateIDList.AddRange({rotationTypeIncomingStock.ID.Value, rotationTypeProductionReturn.ID.Value})
            End If
            If outgoing Then
                stateIDList.AddRange({rotationTypeDirectToProduction.ID.Value, rotationTypeToProduction.ID.Value})
            End If
            If stocktaking Then
                stateIDList.Add(rotationTypeStockTaking.ID.Value)
            End If

            ' query is used as the whole LIKE pattern, with no wildcards added. A plain name
            ' matches only an exact description, and the caller's own % or _ take effect. Single
            ' quotes are doubled so the text stays inside the literal.
            Dim stockLoc As List(Of StockLocation) = ObjectCreationManager.getListByFilter("description LIKE '" + Replace(query, "'", "''") + "'", GetType(StockLocation), BrisaTec.Configs.BrisaTecConfig.RootNameSpace).Cast(Of StockLocation).ToList

            ' Requires exactly one matching location. If several locations match, neither log
            ' branch below fires and an empty list is returned silently.
            If stateIDList.Count > 0 AndAlso stockLoc.Count = 1 Then
                ' Rotations are tied to the location through ReferencedID and returned newest
                ' modification first.
                Return ObjectCreationManager.GetObjectsByQuery(GetType(StockRotation), "SELECT StockRotationID FROM StockRotation WHERE stateID IN (" + String.Join(",", stateIDList) + ") AND ReferencedID =  " + CStr(stockLoc.First.stockLocationID) + " ORDER BY ModifyTime DESC ", BrisaTec.Configs.BrisaTecConfig.RootNameSpace, "", IsolationLevel.ReadCommitted).Cast(Of StockRotation).ToList
            Else
                If stateIDList.Count = 0 Then
                    LogManager.logDebug("No filter for states selected (no StateIDs given)", True, Nothing)
                ElseIf stockLoc.Count = 0 Then
                    LogManager.logError(Nothing, "Lagerort " + query + " nicht gefunden.", True, False)
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed in getStockRotationList", True, False)
        End Try

        Return New List(Of StockRotation)
    End Function

    ''' <summary>
    ''' Same state selection as the location search, but finds rotations for every article whose
    ''' number, description or second description contains query.
    ''' </summary>
    Public Shared Function getStockRotationListByArticleNameQuery(query As String, incoming As Boolean, outgoing As Boolean, stocktaking As Boolean) As List(Of StockRotation)
        Try
            If Not incoming And Not outgoing Then
                LogManager.logDebug("Neither incoming nor outgoing selected in getStockRotationList.", True, Nothing)
                Return New List(Of StockRotation)
            End If
            Dim stateIDList As New List(Of Integer)

            If incoming Then
                stateIDList.AddRange({rotationTypeIncomingStock.ID.Value, rotationTypeProductionReturn.ID.Value})
            End If
            If outgoing Then
                stateIDList.AddRange({rotationTypeDirectToProduction.ID.Value, rotationTypeToProduction.ID.Value})
            End If
            If stocktaking Then
                stateIDList.Add(rotationTypeStockTaking.ID.Value)
            End If

            Dim safeQuery As String = Replace(query, "'", "''")
            ' The quote-escaped text is wrapped in % on both sides, so "123" matches any article
            ' field that contains 123.
            Dim articleList As List(Of Article) = ObjectCreationManager.getListByFilter("articleNo LIKE '%" + safeQuery + "%' Or description LIKE '%" + safeQuery + "%' Or description2 LIKE '%" + safeQuery + "%'", GetType(Article), BrisaTec.Configs.BrisaTecConfig.RootNameSpace).Cast(Of Article).ToList

            If stateIDList.Count > 0 AndAlso articleList.Count > 0 Then
                ' Collects the IDs of all matching articles into one IN list. .Value throws for an
                ' article without an ID, which the Catch logs.
                Dim articleIDList As List(Of Integer) = (From x In articleList Select x.articleID.Value).ToList
                Return ObjectCreationManager.GetObjectsByQuery(GetType(StockRotation), "SELECT StockRotationID FROM StockRotation WHERE stateID IN (" + String.Join(",", stateIDList) + ") AND ArticleID IN (" + String.Join(",", articleIDList) + ")  ORDER BY ModifyTime DESC ", BrisaTec.Configs.BrisaTecConfig.RootNameSpace, "", IsolationLevel.ReadCommitted).Cast(Of StockRotation).ToList
            Else
                If stateIDList.Count = 0 Then
                    LogManager.logDebug("No filter for states selected (no StateIDs given)", True, Nothing)
                ElseIf articleList.Count = 0 Then
                    LogManager.logInfo("Kein Artikel '" + query + "' gefunden.", True, False)
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed in getStockRotationList", True, False)
        End Try

        Return New List(Of StockRotation)
    End Function

    ''' <summary>
    ''' The CreateTime bound is midnight at the start of yesterday, so only requests created since
    ''' then are returned. The same window is used by the next three methods.
    ''' </summary>
    Public Shared Function getRequestsNotOpen() As List(Of Request)
        If requestStateOpenID Is Nothing Then
            Throw New Exception("Der Request-Status 'Offen' existiert nicht in der Datenbank.")
        End If

        ' Returns every recent request that is not in the Open state, whatever its other state.
        Return ObjectCreationManager.getListByFilter("StateID <> " + CStr(requestStateOpenID) + " AND CreateTime > '" + CStr(Date.Today.AddDays(-1)) + "'", GetType(Request), RNS).Cast(Of Request).ToList
    End Function
    Public Shared Function getRequestsOpen() As List(Of Request)
        If requestStateOpenID Is Nothing Then
            Throw New Exception("Der Request-Status 'Offen' existiert nicht in der Datenbank.")
        End If

        Return ObjectCreationManager.getListByFilter("StateID = " + CStr(requestStateOpenID) + " AND CreateTime > '" + CStr(Date.Today.AddDays(-1)) + "'", GetType(Request), RNS).Cast(Of Request).ToList
    End Function
    Public Shared Function getRequestInProgress() As List(Of Request)
        If requestStateOpenID Is Nothing Then
            Throw New Exception("Der Request-Status 'Offen' existiert nicht in der Datenbank.")
        End If

        Return ObjectCreationManager.getListByFilter("StateID = " + CStr(requestStateInProgressID) + " AND CreateTime > '" + CStr(Date.Today.AddDays(-1)) + "'", GetType(Request), RNS).Cast(Of Request).ToList
    End Function

    ''' <summary>
    ''' Returns recent requests that are neither closed nor cancelled. The result replaces
    ''' _requestList, and that same list object is returned.
    ''' </summary>
    Public Shared Function getRequestList() As List(Of Request)
        If requestStateCancelledID Is Nothing Then
            Throw New Exception("Der Request-Status 'Abgebrochen' existiert nicht in der Datenbank.")
        End If
        If requestStateClosedID Is Nothing Then
            Throw New Exception("Der Request-Status 'Abgeschlossen' existiert nicht in der Datenbank.")
        End If
        _requestList.Clear()

        _requestList = ObjectCreationManager.getListByFilter("StateID <> " + CStr(requestStateClosedID) + " AND StateID <> " + CStr(requestStateCancelledID) + " AND CreateTime > '" + CStr(Date.Today.AddDays(-1)) + "'", GetType(Request), RNS).Cast(Of Request).ToList

        Return _requestList
    End Function
    ''' <summary>
    ''' Covers the last twelve hours from the current time, excludes closed requests and sorts by
    ''' requestID, highest first. .Value throws if the Closed state was never found.
    ''' </summary>
    Public Shared Function getRequestHistory() As List(Of Request)
        LogManager.logDebug("actualizing requestHistory now.", True, Nothing)
        Return (From x As Request In ObjectCreationManager.getListByFilter("CreateTime > '" + CStr(System.DateTime.Now.AddHours(-12)) + "' AND StateID <> " + CStr(requestStateClosedID.Value), GetType(Request), RNS).Cast(Of Request)
        Order By x.requestID Descending).ToList
    End Function
    ''' <summary>
    ''' Reports whether any request was modified since the previous call, then moves the marker to
    ''' now. Two calls in a row therefore differ: the second sees only changes made after the first.
    ''' </summary>
    Public Shared Function requestHistoryChanged() As Boolean
        Dim hist As List(Of Integer) = ObjectCreationManager.ExecuteCommandAndReturnIDs("SELECT RequestID FROM Request WHERE ModifyTime > '" + CStr(_requestHistoryLastCheck) + "'", RNS, IsolationLevel.ReadCommitted)
        _requestHistoryLastCheck = DateTime.Now
        Return hist.Count > 0
    End Function
#End Region

End Class
