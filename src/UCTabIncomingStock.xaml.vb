' Runs the booking form for incoming pallets: the user picks or scans an article, an optional lot
' number and expiration date, a stock location and a quantity. saveArticle books them as one
' StockRotation saved together with the updated StockLocation, plus a new ArticleLotNumber for lot
' articles. A banner shown on each load must first be answered with locked or non-locked mode,
' which supplies the delivery comment and pallet lock flag for every booking. Enter keys move
' focus from field to field, and PreviewKeyDown handlers treat long Enter-terminated input as a
' scanner read decoded by BarcodeHelper. Unknown articles and locations typed by the user are
' created in the database during saving.
Option Explicit On
Imports BrisaTec.ObjectCreationManager
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports BrisaTec.DBs
Imports BrisaTec.Configs
Imports System.Threading
Imports System.Globalization

Public Class UCTabIncomingStock
    Implements IModule

#Region "private properties"
    ''' <summary>
    ''' Stays True until the first Loaded finishes; while True the validation methods return False
    ''' and data-change events are ignored, so nothing runs against combo boxes that have no items
    ''' yet.
    ''' </summary>
    Private isInit As Boolean = True
    Protected RNS As String = BrisaTecConfig.RootNameSpace
    ''' <summary>
    ''' Scratch copy of the location text, kept while the selection is cleared in
    ''' cboxLocationList_KeyUp so the typed text can be put back.
    ''' </summary>
    Private prevtext As String = ""
#End Region

    Public Sub New()

        ' The culture is set before InitializeComponent, so date and number parsing in this
        ' control (Date.TryParse, Decimal.TryParse, IsNumeric) follows the configured language
        ' code.
        Thread.CurrentThread.CurrentCulture = New CultureInfo(BrisaTecConfig.LanguageCode)
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(BrisaTecConfig.LanguageCode)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        AddHandler frmMain.DataChangedEvent, AddressOf handleObjectManagerEvent
    End Sub

    ''' <summary>
    ''' returns StockLocation from DB, null if not in DB
    ''' </summary>
    ''' <returns></returns>
    Private ReadOnly Property selectedStockLocationFromDB As StockLocation
        Get
            ' Only items with an ID can be looked up; a list entry without stockLocationID yields
            ' Nothing, just like no selection at all.
            If Not IsNothing(cboxLocationList.SelectedItem) AndAlso CType(cboxLocationList.SelectedItem, StockLocation).stockLocationID.HasValue Then
                ' The location is looked up again by its ID, so checks on stock see what
                ' getUnDeletedStockLocation returns now rather than the list entry, and a location
                ' that lookup no longer returns gives Nothing.
                Return AlraVex.getUnDeletedStockLocation(CType(cboxLocationList.SelectedItem, StockLocation).stockLocationID.Value)
            End If
            Return Nothing
        End Get
    End Property


    Private Sub handleObjectManagerEvent(addedOrChangedObject As BaseClassData) _
        Implements IModule.handleObjectManagerEvent
        ' Events before the first Loaded are skipped; Me_Loaded fills both lists itself.
        If isInit Then Exit Sub

        Select Case addedOrChangedObject.GetType
            ' Changes to locations, stock rotations or lot numbers can change which locations are
            ' listed, so the location list is reloaded.
            Case GetType(StockLocation), GetType(StockRotation), GetType(ArticleLotNumber)
                ' Clearing ItemsSource first makes the ComboBox drop its old items before the
                ' freshly loaded list is bound.
                cboxLocationList.ItemsSource = Nothing
                cboxLocationList.ItemsSource = AlraVex.getStockLocationList(False, False)

            Case GetType(Article)
                cboxArticleList.ItemsSource = Nothing
                cboxArticleList.ItemsSource = AlraVex.getArticleList(False)

        End Select
    End Sub

    Private Sub Me_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Hiding the icons and focusing the article box only happen on the first load; later loads
        ' keep the current state.
        If isInit Then
            Me.iconArticleWarning.Visibility = Visibility.Hidden
            Me.iconLocationInfo.Visibility = Visibility.Hidden
            cboxArticleList.Focus()
        End If

        ' Lists are loaded only when not yet bound, so returning to the tab keeps the current
        ' items and selections.
        If Not IsNothing(cboxArticleList) AndAlso IsNothing(cboxArticleList.ItemsSource) Then _
                                cboxArticleList.ItemsSource = AlraVex.getArticleList(False)
        If Not IsNothing(cboxLocationList) AndAlso IsNothing(cboxLocationList.ItemsSource) Then _
                            cboxLocationList.ItemsSource = AlraVex.getStockLocationList(False, False)

        ' The banner is shown on every load, so the user must choose locked or non-locked mode
        ' again each time the tab is shown.
        showBanner()

        isInit = False
    End Sub

    ''' <summary>
    ''' insert Article into database 
    ''' </summary>
    ''' <returns>true, falls erfolgreich (oder bereits enthalten) </returns>
    Private Function checkChosenArticle() As Boolean
        ' A selected list item with non-empty text counts as a known article without touching the
        ' database.
        If Not IsNothing(cboxArticleList.SelectedItem) AndAlso Not String.IsNullOrEmpty(cboxArticleList.Text) Then
            Return True
        ElseIf IsNothing(cboxArticleList.SelectedItem) AndAlso Not String.IsNullOrEmpty(cboxArticleList.Text) AndAlso
            Not cboxArticleList.Text.StartsWith("FS", System.StringComparison.CurrentCultureIgnoreCase) Then
            'Anlegen neuer Artikel bei bekannter Artikelbezeichnung:
            'nur, wenn keine FS-Zahl (nach Scan) ausgefüllt ist.
            'Sicherheitshalber prüfen, ob vielleicht doch vorhanden (wenn das Programm einige Zeit offen ist)
            If ObjectCreationManager.getListByFilter("ArticleNO = '" & cboxArticleList.Text.Replace("'", "''") & "'",
                GetType(Article), BrisaTecConfig.RootNameSpace).Cast(Of Article).ToList.Count > 0 Then
                LogManager.logInfoMessageBox("Dieser Artikel wurde erst vor kurzem der Datenbank hinzugefügt. Starten Sie das Programm neu, damit die Artikelliste aktualisiert wird.", "Info", True, True)
                ' If the number already exists in the database but not in the loaded list, the
                ' whole application is ended with exit code 0 after the message box.
                System.Environment.Exit(0)
            End If
            Dim ret As String = InputBox(My.Resources.ArticleDescription,
                                         My.Resources.ArticleDescription & " angeben")
            ' An empty answer from the InputBox (cancel or no input) creates nothing and the
            ' method returns False.
            If Not String.IsNullOrEmpty(ret) Then
                Dim newArticle As New Article(True) With {
                                            .articleNo = cboxArticleList.Text,
                                            .description = ret,
                                            .articleTypeToken = Article.TypeToken.V.ToString,
                                            .state = State.getState(State.DefaultStates.None, DBs.BrisaTecDB.TAB.Article)
                                        }
                ' Save returning more than 0 is taken as success; on failure the method falls
                ' through to False without a message here.
                If newArticle.Save > 0 Then
                    LogManager.logInfo("Artikel angelegt.", True)
                    Dim articlecollection As List(Of Article) = AlraVex.getArticleList(False)
                    ' The reloaded list may already hold the new article; it is added by hand only
                    ' when Contains does not find it, so it can be selected.
                    If Not articlecollection.Contains(newArticle) Then articlecollection.Add(newArticle)
                    cboxArticleList.ItemsSource = articlecollection
                    cboxArticleList.SelectedItem = newArticle
                    ' Returns True only if the ComboBox actually accepted the new article as its
                    ' selection.
                    If Not IsNothing(cboxArticleList.SelectedItem) Then
                        Return True ' => continue storing article
                    End If
                End If
            Else
                LogManager.logError(Nothing, "Keine Artikel-Bezeichnung angegeben", True, False)
            End If
        End If
        Return False
    End Function

    Private Function checkChosenStockLocation() As StockLocation
        'neuen Lagerort anlegen
        Dim stlStockLocation As StockLocation = Me.selectedStockLocationFromDB
        ' An existing location found by selectedStockLocationFromDB is returned as is; its stock
        ' is checked by the caller.
        If Not IsNothing(stlStockLocation) Then
            Return stlStockLocation
        ElseIf Not (String.IsNullOrEmpty(cboxLocationList.Text) OrElse
                    String.IsNullOrWhiteSpace(cboxLocationList.Text)) Then
            Dim newStockLocation As New StockLocation(True)
            ' The new location is put into edit mode with itself as the argument before its fields
            ' are set and it is saved.
            newStockLocation.BeginEdit(newStockLocation)

            newStockLocation.description = cboxLocationList.Text
            newStockLocation.state = State.getState(State.DefaultStates.None, "StockLocation")
            If newStockLocation.Save > 0 Then
                LogManager.logInfo("Lagerort " & newStockLocation.description & "  angelegt.", True)
                ' The list is reloaded with True as first argument here, unlike the False used
                ' elsewhere, and the new location is added by hand if Contains does not find it.
                Dim sLocCollection As List(Of StockLocation) = AlraVex.getStockLocationList(True, False)
                If Not sLocCollection.Contains(newStockLocation) Then sLocCollection.Add(newStockLocation)
                cboxLocationList.ItemsSource = sLocCollection
                cboxLocationList.SelectedItem = newStockLocation
                Return newStockLocation ' => continue storing article
            Else
                LogManager.logError(Nothing, "Lagerort konnte nicht angelegt werden.", True)
            End If

        End If
        Return Nothing
    End Function

    Private Sub showBanner()
        ' The banner covers the form and both mode buttons are unchecked, so no booking is
        ' possible until btnToggleModeButtons_Click runs.
        gridBannerBlocker.Visibility = Visibility.Visible
        txtBannerDeliveryText.Text = ""
        btnLocked.IsChecked = False
        btnNonLocked.IsChecked = False
    End Sub

    Private Sub btnToggleModeButtons_Click(sender As Object, e As RoutedEventArgs) Handles btnLocked.Click,
        btnNonLocked.Click
        ' The banner text becomes the delivery comment, and the locked flag follows btnLocked, so
        ' both carry into each booking until the banner is shown again.
        txtDeliveryComment.Text = txtBannerDeliveryText.Text
        chkPalletLocked.IsChecked = btnLocked.IsChecked
        gridBannerBlocker.Visibility = Visibility.Collapsed

        ' Non-locked mode shows the regular panels and the production-return reference; any other
        ' state shows the locked panel instead.
        If btnNonLocked.IsChecked Then
            spProductionReturnHeightRef.Visibility = Visibility.Visible
            spIncomingStockModeRegular.Visibility = Visibility.Visible
            spIncomingStockModeLocked.Visibility = Visibility.Collapsed
        Else
            spProductionReturnHeightRef.Visibility = Visibility.Collapsed
            spIncomingStockModeRegular.Visibility = Visibility.Collapsed
            spIncomingStockModeLocked.Visibility = Visibility.Visible
        End If

    End Sub

    Private Sub resetForm()
        ' Both lists are reloaded from the database so that locations just filled or articles just
        ' created show current data for the next booking.
        cboxArticleList.ItemsSource = AlraVex.getArticleList(False)
        cboxArticleList.SelectedItem = Nothing
        cboxArticleList.Text = ""
        ' Runs after clearing so the warning labels and icons disappear along with the text.
        validateArticleInput()

        cboxLocationList.ItemsSource = AlraVex.getStockLocationList(False, False)
        cboxLocationList.SelectedItem = Nothing
        cboxLocationList.Text = ""
        validateLocationInput()

        txtQuantity.Text = ""

        txtArticleLotNo.Text = ""
        txtExpirationDate.Text = ""
        txtExpirationDate.IsEnabled = True
        chkProductionReturn.IsChecked = False
        ' Comment and lock flag are taken again from the banner controls, not cleared, so
        ' consecutive bookings keep the chosen mode.
        txtDeliveryComment.Text = txtBannerDeliveryText.Text
        chkPalletLocked.IsChecked = btnLocked.IsChecked

        cboxArticleList.Focus()
    End Sub

    Private Sub saveArticle()
        ' checkChosenArticle may create a new article or end the application, so it runs before
        ' any other check.
        If checkChosenArticle() Then

            Dim articleOnStock As Article = cboxArticleList.SelectedItem

            If articleOnStock.isLotNumberArticle Then
                ' checkIsValidLotNumber returns a message for an invalid lot number and an empty
                ' string for a valid one; the message is shown as the warning.
                If ArticleLotNumber.checkIsValidLotNumber(txtArticleLotNo.Text) <> "" Then
                    LogManager.logWarning(ArticleLotNumber.checkIsValidLotNumber(txtArticleLotNo.Text), True)
                    txtArticleLotNo.Focus()
                    Exit Sub
                ElseIf Not String.IsNullOrEmpty(txtExpirationDate.Text) AndAlso
                    Not Me.expirationDateFromText.HasValue Then
                    LogManager.logWarning(txtExpirationDate.Text & " ist kein gültiges Datum.", True)
                    txtExpirationDate.Focus()
                    Exit Sub
                End If
            End If

            ' Creates the location if the typed name is unknown, so a new location gets saved
            ' before the booking itself is checked.
            Dim stlStockLocation As StockLocation = checkChosenStockLocation()
            If Not IsNothing(stlStockLocation) Then
                'For the moment, only empty stocklocations can be filled. That means having no stock and no
                'residue quantity. For this case, a single PAL's quantity is put as residue (quantity in the
                'StockLocation database object) or 0.
                If stlStockLocation.stock = 0 Then
                    ' Booking needs stock 0 and quantity 0; for example stock 0 and quantity 0
                    ' with quantity text 500 ends with stock 1, quantity 500 and a rotation with
                    ' amount 1 and quantity 500.
                    If stlStockLocation.quantity = 0 Then
                        'add quantity, default=0
                        If String.IsNullOrEmpty(txtQuantity.Text) Then txtQuantity.Text = "0"
                        ' The parsed value goes straight into the location's quantity; text that
                        ' does not parse reaches the warning further down.
                        If Decimal.TryParse(txtQuantity.Text, stlStockLocation.quantity) Then
                            stlStockLocation.BeginEdit(articleOnStock)
                            ' Stock is checked again after BeginEdit, and the edit is cancelled if
                            ' it is not 0, so nothing is booked onto a non-empty location.
                            If stlStockLocation.stock <> 0 Then
                                LogManager.logError(Nothing,
                                        "Kann nicht auf " & stlStockLocation.translatedDocumentName &
                                        " buchen, Menge ungleich 0 (" & stlStockLocation.stock & ")", True)
                                stlStockLocation.CancelEdit(articleOnStock)
                                Exit Sub
                            End If
                            stlStockLocation.article = cboxArticleList.SelectedItem
                            stlStockLocation.incomingDate = Date.Now
                            Try
                                ' The quantity is parsed again; a failure here cancels the edit
                                ' like the other error paths.
                                stlStockLocation.quantity = Decimal.Parse(txtQuantity.Text)
                            Catch ex As Exception
                                LogManager.logWarning("Stückzahl ist nicht numerisch.", True)
                                stlStockLocation.CancelEdit(articleOnStock)
                                Exit Sub
                            End Try
                            ' Raising stock from 0 to 1 records one pallet on the location.
                            stlStockLocation.stock += 1
                            stlStockLocation.productionReturn = chkProductionReturn.IsChecked.Value
                            stlStockLocation.palletLocked = chkPalletLocked.IsChecked.Value

                            Dim stockRotationEntry As New StockRotation
                            stockRotationEntry.BeginEdit(articleOnStock)
                            stockRotationEntry.article = articleOnStock
                            ' The production-return checkbox decides whether the rotation's state
                            ' is ProductionReturn or IncomingStock.
                            If chkProductionReturn.IsChecked.GetValueOrDefault() Then
                                stockRotationEntry.state = State.
                                    getStockRotationState(StockRotation.StockRotationTypes.ProductionReturn)
                            Else
                                stockRotationEntry.state = State.
                                    getStockRotationState(StockRotation.StockRotationTypes.IncomingStock)
                            End If
                            ' The rotation copies amount and quantity from the location after they
                            ' were set above, so both records carry the same figures.
                            stockRotationEntry.amount = stlStockLocation.stock
                            stockRotationEntry.quantity = stlStockLocation.quantity
                            stockRotationEntry.palletLocked = chkPalletLocked.IsChecked.Value
                            stockRotationEntry.comment = txtDeliveryComment.Text
                            ' The rotation points back to the location by table name and by object
                            ' reference.
                            stockRotationEntry.referencedTable = "StockLocation"
                            stockRotationEntry.referencedObject = stlStockLocation

                            If articleOnStock.isLotNumberArticle Then
                                Dim newLotNumber As New ArticleLotNumber

                                newLotNumber.BeginEdit(articleOnStock)
                                newLotNumber.article = stlStockLocation.article
                                ' The lot number is stored in upper case; a missing expiration
                                ' date becomes DateTime.MinValue.
                                newLotNumber.lotNumber = txtArticleLotNo.Text.ToUpper
                                newLotNumber.incomingStockRotation = stockRotationEntry
                                newLotNumber.expirationDate = If(Me.expirationDateFromText.HasValue,
                                                          Me.expirationDateFromText.Value,
                                                          DateTime.MinValue)
                                ' The same new lot number object is linked to both the location
                                ' and the rotation before they are saved together.
                                stlStockLocation.articleLotNumber = newLotNumber
                                stockRotationEntry.articleLotNumber = newLotNumber
                            End If

                            ' Rotation and location are passed together in one list to
                            ' SaveObjects; only when it returns True is the form reset for the
                            ' next pallet.
                            If BaseClassData.SaveObjects(New List(Of BaseClassData) From {stockRotationEntry,
                                                                            stlStockLocation}, False) Then

                                LogManager.logInfo(stlStockLocation.article.translatedDocumentName &
                                                   " nach " & stlStockLocation.description & " gebucht.", True)
                                Me.resetForm()

                            Else
                                ' On a failed save the location's edit is cancelled and the form
                                ' keeps its input for another try.
                                stlStockLocation.CancelEdit(articleOnStock)
                                Exit Sub
                            End If

                        Else
                            LogManager.logWarning("Stückzahl beinhaltet keine Zahl.", True)
                            Exit Sub
                        End If
                    Else
                        LogManager.logWarning("Lagerort Stückzahl bereits vorhanden (" & stlStockLocation.quantity & ").", True)
                    End If
                Else
                    LogManager.logWarning(My.Resources.StockLocationFull, True)
                    Exit Sub
                End If

            Else
                ' Blank location text and an unknown or deleted location name get different
                ' warnings; focus returns to the location box either way.
                If (String.IsNullOrEmpty(cboxLocationList.Text) OrElse String.IsNullOrWhiteSpace(cboxLocationList.Text)) Then
                    LogManager.logWarning("Lagerort fehlt.", True)
                Else
                    LogManager.logWarning("Lagerort '" & cboxLocationList.Text & "' unbekannt oder gelöscht.", True)
                End If
                cboxLocationList.Focus()
                Exit Sub
            End If
        Else
            ' Blank article text and an article that could not be chosen or created get different
            ' warnings.
            If (String.IsNullOrEmpty(cboxArticleList.Text) OrElse String.IsNullOrWhiteSpace(cboxArticleList.Text)) Then
                LogManager.logWarning("Artikel fehlt.", True)
            Else
                LogManager.logWarning("Artikel unbekannt.", True)
            End If
            cboxArticleList.Focus()
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' liefert Verfallsdatum zurück, falls als Zahl mit oder ohne Trennzeichen, oder mit Slash (06/2025)
    ''' </summary>
    ''' <returns></returns>
    Private ReadOnly Property expirationDateFromText As Date?
        Get
            Try
                Dim dt As Date
                ' Date.TryParse uses the culture set in the constructor; only text it rejects
                ' reaches the numeric formats below.
                If Date.TryParse(txtExpirationDate.Text, dt) Then
                    Return dt
                ElseIf Not IsNumeric(txtExpirationDate.Text) OrElse
                        (txtExpirationDate.Text.Length > 8 OrElse
                         txtExpirationDate.Text.Contains(".") OrElse
                         txtExpirationDate.Text.Contains(",")) Then
                    Return Nothing
                End If
                If IsNumeric(txtExpirationDate.Text) Then
                    Dim parsedDate As Date = Date.MinValue
                    ' Six digits mean MMYYYY with day 1, for example 062025 becomes 1 June 2025.
                    If txtExpirationDate.Text.Length = 6 Then
                        parsedDate = New Date(Integer.Parse(txtExpirationDate.Text.Substring(2, 4)),
                                            CInt(txtExpirationDate.Text.Substring(0, 2)), 1)
                    Else
                        ' Other lengths are read as DDMMYYYY, for example 31082025 becomes 31
                        ' August 2025; shorter or 7-digit input makes Substring throw, and the
                        ' empty Catch turns that into Nothing.
                        parsedDate = New Date(Integer.Parse(txtExpirationDate.Text.Substring(4, 4)),
                                            CInt(txtExpirationDate.Text.Substring(2, 2)),
                                            CInt(txtExpirationDate.Text.Substring(0, 2)))
                    End If
                    ' Only years from 2011 to 2999 are accepted; any other year returns Nothing.
                    If Not IsNothing(parsedDate) AndAlso parsedDate.Year > 2010 And parsedDate.Year < 3000 Then
                        Return parsedDate
                    End If
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property

#Region "combobox: lookup, layout and validations"
    Private Sub cboxLocationList_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) _
        Handles cboxLocationList.SelectionChanged
        validateLocationInput()
    End Sub

    Private Function validateArticleInput() As Boolean
        If isInit Then Return False
        Try
            ' True only when the selection is an Article; typed text without a selection shows the
            ' will-be-created warning and returns False.
            If Not IsNothing(cboxArticleList.SelectedItem) AndAlso TypeOf cboxArticleList.SelectedItem Is Article Then
                Me.lblArticleWarning.Content = ""
                Return True
            ElseIf String.IsNullOrEmpty(cboxArticleList.Text) Then
                Me.lblArticleWarning.Content = ""
            ElseIf Not String.IsNullOrEmpty(cboxArticleList.Text) Then
                Me.lblArticleWarning.Content = "Artikel nicht gefunden." & My.Resources.WillBeCreated & "."
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failure checking selected Article.")
        Finally
            ' Runs in Finally so the label visibility matches the text on every path, including
            ' errors.
            adaptInfoLabels()
        End Try
        Return False
    End Function

    Private Function validateLocationInput() As Boolean
        If isInit Then Return False
        Try
            Dim location As StockLocation = selectedStockLocationFromDB
            If Not IsNothing(location) Then
                ' An existing location counts as valid only when its stock is 0; otherwise the red
                ' full-location text is shown and False returned.
                If location.stock = 0 Then
                    Me.lblLocationInfo.Content = ""
                    Return True ' => allow to save stocklocation/stockrotation
                Else
                    Me.lblLocationInfo.Content = My.Resources.StockLocationFull
                    Me.lblLocationInfo.Foreground = Brushes.Red
                End If
            ElseIf String.IsNullOrEmpty(cboxLocationList.Text) Then
                Me.lblLocationInfo.Content = ""
            ElseIf Not String.IsNullOrEmpty(cboxLocationList.Text) Then
                ' Unknown non-empty text returns True because checkChosenStockLocation creates the
                ' location during saving; the orange text warns about that.
                Me.lblLocationInfo.Content =
                    "Lagerort nicht gefunden. " & My.Resources.WillBeCreated & "."
                Me.lblLocationInfo.Foreground = Brushes.DarkOrange
                Return True ' => allow to save unknown (new) lagerort
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failure checking selected Stock Location.")
        Finally
            adaptInfoLabels()
        End Try
        Return False
    End Function

    Private Sub adaptInfoLabels()
        ' Each label and its icon are shown only while the label has content, so clearing the
        ' content in the validation methods hides both.
        If String.IsNullOrEmpty(lblLocationInfo.Content) Then
            lblLocationInfo.Visibility = Visibility.Hidden
            iconLocationInfo.Visibility = Visibility.Hidden
        Else
            lblLocationInfo.Visibility = Visibility.Visible
            iconLocationInfo.Visibility = Visibility.Visible
        End If
        lblArticleWarning.Visibility = If(String.IsNullOrEmpty(lblArticleWarning.Content), Visibility.Hidden,
                                          Visibility.Visible)
        iconArticleWarning.Visibility = If(String.IsNullOrEmpty(lblArticleWarning.Content), Visibility.Hidden,
                                          Visibility.Visible)
    End Sub

    Private Sub cboxArticleList_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) _
        Handles cboxArticleList.SelectionChanged
        validateArticleInput()
    End Sub
#End Region

    Public Sub triggerActualizeData() Implements IModule.triggerActualizeData
        ' Only the article list is reloaded here, with True as argument; the location list keeps
        ' its items.
        Me.cboxArticleList.ItemsSource = AlraVex.getArticleList(True)
        LogManager.logInfo("Modul Lager: Daten aktualisert.", True)
    End Sub

#Region "key-navigation and entry validations for combo-fields"
    Private Sub cboxArticleList_KeyUp(sender As Object, e As Input.KeyEventArgs) _
            Handles cboxArticleList.KeyUp
        ' Enter moves on only after a valid article; the lot number box is next when visible, else
        ' the location box.
        If validateArticleInput() AndAlso e.Key = Input.Key.Enter Then
            If txtArticleLotNo.IsVisible Then
                txtArticleLotNo.Focus()
            Else
                cboxLocationList.Focus()
            End If
        End If

    End Sub

    Private Sub txtArticleLotNo_KeyDown(sender As Object, e As Input.KeyEventArgs)
        ' Enter with a typed lot number removes spaces, converts to upper case and moves on to the
        ' expiration date when that box is visible.
        If e.Key = Input.Key.Enter AndAlso Not String.IsNullOrEmpty(txtArticleLotNo.Text) AndAlso
                txtExpirationDate.IsVisible Then
            txtArticleLotNo.Text = txtArticleLotNo.Text.Replace(" ", "").ToUpper
            txtExpirationDate.Focus()
        End If
    End Sub

    Private Sub txtExpirationDate_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Input.Key.Enter Then
            ' An empty date is allowed; a date expirationDateFromText rejects keeps focus here and
            ' shows a warning.
            If String.IsNullOrEmpty(txtExpirationDate.Text) OrElse Me.expirationDateFromText.HasValue Then
                cboxLocationList.Focus()
            Else
                LogManager.logWarning("Verfallsdatum nicht gültig.", True)
            End If
        End If
    End Sub

    Private Sub setCboxLocationCursorAtEnd()
        'set cursor of PART_EditableTextBox in cboxLocationList to end
        Dim tbCboxLocationListText As TextBox = cboxLocationList.Template.FindName("PART_EditableTextBox",
                                                                                   cboxLocationList)
        ' Selecting zero characters at the text length puts the caret after the last character.
        If Not IsNothing(tbCboxLocationListText) Then tbCboxLocationListText.Select(tbCboxLocationListText.Text.Length,
                                                                                    0)
    End Sub

    Private Sub cboxLocationList_KeyUp(sender As Object, e As Input.KeyEventArgs) _
        Handles cboxLocationList.KeyUp
        If isInit Then Exit Sub
        Try
            'autoset selectedItem
            Dim exactMatchCollection As List(Of StockLocation) =
                    cboxLocationList.Items.Cast(Of StockLocation).ToList.FindAll(
                    Function(x As StockLocation) x.description.ToLower = cboxLocationList.Text.ToLower
                )
            ' Only a single exact match is selected; with none or several, a current selection is
            ' cleared below.
            If exactMatchCollection.Count = 1 Then
                cboxLocationList.SelectedItem = exactMatchCollection.First
                'autoset cursor to end after selecteditem could have changed the cursors pos.
                setCboxLocationCursorAtEnd()
            ElseIf Not IsNothing(cboxLocationList.SelectedItem) Then
                'remove selecteditem if textvalue is changed
                Me.prevtext = cboxLocationList.Text
                cboxLocationList.SelectedItem = Nothing
                cboxLocationList.Text = Me.prevtext
                setCboxLocationCursorAtEnd()
            End If
            ' Enter moves to the quantity only when validateLocationInput accepts the location,
            ' either empty or new; any exception in this handler is swallowed.
            If (validateLocationInput() AndAlso e.Key = Input.Key.Enter) Then _
                txtQuantity.Focus()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub txtQuantity_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Input.Key.Enter Then
            ' An empty quantity becomes 0, so Enter on an empty box moves on to the save button;
            ' non-numeric text keeps focus here.
            If String.IsNullOrEmpty(txtQuantity.Text) Then txtQuantity.Text = "0"
            If String.IsNullOrEmpty(txtQuantity.Text) OrElse IsNumeric(txtQuantity.Text) Then _
                                    Me.btnSave.Focus()
        End If
    End Sub

#End Region

#Region "barcode decoding"
    Private Sub txtArticleLotNo_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) _
        Handles txtArticleLotNo.PreviewKeyDown
        Try
            ' Any key in the lot number box re-enables and clears the expiration date, so a date
            ' taken from an earlier scan is dropped once the lot number changes.
            txtExpirationDate.IsEnabled = True
            txtExpirationDate.Text = ""
            ' Enter after 20 or more characters is treated as a scanner read and decoded instead
            ' of typed input.
            If (e.Key = Input.Key.Enter) AndAlso txtArticleLotNo.Text.Length >= 20 Then
                txtExpirationDate.IsEnabled = True
                'indicates scanner
                'analyse 2d datamatrix code to parse desired informations for storing:
                'Chargennummer (JC.V)	93-4-0614193j.CV 23.08.2024
                'MHD (5DBC:2025-08-31:PLD)
                Dim expDate As String = BarcodeHelper.parseExpirationDateFromBarcode(txtArticleLotNo.Text)
                If Not (String.IsNullOrEmpty(expDate)) Then
                    txtExpirationDate.Text = expDate
                    ' A date taken from the barcode locks the date box so it cannot be edited by
                    ' hand.
                    txtExpirationDate.IsEnabled = False
                End If
                Dim articlelotno As String = BarcodeHelper.parseArticleLotNoFromBarcode(txtArticleLotNo.Text)
                ' If no lot number can be parsed from the barcode, the scanned text is kept, with
                ' spaces removed below.
                If Not (String.IsNullOrEmpty(articlelotno)) Then
                    txtArticleLotNo.Text = articlelotno
                End If
                'make sure that spaces are removed from the article-lot-no
                txtArticleLotNo.Text = txtArticleLotNo.Text.Replace(" ", "")
                cboxLocationList.Focus()
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error reading barcode " & txtArticleLotNo.Text, True)
        End Try
    End Sub

    Private Sub cboxArticleList_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
        ' Enter after 8 or more characters is treated as a scanner read of an article or data
        ' matrix code.
        If cboxArticleList.Text.Length >= 8 AndAlso (e.Key = Input.Key.Enter) Then
            ' indicates usage of scanner
            'anaylse barcode to parse articleNo: from either article-barcode or a datamatrix-code: 
            'Produktnummer (1V)	Bestellnummer der Lieferanten(z.b. AP5577 PAL= 500 : S / 2)
            'insert number of quantityperpallet, scanned from Datamatrixcode after "PAL="!, into quantity, 
            'if applicable.
            Dim artNo As String = BarcodeHelper.parseArticleNoBarcode(cboxArticleList.Text)
            ' The text is replaced only when parsing found an article number that differs from it.
            If Not (String.IsNullOrEmpty(artNo)) AndAlso Not (cboxArticleList.Text = artNo) Then
                cboxArticleList.Text = artNo
            End If
            ' checkChosenArticle may create an unknown article or end the application, just as
            ' during saving.
            If checkChosenArticle() Then
                Dim qu As Integer = 0 'Standard Stückzahl treten nach artikelangabe vorausgefüllt auf.
                If Not IsNothing(cboxArticleList.SelectedItem) AndAlso TypeOf cboxArticleList.SelectedItem Is Article Then
                    ' Spaces are removed before the search, so PAL= 500 and PAL=500 are read the
                    ' same way.
                    Dim art_desc As String = CType(cboxArticleList.SelectedItem, Article).description.Replace(" ", "")
                    'Stückzahl = PAL=[n]:  search for "PAL=" and get substring up to non-numeric: 
                    If art_desc.Contains("PAL=") Then
                        Try
                            Dim pal_desc As String = art_desc.Substring(art_desc.IndexOf("PAL=") + 4)
                            ' Colons and equals signs after PAL= are removed, so AP5577 PAL= 500 :
                            ' S / 2 becomes 500S/2 and the digits end at index 3, giving 500.
                            pal_desc = pal_desc.Replace(":", "").Replace("=", "")
                            Dim nonNumericSign As Integer = 0
                            ' If all characters are digits the loop ends with nonNumericSign equal
                            ' to the length, so the whole string is parsed.
                            For nonNumericSign = 0 To pal_desc.Length - 1
                                If Not IsNumeric(pal_desc.Chars(nonNumericSign)) Then
                                    Exit For
                                End If
                            Next
                            ' A non-digit right after PAL= leaves nonNumericSign at 0, so no
                            ' quantity is taken and qu stays 0.
                            If pal_desc.Length >= nonNumericSign AndAlso nonNumericSign - 1 >= 0 Then
                                qu = Integer.Parse(pal_desc.Substring(0, nonNumericSign))
                            End If
                        Catch ex As Exception
                            LogManager.logError(ex,
                                                "Konnte Stückzahl nicht aus der PAL=...; Bezeichnung ermitteln.",
                                                True)
                        End Try
                    End If
                End If
                ' A quantity of 0 leaves the box empty instead of writing 0.
                txtQuantity.Text = If(qu > 0, qu, "")
                ' Marking the key handled keeps the ComboBox KeyDown handlers from processing this
                ' Enter as well.
                e.Handled = True
            End If

        End If
    End Sub

    Private Sub cboxLocationList_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
        ' Enter after 4 or more characters is treated as a scanned location barcode.
        If cboxLocationList.Text.Length >= 4 AndAlso (e.Key = Input.Key.Enter) Then
            'handles stocklocation-barcode, encoded to tell shelf no and level
            Dim shelf As String = BarcodeHelper.parseStockLocationBarcode(cboxLocationList.Text)
            ' The text is replaced only when the parser returns a different, non-empty value.
            If Not (String.IsNullOrEmpty(shelf)) AndAlso Not (cboxLocationList.Text = shelf) Then
                cboxLocationList.Text = shelf
            End If
            ' Validation runs right away so the found, full or will-be-created label matches the
            ' decoded text.
            validateLocationInput()
            e.Handled = True
        End If
    End Sub
#End Region

End Class
