' Lets an operator find an article by typing or scanning its number, request it for a production
' line, and view or cancel requests. The constructor fills the article and request grids from
' AlraVex lists, and Loaded fills them again only if they are still empty. Typing in the search
' box filters the article grid through validateArticleInput. Enter or the request button leads to
' requestArticle, which confirms with a dialog and then builds and saves a Request. isInit blocks
' filtering and data-change handling until Loaded has finished. The data-changed and
' config-changed handlers are re-registered on Loaded and removed on Unloaded.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input

Public Class UCProduction
    ''' <summary>
    ''' Stays True from construction until the last step of UCProduction_Loaded, so text set during
    ''' setup doesn't trigger filtering and early data-change events are ignored.
    ''' </summary>
    Private isInit As Boolean = True
    Public WithEvents dgvOverview As New ObservableCollection(Of BaseClassData)
    ''' <summary>
    ''' Item count of the unfiltered article grid, taken when the grid is first bound. A lower
    ''' current count tells validateArticleInput that a filter is active, and zero makes it reload
    ''' the full list.
    ''' </summary>
    Dim allArticlesCount As Integer = 0

    Private ReadOnly Property selectedLineID As Integer
        Get
            ' TryParse writes straight into the property's return value, so the empty Then branch
            ' returns the parsed number: "12" gives 12, while "abc" or "" resets the box to the
            ' configured line ID and returns that.
            If Not String.IsNullOrEmpty(txtLineID.Text) AndAlso IsNumeric(txtLineID.Text) AndAlso
               Integer.TryParse(txtLineID.Text, selectedLineID) Then

            Else
                txtLineID.Text = Configs.BrisaTecConfig.LineID & ""
                selectedLineID = Configs.BrisaTecConfig.LineID
            End If
        End Get
    End Property

    Private ReadOnly Property selArticle As Article
        Get
            Try
                ' Returns Nothing when no Article row is selected or when the lookup throws.
                If Not IsNothing(dgArticleList) AndAlso Not IsNothing(dgArticleList.SelectedItem) AndAlso TypeOf dgArticleList.SelectedItem Is Article Then
                    ' Each access re-runs this check, comparing the selected number with the
                    ' search text exactly and case-sensitively, unlike the lowercase prefix filter
                    ' in validateArticleInput.
                    If CType(dgArticleList.SelectedItem, Article).articleNo <> txtArticleSearch.Text Then
                        'try to find article maually
                        Dim foundArticle As Article = getArticleList.Find(Function(x As Article) x.articleNo = txtArticleSearch.Text)
                        If IsNothing(foundArticle) Then
                            logInfo("Artikel-Nr. " & txtArticleSearch.Text & " nicht gefunden!")
                            Return Nothing
                        Else
                            ' Moves the grid's selection to the exact match, so the returned
                            ' article and the highlighted row agree.
                            dgArticleList.SelectedItem = foundArticle
                            Return foundArticle
                        End If
                    Else
                        Return CType(dgArticleList.SelectedItem, Article)
                    End If
                End If
            Catch ex As Exception
                logError(ex, "Failed to find selected article")
            End Try
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property selectedRequest As Request
        Get
            If Not IsNothing(dgRequestList) AndAlso Not IsNothing(dgRequestList.SelectedItem) AndAlso TypeOf dgRequestList.SelectedItem Is Request Then
                Return CType(dgRequestList.SelectedItem, Request)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' The culture is set before InitializeComponent so the elements are built, and My.Resources
    ''' strings resolved, under the configured language.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        System.Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(Configs.BrisaTecConfig.LanguageCode)
        System.Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(Configs.BrisaTecConfig.LanguageCode)
        InitializeComponent()
        If Not IsNothing(dgArticleList) Then
            dgArticleList.ItemsSource = AlraVex.getArticleList()
            ' Counted right after binding the full list, so it serves as the unfiltered baseline.
            allArticlesCount = dgArticleList.Items.Count
            txtArticleSearch.Focus()
        End If
        loadRequests()

        ' Loaded removes and re-adds these same handlers, so this registration and the one in
        ' Loaded never stack.
        AddHandler BrisaTec.frmMain.DataChangedEvent, AddressOf handleObjectManagerEvent
        'handle config changed event to actualize the stuff when it is changed.
        AddHandler Configs.ConfigManager.configChanged, AddressOf handleChangedConfig
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    ''' <summary>
    ''' For a Request, the request grid is rebound to a filtered copy. For an article or stock
    ''' change, the full article list is rebound, which replaces any active search filter;
    ''' allArticlesCount keeps its earlier value.
    ''' </summary>
    Private Sub handleObjectManagerEvent(addedOrChangedObject As BaseClassData)
        If isInit Then
            Return
        End If
        Dim addObjType As Type = addedOrChangedObject.GetType
        If addObjType = GetType(Request) Then
            'added object is a request.
            Dim _tmp_reqList As List(Of Request) = AlraVex.getRequestList
            ' Adds the object only if the list's Contains does not already find it, so a changed
            ' request is not listed twice.
            If Not _tmp_reqList.Contains(CType(addedOrChangedObject, Request)) Then
                _tmp_reqList.Add(CType(addedOrChangedObject, Request))
            End If
            ' Closed and Cancelled requests drop out here. loadRequests, by contrast, binds the
            ' list without this filter.
            _tmp_reqList = _tmp_reqList.FindAll(Function(x) x.stateEnum = Request.RequestState.Open Or x.stateEnum = Request.RequestState.InProgress) 'only show requests with state open
            If Not IsNothing(dgRequestList) Then
                dgRequestList.ItemsSource = _tmp_reqList
            End If
        ElseIf addObjType = GetType(Article) OrElse addObjType = GetType(StockRotation) OrElse addObjType = GetType(StockLocation) Then
            dgArticleList.ItemsSource = AlraVex.getArticleList() 'do it the easy way..
        End If
    End Sub

    Private Sub handleChangedConfig()
        txtLineID.Text = Configs.BrisaTecConfig.LineID & ""
    End Sub


    ''' <summary>
    ''' Errors are logged rather than rethrown, so a failed load leaves the previous binding in
    ''' place.
    ''' </summary>
    Private Sub loadRequests()
        Try
            If Not IsNothing(dgRequestList) Then
                dgRequestList.ItemsSource = AlraVex.getRequestList
            End If
        Catch ex As Exception
            logError(ex, "Error loading requests")
        End Try

    End Sub

    Private Sub UCProduction_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Me.FontSize = Configs.BrisaTecConfig.ResultingFontSize
        ' Binds only an empty grid, so reloading the control keeps an existing filter and count.
        If Not IsNothing(dgArticleList) AndAlso IsNothing(dgArticleList.ItemsSource) Then
            dgArticleList.ItemsSource = AlraVex.getArticleList()
            allArticlesCount = dgArticleList.Items.Count
        End If
        If Not IsNothing(dgRequestList) AndAlso IsNothing(dgRequestList.ItemsSource) Then
            dgRequestList.ItemsSource = AlraVex.getRequestList
        End If
        txtLineID.Text = Configs.BrisaTecConfig.LineID & ""
        ' Removing first keeps exactly one registration of each handler even if Loaded fires
        ' several times, because removing an unregistered handler does nothing.
        RemoveHandler BrisaTec.frmMain.DataChangedEvent, AddressOf handleObjectManagerEvent
        RemoveHandler Configs.ConfigManager.configChanged, AddressOf handleChangedConfig
        AddHandler BrisaTec.frmMain.DataChangedEvent, AddressOf handleObjectManagerEvent
        AddHandler Configs.ConfigManager.configChanged, AddressOf handleChangedConfig
        txtArticleSearch.Focus()
        ' Cleared last, so filtering and event handling start only once both grids are bound.
        isInit = False
    End Sub

    ''' <summary>
    ''' Loaded re-adds these handlers if the control is shown again.
    ''' </summary>
    Private Sub UCProduction_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
        RemoveHandler BrisaTec.frmMain.DataChangedEvent, AddressOf handleObjectManagerEvent
        RemoveHandler Configs.ConfigManager.configChanged, AddressOf handleChangedConfig
    End Sub


    Private Sub txtArticleSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles txtArticleSearch.KeyUp
        ' Enter forces filtering whatever the text length. A single remaining, selected article is
        ' requested at once. With several matches the grid is only filtered.
        If e.Key = Key.Enter Then
            validateArticleInput(True)
            If (dgArticleList.Items.Count = 1) AndAlso (Not IsNothing(dgArticleList.SelectedItem)) Then
                requestArticle()
            ElseIf (dgArticleList.Items.Count = 0) Then
                logWarning("Artikel nicht gefunden.")
            End If
        End If
    End Sub

    Private Sub txtArticleSearch_TextChanged(sender As Object, e As EventArgs) Handles txtArticleSearch.TextChanged
        validateArticleInput()
    End Sub

    ''' <summary>
    ''' Refilters only when forced, when the text has at least 8 characters, when it contains "*",
    ''' or when it was cleared while the grid was filtered. Shorter typing leaves the grid as it is.
    ''' It returns False on every path.
    ''' </summary>
    Private Function validateArticleInput(Optional force As Boolean = False) As Boolean
        If isInit Then Return False

        Try
            If force OrElse txtArticleSearch.Text.Length >= 8 OrElse txtArticleSearch.Text.Contains("*") OrElse (txtArticleSearch.Text.Length = 0 AndAlso dgArticleList.Items.Count < allArticlesCount) Then
                ' The button stays hidden if filtering throws, because it is made visible again
                ' only after the filter succeeds.
                btnRequestArticle.Visibility = Visibility.Hidden
                ' Strips quotes, semicolons and asterisks and lowercases the text: "AB*'12"
                ' becomes "ab12". "*" therefore only triggers filtering; "12*" matches like the
                ' prefix "12".
                Dim tmpLowerInput As String = txtArticleSearch.Text.Replace("'", "").Replace(";", "").ToLower().Replace("*", "").ToLower
                ' The length test uses the raw text, including stripped characters, so "ab*" (3
                ' characters) goes to the reset branch rather than filtering.
                If Not String.IsNullOrEmpty(txtArticleSearch.Text) AndAlso txtArticleSearch.Text.Length > 3 Then
                    ' Prefix match on either the article number or the description, both
                    ' lowercased.
                    dgArticleList.ItemsSource = getArticleList.FindAll(Function(x As Article) x.articleNo.ToLower.StartsWith(tmpLowerInput) OrElse x.description.ToLower.StartsWith(tmpLowerInput))

                Else
                    ' Rebinds the full list only if the count is unknown or the grid is currently
                    ' filtered, so an already full grid is not rebound.
                    If allArticlesCount = 0 OrElse dgArticleList.Items.Count < allArticlesCount Then
                        dgArticleList.ItemsSource = getArticleList()
                    End If
                End If

                btnRequestArticle.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
            logError(ex, "Failure checking selected Article.")
        End Try


        Return False
    End Function

    Private Sub cancelRequest()
        Try
            ' A request counts only if it has an article, since the dialog text is built from it.
            If Not IsNothing(selectedRequest) AndAlso Not IsNothing(selectedRequest.article) Then

                Select Case selectedRequest.stateEnum
                    Case Request.RequestState.Open, Request.RequestState.InProgress
                        ' Only Open and InProgress requests can be cancelled, and only after the
                        ' operator confirms with OK.
                        If MsgBox("Anforderung für " & selectedRequest.article.translatedDocumentName & " löschen?", MsgBoxStyle.OkCancel, selectedRequest.article.translatedDocumentName & " - " & selectedRequest.article.description) = MsgBoxResult.Ok Then
                            selectedRequest.cancelRequest()
                            loadRequests()
                        End If
                    Case Request.RequestState.Closed
                        logInfo("Anforderung wurde bereits erledigt.")
                    Case Request.RequestState.Cancelled
                        logInfo("Anforderung wurde bereits abgebrochen.")
                End Select
            Else
                logWarning("Keine Anforderung ausgewählt.")
            End If
        Catch ex As Exception
            logError(ex, "Error canceling Request")
        End Try

    End Sub

    ''' <summary>
    ''' selArticle is re-evaluated at every access below, each time checking the grid selection
    ''' against the search text.
    ''' </summary>
    Private Sub requestArticle()
        Try
            If Not IsNothing(selArticle) Then
                If String.IsNullOrEmpty(txtArticleSearch.Text) Then
                    MsgBox("Artikel-Nr. eingeben!")
                    Return
                End If
                logDebug("Article-ID " & selArticle.articleID & " requested. (Content of Articlesearch Textfield: " & txtArticleSearch.Text & ")")

                Dim mr As MessageBoxResult = MessageBoxResult.Cancel
                ' The plain confirmation needs both stock available and at least one stock
                ' location; otherwise the operator gets a warning asking whether to order anyway.
                If selArticle.stockAvailable AndAlso selArticle.stockLocationList.Count > 0 Then
                    logDebug("Printing Request Dialog to screen: " & My.Resources.RequestArticle & "?" & Environment.NewLine & selArticle.translatedDocumentName & Environment.NewLine & My.Resources.Description & ": " & selArticle.description)
                    ' MsgBox returns MsgBoxResult, which is stored as MessageBoxResult. Both enums
                    ' use 1 for OK, so the check further on works for either dialog.
                    mr = MsgBox(My.Resources.RequestArticle & "?" & Environment.NewLine & selArticle.translatedDocumentName & Environment.NewLine & My.Resources.Description & ": " & selArticle.description, MsgBoxStyle.OkCancel, My.Resources.RequestArticle)
                Else
                    'ask again if not in stock and therefore no stock location related..
                    logDebug("Printing Request Dialog to screen: " & My.Resources.ArticleNotInStock & ", trotzdem bestellen?" & Environment.NewLine & selArticle.translatedDocumentName & Environment.NewLine & My.Resources.Description & ": " & selArticle.description)
                    mr = MessageBox.Show(My.Resources.ArticleNotInStock & ", trotzdem bestellen?" & Environment.NewLine & selArticle.translatedDocumentName & Environment.NewLine & My.Resources.Description & ": " & selArticle.description, My.Resources.ArticleNotInStock, MessageBoxButton.OKCancel, MessageBoxImage.Warning)
                End If

                logDebug("Messageboxresult is for requesting " & selArticle.translatedDocumentName & " : " & mr.ToString)
                If mr = MessageBoxResult.OK Then
                    logDebug("Creating new request for " & selArticle.translatedDocumentName)
                    Dim tmp_req As New Request(True)
                    tmp_req.BeginEdit()
                    tmp_req.article = selArticle
                    ' Reading selectedLineID may reset txtLineID to the configured line if its
                    ' text isn't a valid integer.
                    tmp_req.lineID = selectedLineID
                    tmp_req.state = State.getRequestState(Request.RequestState.Open)
                    ' A stock location is chosen by getNextStockLocation only when stock exists
                    ' and the location list is non-empty. Lot-number articles then take their lot
                    ' number from that location.
                    If selArticle.stockAvailable AndAlso Not IsNothing(selArticle.stockLocationList) AndAlso selArticle.stockLocationList.Count > 0 Then
                        tmp_req.stockLocation = tmp_req.getNextStockLocation
                        If selArticle.isLotNumberArticle AndAlso Not IsNothing(tmp_req.stockLocation) Then
                            tmp_req.articleLotNumber = tmp_req.stockLocation.articleLotNumber
                        End If
                    Else
                        'no stock location available.
                        tmp_req.stockLocation = Nothing
                    End If


                    ' Only a positive Save result counts as success. Clearing the search text
                    ' fires TextChanged, whose length-0 case restores the full list if it was
                    ' filtered.
                    If tmp_req.Save > 0 Then
                        logDebug("Requesting article ID " & tmp_req.article.articleID & ":" & tmp_req.article.translatedDocumentName)
                        logInfo(tmp_req.article.translatedDocumentName _
                                & If(Not IsNothing(tmp_req.articleLotNumber), " [Chargennr. " & tmp_req.articleLotNumber.lotNumber & "]", "") _
                                & If(Not IsNothing(tmp_req.stockLocation), " von Lagerort " & tmp_req.stockLocation.description, "") _
                                & " wird angefordert.")
                        txtArticleSearch.Text = ""
                        txtArticleSearch.Focus()
                        validateArticleInput() 'reload ArticleList
                    End If

                End If
            Else
                logWarning("Kein Artikel ausgewählt.")
            End If
        Catch ex As Exception
            logError(ex, "Fehler beim Anfordern von " & selArticle.translatedDocumentName)
        End Try

    End Sub

    Private Sub cboxArticleList_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' On Enter with at least 8 characters, the barcode is converted to an article number by
        ' parseArticleNoBarcode, and the result is used only if it is non-empty and differs.
        ' Setting Text refilters the grid through TextChanged.
        If txtArticleSearch.Text.Length >= 8 AndAlso e.Key = Key.Enter Then
            Dim tmp_articleno_barcode_translation As String = parseArticleNoBarcode(txtArticleSearch.Text)
            If Not String.IsNullOrEmpty(tmp_articleno_barcode_translation) AndAlso Not txtArticleSearch.Text = tmp_articleno_barcode_translation Then
                txtArticleSearch.Text = tmp_articleno_barcode_translation
            End If
            ' Marks Enter as handled even when the text is unchanged.
            e.Handled = True
        End If
    End Sub

    Private Sub dgArticleList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If Not IsNothing(dgArticleList.SelectedItem) Then
            ' Copying the full number makes selArticle's exact comparison succeed for this row.
            txtArticleSearch.Text = CType(dgArticleList.SelectedItem, Article).articleNo
        End If
    End Sub

    Private Sub btnRequestArticle_Click(sender As Object, e As RoutedEventArgs)
        If Not IsNothing(dgArticleList.SelectedItem) Then
            ' The check is a case-sensitive prefix test, but selArticle then looks for an article
            ' whose number equals the typed text. If "12345678" is selected and "1234" is typed,
            ' this check passes, yet the request goes ahead only if an article numbered exactly
            ' "1234" exists.
            If Not String.IsNullOrEmpty(txtArticleSearch.Text) AndAlso CType(dgArticleList.SelectedItem, Article).articleNo.ToString.StartsWith(txtArticleSearch.Text) Then
                requestArticle()
            ElseIf String.IsNullOrEmpty(txtArticleSearch.Text) Then
                logInfo("Bitte Artikelnummer eintippen")
            Else
                logInfo("Ausgewählter Artikel " & CType(dgArticleList.SelectedItem, Article).translatedDocumentName & " stimmt nicht mit getippter Artikel-Nr. überein.")
            End If


        End If

    End Sub
End Class
