Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports BrisaTec.Configs

''' <summary>
''' A WPF user control implementing IModule that lets the user find an article by number,
''' description or scanned barcode, select it in dgArticleList and create an open Request for it on
''' the current line. It also reloads the list when the main form reports changed article, stock or
''' lot data.
''' </summary>
Public Class UCTabProduction
    Implements IModule
    ''' <summary>
    ''' Stays True until the Loaded handler finishes. While it is True, validateArticleInput returns
    ''' at once and data-change events are ignored, so the initial load and the text set during
    ''' construction do not start searches.
    ''' </summary>
    Private isInit As Boolean = True
    Private RNS As String = BrisaTecConfig.RootNameSpace

    ''' <summary>
    ''' Returns the number typed in txtLineID when it parses as an Integer. Otherwise it writes the
    ''' configured LineID back into the box and returns that, so for "abc" the box is reset and a
    ''' request gets the configured line. The getter uses its own implicit return variable as the
    ''' TryParse target.
    ''' </summary>
    Private ReadOnly Property selectedLineID() As Integer
        Get
            If Not String.IsNullOrEmpty(txtLineID.Text) AndAlso IsNumeric(txtLineID.Text) AndAlso Integer.TryParse(txtLineID.Text, selectedLineID) Then
                Return selectedLineID
            Else
                txtLineID.Text = CStr(BrisaTecConfig.LineID)
                Return BrisaTecConfig.LineID
            End If
        End Get

    End Property

    Public WithEvents dgvOverview As New ObservableCollection(Of BaseClassData)
    ''' <summary>
    ''' Row count after the full unfiltered load. validateArticleInput compares the current row
    ''' count against it to tell whether a filter is active and the full list must be restored.
    ''' </summary>
    Private allArticlesCount As Integer = 0


    ''' <summary>
    ''' Resolves the article to request. If the selected row's articleNo differs from the search
    ''' text, it looks up that exact number in the full list and moves the selection to it; a miss
    ''' logs a message and yields Nothing. A missing or non-Article selection, or any exception,
    ''' also yields Nothing.
    ''' </summary>
    Private ReadOnly Property selArticle() As Article
        Get
            Try
                If Not IsNothing(dgArticleList) AndAlso Not IsNothing(dgArticleList.SelectedItem) Then
                    If TypeOf dgArticleList.SelectedItem Is Article Then
                        If CType(dgArticleList.SelectedItem, Article).articleNo <> txtArticleSearch.Text Then
                            Dim setArticle = getArticleList().Find(Function(x) x.articleNo = txtArticleSearch.Text)
                            If IsNothing(setArticle) Then
                                logInfo("Artikel-Nr. " & txtArticleSearch.Text & " nicht gefunden!", True)
                                Return Nothing
                            Else
                                dgArticleList.SelectedItem = setArticle
                                Return setArticle
                            End If
                        Else
                            Return CType(dgArticleList.SelectedItem, Article)
                        End If
                    End If
                End If
            Catch ex As Exception
                logError(ex, "Failed to find selected article")
            End Try
            Return Nothing
        End Get
    End Property


    Public Sub New()
        ' Both cultures are set before InitializeComponent, so formatting and My.Resources lookups
        ' in this control use the configured language.
        System.Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(BrisaTecConfig.LanguageCode)
        System.Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(BrisaTecConfig.LanguageCode)

        InitializeComponent()
        If Not IsNothing(dgArticleList) Then
            ' The full list is loaded here; because isInit is still True, the validateArticleInput
            ' call inside does nothing.
            triggerActualizeData()
            allArticlesCount = dgArticleList.Items.Count
            txtArticleSearch.Focus()
        End If

        ' These handlers tie the control to global data and config changes for its lifetime.
        AddHandler frmMain.DataChangedEvent, AddressOf handleObjectManagerEvent
        AddHandler ConfigManager.configChanged, AddressOf handleChangedConfig
    End Sub

    Private Sub handleObjectManagerEvent(addedOrChangedObject As BaseClassData) Implements IModule.handleObjectManagerEvent
        If Not isInit Then
            ' Only types that change what the grid shows trigger a full reload; other changed
            ' objects are ignored.
            Select Case addedOrChangedObject.GetType()
                Case GetType(Article), GetType(StockRotation), GetType(StockLocation), GetType(ArticleLotNumber)
                    dgArticleList.ItemsSource = getArticleList()
            End Select
        End If
    End Sub

    Private Sub handleChangedConfig()
        ' The box is only updated when the event arrives on the UI thread; a change raised
        ' elsewhere is picked up on the next Loaded.
        If Me.Dispatcher.CheckAccess() Then
            txtLineID.Text = CStr(BrisaTecConfig.LineID)
        End If
    End Sub

    Private Sub UCProduction_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.FontSize = BrisaTecConfig.ResultingFontSize
        ' Loads only if the constructor did not already set an ItemsSource, avoiding a second
        ' load.
        If Not IsNothing(dgArticleList) AndAlso IsNothing(dgArticleList.ItemsSource) Then
            triggerActualizeData()
            allArticlesCount = dgArticleList.Items.Count
        End If

        txtLineID.Text = CStr(BrisaTecConfig.LineID)

        txtArticleSearch.Focus()
        ' Cleared last so the text and focus changes above do not start a search.
        isInit = False
    End Sub

    Private Sub txtArticleSearch_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtArticleSearch.KeyUp
        If e.Key = System.Windows.Input.Key.Enter Then
            ' Enter forces the search regardless of text length. If exactly one selected row
            ' remains, the request starts immediately, and an empty result warns.
            validateArticleInput(True)

            If dgArticleList.Items.Count = 1 AndAlso Not IsNothing(dgArticleList.SelectedItem) Then
                requestArticle(Nothing)
            ElseIf dgArticleList.Items.Count = 0 Then
                logWarning("Artikel nicht gefunden.", True)
            End If
        End If
    End Sub

    Private Sub txtArticleSearch_TextChanged(sender As Object, e As EventArgs) Handles txtArticleSearch.TextChanged
        validateArticleInput()
    End Sub

    ''' <summary>
    ''' Decides whether the typed text should change the grid, and returns False on every path. The
    ''' text is searched in these cases: when forced; when it has 8 or more characters; when it
    ''' contains "*"; when it is empty while a filter is active; or when SearchWhileTyping is on and
    ''' it has 4 or more characters. For example, "1234" without SearchWhileTyping leaves the grid
    ''' unchanged until Enter.
    ''' </summary>
    Private Function validateArticleInput(Optional force As Boolean = False) As Boolean
        If isInit Then Return False

        Try
            If force OrElse (txtArticleSearch.Text.Length >= 8) OrElse txtArticleSearch.Text.Contains("*") OrElse (txtArticleSearch.Text.Length = 0 AndAlso dgArticleList.Items.Count < allArticlesCount) OrElse (BrisaTecConfig.SearchWhileTyping AndAlso txtArticleSearch.Text.Length >= 4) Then
                ' The request button is hidden while the list is being replaced and shown again
                ' afterwards.
                btnRequestArticle.Visibility = Visibility.Hidden
                Dim wildcardDetected As Boolean = txtArticleSearch.Text.Contains("*")

                ' Apostrophes, semicolons and the wildcard are removed and the text is lowercased
                ' before it is placed inside the quoted LIKE patterns below.
                Dim sanitizedString As String = txtArticleSearch.Text.Replace("'", "").Replace(";", "").ToLower().Replace("*", "").ToLower()
                ' Filtering needs at least 4 characters. With "1234*" the article number must
                ' start with "1234" or the description must contain it; deleted articles are
                ' excluded in both branches.
                If Not String.IsNullOrEmpty(txtArticleSearch.Text) AndAlso txtArticleSearch.Text.Length >= 4 And wildcardDetected Then
                    dgArticleList.ItemsSource = ObjectCreationManager.getListByFilter("(articleNo LIKE '" & sanitizedString & "%' OR description LIKE '%" & sanitizedString & "%') AND StateID <> " & articleStateDeletedID, GetType(Article), RNS).Cast(Of Article)().ToList()
                ElseIf Not String.IsNullOrEmpty(txtArticleSearch.Text) AndAlso txtArticleSearch.Text.Length >= 4 And Not wildcardDetected Then
                    ' Without a wildcard only an article-number prefix is matched, so "12345678"
                    ' finds numbers beginning with those digits.
                    dgArticleList.ItemsSource = ObjectCreationManager.getListByFilter("(articleNo LIKE '" & sanitizedString & "%') AND StateID <> " & articleStateDeletedID, GetType(Article), RNS).Cast(Of Article)().ToList()
                ElseIf allArticlesCount = 0 OrElse dgArticleList.Items.Count < allArticlesCount Then
                    dgArticleList.ItemsSource = getArticleList()
                End If
                btnRequestArticle.Visibility = Visibility.Visible
            End If

        Catch ex As Exception
            logError(ex, "Failure checking selected Article.")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Resolves the article through selArticle, reloads the grid, asks for confirmation and saves
    ''' an open Request. selectedLocation is Nothing when called from the plain request button or
    ''' Enter, and is a row's location when called from the location button.
    ''' </summary>
    Private Sub requestArticle(selectedLocation As StockLocation)
        Dim requestedArticle As Article = selArticle
        Try

            If Not IsNothing(requestedArticle) Then
                ' Even with a resolved article, an empty search box stops the request.
                If String.IsNullOrEmpty(txtArticleSearch.Text) Then
                    MsgBox("Artikel-Nr. eingeben!")
                    Return
                End If

                logDebug("Article-ID " & requestedArticle.articleID & " requested. (Content of Articlesearch Textfield: " & txtArticleSearch.Text & "). Actualizing data..", True)
                'actualize data first
                dgArticleList.ItemsSource = getArticleList(True)

                Dim dialogResult As MessageBoxResult = MessageBoxResult.Cancel
                ' The normal dialog is used only when the article has stock and at least one
                ' location; otherwise a warning dialog asks whether to order anyway.
                If requestedArticle.stockAvailable AndAlso requestedArticle.stockLocationList.Count > 0 Then
                    Dim messageOnScreen As String = My.Resources.RequestArticle & "?" & Environment.NewLine & requestedArticle.translatedDocumentName & Environment.NewLine & My.Resources.Description & ": " & requestedArticle.description
                    If Not IsNothing(selectedLocation) Then
                        messageOnScreen &= Environment.NewLine & My.Resources.StockLocation & ": " & selectedLocation.description
                        If Not IsNothing(selectedLocation.articleLotNumber) Then
                            messageOnScreen &= " - " & My.Resources.LotNumber & ": " & selectedLocation.articleLotNumber.lotNumber
                        End If
                    End If
                    logDebug("Printing Request Dialog to screen: " & messageOnScreen, True)
                    dialogResult = MessageBox.Show(messageOnScreen, My.Resources.RequestArticle, MessageBoxButton.OKCancel)
                Else
                    logDebug("Printing Request Dialog to screen: " & My.Resources.ArticleNotInStock & ", trotzdem bestellen?" & Environment.NewLine & requestedArticle.translatedDocumentName & Environment.NewLine & My.Resources.Description & ": " & requestedArticle.description, True)
                    dialogResult = MessageBox.Show(My.Resources.ArticleNotInStock & ", trotzdem bestellen?" & Environment.NewLine & requestedArticle.translatedDocumentName & Environment.NewLine & My.Resources.Description & ": " & requestedArticle.description, My.Resources.ArticleNotInStock, MessageBoxButton.OKCancel, MessageBoxImage.Warning)
                End If
                logDebug("Messageboxresult is for requesting " & requestedArticle.translatedDocumentName & " : " & dialogResult.ToString, True)
                If dialogResult = MessageBoxResult.OK Then
                    logDebug("Creating new request for " & requestedArticle.translatedDocumentName, True)
                    ' The request is filled in edit mode: article, the line from selectedLineID
                    ' and the Open state are set before the stock location is chosen.
                    Dim newRequest As New Request(True)
                    newRequest.BeginEdit(newRequest)
                    newRequest.article = requestedArticle
                    newRequest.lineID = selectedLineID
                    newRequest.state = State.getRequestState(Request.RequestState.Open)

                    ' A location chosen from a row is used only if it belongs to the article's
                    ' location list; otherwise getNextStockLocation picks one. For lot-number
                    ' articles the lot is copied from whichever location was set. Without stock,
                    ' the request has no location.
                    If requestedArticle.stockAvailable AndAlso Not IsNothing(requestedArticle.stockLocationList) AndAlso requestedArticle.stockLocationList.Count > 0 Then
                        'If a user presses the yes button on the request button row, the selectedLocation of the chosen row is forwarded (if given)
                        If Not IsNothing(selectedLocation) AndAlso requestedArticle.stockLocationList.Contains(selectedLocation) Then
                            newRequest.stockLocation = selectedLocation
                            logDebug("Requesting article: Selected pre-selected stocklocation: " & selectedLocation.translatedFullDocumentName, True)
                        Else
                            'generally try to get the next location for ordering. This is the old logic.
                            newRequest.stockLocation = newRequest.getNextStockLocation()
                            logDebug("Requesting article: Selected Location from getNextStockLocation function: " & If(Not IsNothing(newRequest.stockLocation), newRequest.stockLocation.translatedFullDocumentName, ""), True)
                        End If
                        If requestedArticle.isLotNumberArticle AndAlso Not IsNothing(newRequest.stockLocation) Then
                            newRequest.articleLotNumber = newRequest.stockLocation.articleLotNumber
                        End If
                    Else
                        newRequest.stockLocation = Nothing
                    End If
                    ' A Save result above zero counts as success. Clearing the text and rerunning
                    ' validateArticleInput then restores the full list if it was filtered.
                    If newRequest.Save > 0 Then
                        logDebug("Requesting article ID " & newRequest.article.articleID & ":" & newRequest.article.translatedDocumentName, True)
                        logInfo(newRequest.article.translatedDocumentName & If(Not IsNothing(newRequest.articleLotNumber), " [Chargennr. " & newRequest.articleLotNumber.lotNumber & "]", "") & If(Not IsNothing(newRequest.stockLocation), " von Lagerort " & newRequest.stockLocation.description, "") & " wird angefordert.", True)
                        'reset everything
                        txtArticleSearch.Text = ""
                        txtArticleSearch.Focus()
                        validateArticleInput()
                    End If
                End If
            Else
                logWarning("Kein Artikel ausgewählt.", True)
            End If
        Catch ex As Exception
            If Not IsNothing(requestedArticle) Then
                logError(ex, "Fehler beim Anfordern von " & requestedArticle.translatedDocumentName)
            Else
                logError(ex, "Fehler beim Anfordern.")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs on Enter when there are at least 8 characters, and turns a scanned barcode into an
    ''' article number through BarcodeHelper. The text is replaced only when the result differs,
    ''' which starts the TextChanged search. KeyUp is a separate event, so its Enter handling still
    ''' follows.
    ''' </summary>
    Private Sub txtArticleSearch_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If txtArticleSearch.Text.Length >= 8 AndAlso e.Key = Key.Enter Then
            Dim articleNumber As String = BarcodeHelper.parseArticleNoBarcode(txtArticleSearch.Text)
            If Not String.IsNullOrEmpty(articleNumber) AndAlso txtArticleSearch.Text <> articleNumber Then
                txtArticleSearch.Text = articleNumber
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Reloads all articles and then reapplies the current search text, so an active filter
    ''' survives a refresh once loading is done.
    ''' </summary>
    Public Sub triggerActualizeData() Implements IModule.triggerActualizeData
        Try
            dgArticleList.ItemsSource = getArticleList(True)
            validateArticleInput()
            logInfo("Modul Produktion: Daten aktualisert.", True)
        Catch ex As Exception
            logError(ex, "Failed to actualize Production module.")
        End Try
    End Sub

    Private Sub dgArticleList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If Not IsNothing(dgArticleList.SelectedItem) Then
            ' Copying the number into the search box re-runs the search through TextChanged, and
            ' lets the request buttons' prefix check pass.
            txtArticleSearch.Text = CType(dgArticleList.SelectedItem, Article).articleNo
        End If
    End Sub

    Private Sub btnRequestArticle_Click(sender As Object, e As RoutedEventArgs)
        If Not IsNothing(dgArticleList.SelectedItem) Then
            ' The request goes ahead only if the selected article number starts with the typed
            ' text. Typed "1234" with selected "12345678" passes, while a selection starting
            ' differently only logs a mismatch. selArticle may still move the selection to an
            ' exact match.
            If Not String.IsNullOrEmpty(txtArticleSearch.Text) AndAlso CType(dgArticleList.SelectedItem, Article).articleNo.ToString.StartsWith(txtArticleSearch.Text) Then
                requestArticle(Nothing)
            ElseIf String.IsNullOrEmpty(txtArticleSearch.Text) Then
                logInfo("Bitte Artikelnummer eintippen", True)
            Else
                logInfo("Ausgewählter Artikel " & CType(dgArticleList.SelectedItem, Article).translatedDocumentName & " stimmt nicht mit getippter Artikel-Nr. überein.", True)
            End If
        End If
    End Sub

    Private Sub btnRequestArticleFromLocation_Click(sender As Object, e As RoutedEventArgs)

        'Check if everything is set, if not return
        If IsNothing(sender) OrElse Not TypeOf (sender) Is Controls.Button OrElse IsNothing(CType(sender, Button).DataContext) OrElse Not TypeOf CType(sender, Button).DataContext Is StockLocation Then
            logDebug("Cannot order article from requested location because either button parameter or datacontext is not set.", True)
            e.Handled = True
            Return
        End If
        Dim selectedLocation As StockLocation = CType(CType(sender, Button).DataContext, StockLocation)
        If IsNothing(selectedLocation) Then
            logDebug("Cannot order article from requested location because no stocklocation was given.", True)
            e.Handled = True
            Return
        End If

        ' This applies the same typed-prefix check as the plain request button, but passes the
        ' row's location on to requestArticle.
        If Not IsNothing(dgArticleList.SelectedItem) Then
            If Not String.IsNullOrEmpty(txtArticleSearch.Text) AndAlso CType(dgArticleList.SelectedItem, Article).articleNo.ToString.StartsWith(txtArticleSearch.Text) Then
                requestArticle(selectedLocation)
            ElseIf String.IsNullOrEmpty(txtArticleSearch.Text) Then
                logInfo("Bitte Artikelnummer eintippen", True)
            Else
                logInfo("Ausgewählter Artikel " & CType(dgArticleList.SelectedItem, Article).translatedDocumentName & " stimmt nicht mit getippter Artikel-Nr. überein.", True)
            End If
        End If
        ' Marking the click handled on every path stops it from reaching outer handlers.
        e.Handled = True

    End Sub

End Class
