' A WPF user control that lists the inventory's articles in a grid, lets the user narrow the list
' by search text, article type and three check boxes, and exports stock to a semicolon-separated
' file on the desktop. Article data always comes from AlraVex.getArticleList. Nearly every path
' ends in validateArticleInput, which rebuilds the grid's ItemsSource from a fresh list whenever a
' filter control changes, the control loads, data is refreshed or frmMain raises DataChangedEvent.
' The isInit flag keeps filtering and event refreshes off until the first Loaded pass is done.
' Loaded and Unloaded attach and detach the DataChangedEvent handler, and that handler allows at
' most one refresh every 3 seconds.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports BrisaTec.Configs

Public Class UCTabInventoryList
    Implements IModule

    ''' <summary>
    ''' Yields the grid's selected row only when it is an Article, and Nothing otherwise, so a
    ''' caller can test for Nothing instead of casting.
    ''' </summary>
    Private ReadOnly Property selArticle As Article
        Get
            If Not IsNothing(dgArticleList) AndAlso Not IsNothing(dgArticleList.SelectedItem) AndAlso TypeOf dgArticleList.SelectedItem Is Article Then
                Return dgArticleList.SelectedItem
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Sets the thread's culture and UI culture from the configured language code before
    ''' InitializeComponent, so formatting and resources loaded afterwards on this thread use that
    ''' language.
    ''' </summary>
    Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(BrisaTecConfig.LanguageCode)
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(BrisaTecConfig.LanguageCode)
        InitializeComponent()

        ' Fügen Sie nach dem InitializeComponent()-Aufruf Initialisierungen hinzu.
        If Not IsNothing(Me.dgArticleList) Then
            ' Fills the grid right away. Loaded fills it again only if it is still empty, and then
            ' reloads it with True anyway.
            Me.dgArticleList.ItemsSource = AlraVex.getArticleList(False)
            Me.txtArticleSearch.Focus()
        End If
        ' The constructor subscribes here, and Loaded removes and re-adds the same handler, so the
        ' two together leave exactly one subscription.
        AddHandler frmMain.DataChangedEvent, AddressOf handleObjectManagerEvent
    End Sub


    ''' <summary>
    ''' Runs on each load. It applies the font size, shows both thresholds in the labels and fills
    ''' the type list on the first pass only. It then clears isInit, reloads the articles and
    ''' applies the current filters.
    ''' </summary>
    Private Sub UCInventoryList_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.FontSize = BrisaTecConfig.ResultingFontSize
        If Not IsNothing(dgArticleList) AndAlso IsNothing(dgArticleList.ItemsSource) Then
            dgArticleList.ItemsSource = AlraVex.getArticleList(False)
        End If
        Me.txtArticleSearch.Focus()

        ' The thresholds are read on every load, so changed options appear the next time the
        ' control is loaded.
        Me.lblExpiringArticles.Content = "Verfällt in  " & SystemOptionsManager.ExpirationDateThreshold & " Tagen"
        Me.lblTooLongInStock.Content = SystemOptionsManager.IncomingDateThreshold & " Tage im Lager"

        ' The combo box gets the translated type names, which are the dictionary values. The keys
        ' are only used to build the dictionary. validateArticleInput maps a selected display name
        ' back to its token with Article.getTypeToken.
        If Me.isInit AndAlso Me.cboxArticleTypes.Items.Count = 0 Then
            Dim dictType As New Dictionary(Of String, String)
            For Each articleType As Article.TypeToken In [Enum].GetValues(GetType(Article.TypeToken))
                dictType.Add(articleType.ToString, Article.articleTypeTranslated(articleType.ToString))
            Next
            Me.cboxArticleTypes.ItemsSource = dictType.Values
            Me.cboxArticleTypes.SelectedItem = Nothing
        End If
        ' Before this line, validateArticleInput and handleObjectManagerEvent do nothing. From
        ' here on they act.
        Me.isInit = False

        ' Assigning the full list and then calling validateArticleInput means the grid shows the
        ' filtered view, not the raw list.
        Me.dgArticleList.ItemsSource = AlraVex.getArticleList(True)
        Me.validateArticleInput()
        RemoveHandler frmMain.DataChangedEvent, AddressOf handleObjectManagerEvent
        AddHandler frmMain.DataChangedEvent, AddressOf handleObjectManagerEvent
    End Sub

    ''' <summary>
    ''' Detaching on unload stops a hidden control from refreshing. The next Loaded attaches the
    ''' handler again.
    ''' </summary>
    Private Sub UCInventoryList_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler frmMain.DataChangedEvent, AddressOf handleObjectManagerEvent
    End Sub

    ''' <summary>
    ''' Starts True and is cleared only at the end of the first Loaded pass.
    ''' </summary>
    Private isInit As Boolean = True
    ''' <summary>
    ''' Starts far in the past, so the first data-change event always passes the 3 second check.
    ''' </summary>
    Private lastChanged As DateTime = New DateTime(1900, 1, 1)

    ''' <summary>
    ''' Ignores the changed object and reloads the whole list, then refilters. Example: events at 0
    ''' s, 2 s and 4 s lead to a refresh, a skip and a refresh. A skipped event is not replayed, so
    ''' its change shows only on a later refresh.
    ''' </summary>
    Private Sub handleObjectManagerEvent(ByVal addedOrChangedObject As BaseClassData) Implements IModule.handleObjectManagerEvent
        If Not isInit Then
            If lastChanged < Date.Now.AddSeconds(-3) Then
                lastChanged = DateTime.Now
                Me.dgArticleList.ItemsSource = AlraVex.getArticleList(False)
                Me.validateArticleInput()
            Else
                logDebug("Skipping refresh because last refresh happened less than 3 seconds ago.")
            End If
        End If
    End Sub

    Private Sub cboxArticleList_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Uses the same rule as validateArticleInput: the text has at least 8 characters or
        ' contains an asterisk.
        If Me.txtArticleSearch.Text.Length >= 8 OrElse Me.txtArticleSearch.Text.Contains("*") Then
            If e.Key = Key.Return Then
                ' On Return, the text is replaced by the article number parsed from the barcode.
                ' This happens only when the parser returns a non-empty value that differs from
                ' the text. Marking the event handled stops the Return key from routing further.
                Dim parsedArticleNo As String = BarcodeHelper.parseArticleNoBarcode(Me.txtArticleSearch.Text)
                If Not String.IsNullOrEmpty(parsedArticleNo) Then
                    If Me.txtArticleSearch.Text <> parsedArticleNo Then
                        Me.txtArticleSearch.Text = parsedArticleNo
                    End If
                End If
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each reset may fire its own Checked, Unchecked or SelectionChanged handler, and those
    ''' refilter. The final call makes sure the filter runs once with everything cleared, even when
    ''' no control actually changed state.
    ''' </summary>
    Private Sub clearFilter()
        Me.chkStockAvailable.IsChecked = False
        Me.chkExpiringArticles.IsChecked = False
        Me.chkTooLongInStock.IsChecked = False
        Me.txtArticleSearch.Text = ""
        Me.cboxArticleTypes.SelectedItem = Nothing
        Me.validateArticleInput()
    End Sub

    ''' <summary>
    ''' Asks whether to export only articles with available stock (Yes) or all articles (No). Cancel
    ''' returns False without writing. Both choices first call triggerActualizeData, which reloads
    ''' the data and refilters the grid. The chosen articles are then limited to lot-number articles
    ''' or to the others, according to the argument.
    ''' </summary>
    Public Function exportInventoryListToCSV(onlyLotnumberArticles As Boolean) As Boolean
        Dim csvRows As New List(Of String)
        ' The name holds the date plus the current Ticks, for example
        ' Bestandsliste-Artikel-<yyyy-MM-dd>-<ticks>.csv. Each call therefore gets its own name,
        ' and the overwrite prompt below seldom appears.
        Dim csvFileName As String = "Bestandsliste" & "-" &
                                    If(onlyLotnumberArticles, "Chargenartikel-", "Artikel-") &
                                    Date.Today.ToString("yyyy-MM-dd") & "-" & DateTime.Now.Ticks & ".csv"
        Try
            Dim msgResult = MsgBox("Sollen nur die vorhanden " & If(onlyLotnumberArticles, "Chargenartikel", "Artikel") & " exportiert werden?",
                                   MsgBoxStyle.YesNoCancel, "Nur vorhandene Artikel exportieren")
            Dim selectedArticles As List(Of Article)
            Dim strLocationDescriptions As String = ""
            Select Case msgResult
                Case MsgBoxResult.Yes
                    triggerActualizeData()
                    selectedArticles = AlraVex.getArticleList.FindAll(Function(x) x.stockAvailable).ToList
                Case MsgBoxResult.No
                    triggerActualizeData()
                    selectedArticles = AlraVex.getArticleList
                Case Else
                    Return False
            End Select

            logDebug("Found " & selectedArticles.Count & " articles.")
            ' Keeps articles whose flag equals the argument. True keeps lot-number articles, False
            ' keeps the rest.
            selectedArticles = selectedArticles.FindAll(Function(x) x.isLotNumberArticle = onlyLotnumberArticles)
            logDebug("Found " & selectedArticles.Count & " articles that are " & If(onlyLotnumberArticles, "", "not") & " Lotnumber articles.")

            ' Lot export has seven columns, with one row per stock location that carries a lot.
            ' The plain export has five columns, with all locations in the last one.
            If onlyLotnumberArticles Then
                csvRows.Add("Artikel-Nr.;Lagermenge;Stückzahl;Artikel-Bezeichnung;Lagerort;Chargennr.;Verfallsdatum")
            Else
                csvRows.Add("Artikel-Nr.;Lagermenge;Stückzahl;Artikel-Bezeichnung;Lagerort(e)")
            End If

            For Each currentArticle In selectedArticles
                Try
                    If onlyLotnumberArticles Then
                        ' A lot-number article with no locations still gets a row. The ";;;" adds
                        ' the three empty trailing fields that make up seven columns.
                        If currentArticle.stockLocationList.Count > 0 Then
                            For Each stockLocation In currentArticle.stockLocationList
                                ' Locations without a lot are skipped with a debug message. An
                                ' article whose locations all lack lots therefore adds no row.
                                If Not IsNothing(stockLocation.articleLotNumber) Then
                                    ' Semicolons in descriptions become commas so they cannot
                                    ' shift the columns. A missing location description is written
                                    ' as empty.
                                    csvRows.Add(currentArticle.articleNo & ";" & stockLocation.stock & ";" & stockLocation.quantity & ";" & currentArticle.description.Replace(";", ",") & ";" & If(stockLocation.description, "").Replace(";", ",") & ";" & stockLocation.articleLotNumber.lotNumber & ";" & DateToStringConverter.convertDateToString(stockLocation.articleLotNumber.expirationDate))
                                Else
                                    logDebug("Should not happen: " & currentArticle.articleNo & " is lotnumber article but location does not have an articlelotnumber assigned.")
                                End If
                            Next
                        Else
                            csvRows.Add(currentArticle.articleNo & ";" & currentArticle.stock & ";" & currentArticle.totalQuantity & ";" & currentArticle.description.Replace(";", ",") & ";;;")
                        End If
                    Else
                        ' Joins every location description with ", " into one field. Semicolons
                        ' are replaced after joining.
                        strLocationDescriptions = String.Join(", ", currentArticle.stockLocationList.Select(Function(x) x.description)).Replace(";", ",")
                        csvRows.Add(currentArticle.articleNo & ";" & currentArticle.stock & ";" & currentArticle.totalQuantity & ";" & currentArticle.description.Replace(";", ",") & ";" & strLocationDescriptions)
                    End If
                Catch ex As Exception
                    strLocationDescriptions = ""
                    csvRows.Add(currentArticle.articleNo & ";" & currentArticle.stock & ";" & currentArticle.totalQuantity & ";" & currentArticle.description.Replace(";", ",") & ";" & strLocationDescriptions)
                End Try
            Next

            ' Desktop-Pfad holen
            Dim desktopPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            ' Appends a backslash so the file name can be concatenated directly.
            If Not desktopPath.EndsWith("\") Then
                desktopPath += "\"
            End If

            ' Kompletter Pfad zur CSV-Datei zusammensetzen
            Dim csvFilePath As String = desktopPath & csvFileName

            ' Sicherstellen, dass der Desktop-Pfad abgerufen wurde
            If String.IsNullOrEmpty(desktopPath) Then
                Throw New Exception("Desktop-Dateipfad nicht gefunden")
            End If

            logDebug("trying writing to file " & csvFilePath)

            ' Prüfen, ob die Datei bereits existiert
            If My.Computer.FileSystem.FileExists(csvFilePath) Then
                Dim result = MsgBox("Datei existiert bereits, überschreiben?", MsgBoxStyle.OkCancel, "Datei existiert bereits")
                If result = MsgBoxResult.Ok Then
                    ' Datei löschen
                    My.Computer.FileSystem.DeleteFile(csvFilePath)
                Else
                    ' Benutzer hat sich gegen Überschreiben entschieden, Operation abbrechen
                    Return False
                End If
            End If

            ' Neue CSV-Datei erstellen und Daten schreiben
            Dim myWriter As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(csvFilePath, False)
            ' Rows are joined with line breaks, so the file has no line break after the last row.
            ' False opens the file for overwriting, not appending.
            myWriter.Write(String.Join(Environment.NewLine, csvRows))
            myWriter.Close()

            ' Subtracts one so the header row is not counted.
            logDebug("Written " & (csvRows.Count - 1) & " lines  to file " & csvFilePath)

            Dim msgResultOpenFile = MsgBox("Datei erstellt: " & " " & Environment.NewLine & csvFilePath & Environment.NewLine & "Jetzt öffnen?",
                                   MsgBoxStyle.OkCancel, "Datei erstellt")
            If msgResultOpenFile = MsgBoxResult.Ok Then
                ' UseShellExecute opens the file with the application the shell links to .csv, and
                ' passes "/SILENT" as its argument.
                System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo With {
                  .FileName = csvFilePath,
                  .UseShellExecute = True,
                  .Arguments = "/SILENT"
                })
            End If

            ' True is returned only after the file has been written. Any exception above is logged
            ' and leads to False.
            Return True
        Catch ex As Exception
            logError(ex, "Bestandsliste in Datei " & csvFileName & " speichern fehlgeschlagen.")
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Rebuilds the grid from a fresh article list and returns False on every path. Without force,
    ''' it filters only when the search text is empty, contains "*" or has at least 8 characters.
    ''' For example, "12345" leaves the grid unchanged, while "12345678" or "12*" filters it.
    ''' </summary>
    Private Function validateArticleInput(Optional force As Boolean = False) As Boolean
        If isInit Then
            Return False
        End If
        Try
            If force OrElse Me.txtArticleSearch.Text.Length >= 8 OrElse Me.txtArticleSearch.Text.Contains("*") OrElse Me.txtArticleSearch.Text.Length = 0 Then
                'put articletypes filter and articlesearchbox together:
                Dim containsWildcard = Me.txtArticleSearch.Text.Contains("*")
                ' Apostrophes, semicolons and asterisks are removed and the text is lowercased. An
                ' asterisk anywhere only switches on description matching. Example: "*schr"
                ' matches "schr" in the article number or the description. "ABC12345" matches
                ' "abc12345" only inside article numbers. Both are substring matches.
                Dim articleFilterText = Me.txtArticleSearch.Text.Replace("'", "").Replace(";", "").ToLower.Replace("*", "").ToLower
                Dim currentDisplayItems As List(Of Article)
                'First Search and filter texts:
                If Not IsNothing(Me.cboxArticleTypes.SelectedItem) AndAlso TypeOf Me.cboxArticleTypes.SelectedItem Is String AndAlso Not String.IsNullOrEmpty(Me.cboxArticleTypes.SelectedItem) Then
                    Dim tokenToFilter As String = Article.getTypeToken(Me.cboxArticleTypes.SelectedItem)
                    If Not String.IsNullOrEmpty(articleFilterText) AndAlso containsWildcard Then
                        currentDisplayItems = AlraVex.getArticleList(False).FindAll(Function(x) (x.articleNo.ToLower.Contains(articleFilterText) OrElse x.description.ToLower.Contains(articleFilterText)) AndAlso x.articleTypeToken = tokenToFilter)
                    ElseIf Not String.IsNullOrEmpty(articleFilterText) AndAlso Not containsWildcard Then
                        currentDisplayItems = AlraVex.getArticleList(False).FindAll(Function(x) x.articleNo.ToLower.Contains(articleFilterText) AndAlso x.articleTypeToken = tokenToFilter)
                    Else
                        currentDisplayItems = AlraVex.getArticleList(False).FindAll(Function(x) x.articleTypeToken = tokenToFilter)
                    End If
                Else
                    If Not String.IsNullOrEmpty(articleFilterText) AndAlso containsWildcard Then
                        currentDisplayItems = AlraVex.getArticleList(False).FindAll(Function(x) x.articleNo.ToLower.Contains(articleFilterText) OrElse x.description.ToLower.Contains(articleFilterText))
                    ElseIf Not String.IsNullOrEmpty(articleFilterText) AndAlso Not containsWildcard Then
                        currentDisplayItems = AlraVex.getArticleList(False).FindAll(Function(x) x.articleNo.ToLower.Contains(articleFilterText))
                    Else
                        currentDisplayItems = AlraVex.getArticleList(False)
                    End If
                End If
                ' The check box filters run one after another, and each narrows the result of the
                ' one before.
                If Me.chkStockAvailable.IsChecked Then
                    currentDisplayItems = currentDisplayItems.FindAll(Function(x) x.stockAvailable)
                End If
                If Me.chkExpiringArticles.IsChecked Then
                    ' An article counts as expiring when it is a lot-number article and some
                    ' location's lot expires before today plus the threshold. Already expired lots
                    ' count too. Lots with a year of 2000 or earlier never count. Example with a
                    ' threshold of 30: a lot due in 10 days matches, one due in 40 days does not.
                    currentDisplayItems = currentDisplayItems.FindAll(Function(x) x.isLotNumberArticle AndAlso x.stockLocationList.Count > 0 AndAlso x.stockLocationList.Any(Function(stockL)
                                                                                                                                                                          If Not IsNothing(stockL.articleLotNumber) Then
                                                                                                                                                                              If stockL.articleLotNumber.expirationDate.Year > 2000 Then
                                                                                                                                                                                  Return stockL.articleLotNumber.expirationDate < Date.Today.AddDays(SystemOptionsManager.ExpirationDateThreshold)
                                                                                                                                                                              End If
                                                                                                                                                                          End If
                                                                                                                                                                          Return False
                                                                                                                                                                      End Function))
                    logDebug("Found " & currentDisplayItems.Count & " articles that expire in less than " & SystemOptionsManager.ExpirationDateThreshold & " days.")
                End If
                ' Three separate criteria are applied to the list that was current before this
                ' step, and their hits are concatenated. An article that meets several criteria
                ' appears several times until Distinct removes the repeats.
                If Me.chkTooLongInStock.IsChecked Then
                    Dim currentDisplayItems2 = currentDisplayItems
                    currentDisplayItems = New List(Of Article)

                    Dim tmpDisplayItems As List(Of Article) = currentDisplayItems2.FindAll(Function(x) x.stockLocationList.Count > 0 AndAlso x.stockLocationList.Any(Function(stockL)
                                                                                                                                                                          ' Matches when any location's incoming date is more
                                                                                                                                                                          ' than the threshold in days before today. With a
                                                                                                                                                                          ' threshold of 30, stock received 31 days ago
                                                                                                                                                                          ' matches.
                                                                                                                                                                          Return stockL.incomingDate < Date.Today.AddDays(-SystemOptionsManager.IncomingDateThreshold)
                                                                                                                                                                      End Function))
                    logDebug("Found " & tmpDisplayItems.Count & " articles with IncomingDate older than " & SystemOptionsManager.IncomingDateThreshold & " days.")
                    currentDisplayItems.AddRange(tmpDisplayItems)

                    'selects all article with datevalue less than value of 30 days in the past
                    'means articles obtained before the 1st of the month of the SystemOptionDays in the past
                    '(if daysAdjustment = 29, take value 1 from 2023-02-28 (28.2.2023), that means also article obtained up to 1.1.2023
                    Dim daysAdjustment = Date.Today.DayOfYear - SystemOptionsManager.IncomingDateThreshold
                    ' Example: on day 100 of the year with a threshold of 30, daysAdjustment is
                    ' 70, so lots whose lotNumberValue is below 70 match. When the day of the year
                    ' is at most the threshold plus one, this criterion is skipped.
                    If daysAdjustment > 1 Then
                        Dim tmpDisplayItems2 As List(Of Article) = currentDisplayItems2.FindAll(Function(x) x.isLotNumberArticle AndAlso x.stockLocationList.Count > 0 AndAlso x.stockLocationList.Any(Function(stockL)
                                                                                                                                                                                                        If Not IsNothing(stockL.articleLotNumber) AndAlso stockL.articleLotNumber.lotNumberValue.HasValue Then
                                                                                                                                                                                                            Return stockL.articleLotNumber.lotNumberValue < daysAdjustment
                                                                                                                                                                                                        End If
                                                                                                                                                                                                        Return False
                                                                                                                                                                                                    End Function))
                        logDebug("Found " & tmpDisplayItems2.Count & " articles with ArticleLotNumber value <  " & daysAdjustment)
                        currentDisplayItems.AddRange(tmpDisplayItems2)
                    End If

                    ' Runs only with at least two year codes. A lot matches when its letter index
                    ' is below the last index. With three codes, indices 0 and 1 match and 2 does
                    ' not.
                    If SystemOptionsManager.LotNumberYearCodeArray.Length > 1 Then
                        'also select articles which have an articleLotNumber with lettercode older than the current user defined latest
                        Dim tmpDisplayItems3 As List(Of Article) = currentDisplayItems2.FindAll(Function(x) x.isLotNumberArticle AndAlso x.stockLocationList.Count > 0 AndAlso x.stockLocationList.Any(Function(stockL)
                                                                                                                                                                                                        If Not IsNothing(stockL.articleLotNumber) Then
                                                                                                                                                                                                            If stockL.articleLotNumber.yearLotLetterIndex.HasValue Then
                                                                                                                                                                                                                Return stockL.articleLotNumber.yearLotLetterIndex < (SystemOptionsManager.LotNumberYearCodeArray.Length - 1)
                                                                                                                                                                                                            End If
                                                                                                                                                                                                        End If
                                                                                                                                                                                                        Return False
                                                                                                                                                                                                    End Function))
                        ' The list of lot numbers is built only for the debug message below and
                        ' does not affect the result. A lot number appears once for each matching
                        ' location.
                        Dim _strLotNumbers = ""
                        For Each lotArticle As Article In tmpDisplayItems3
                            For Each stockL In lotArticle.stockLocationList
                                If Not IsNothing(stockL.articleLotNumber) Then
                                    If stockL.articleLotNumber.yearLotLetterIndex.HasValue Then
                                        If stockL.articleLotNumber.yearLotLetterIndex < (SystemOptionsManager.LotNumberYearCodeArray.Length - 1) Then
                                            _strLotNumbers += stockL.articleLotNumber.lotNumber & ", "
                                        End If
                                    End If
                                End If
                            Next
                        Next
                        logDebug("Found " & tmpDisplayItems3.Count & " articles with Article LotNumber Letters that are not the currentletter (" & SystemOptionsManager.LotNumberYearCodeArray.Last & "): " & _strLotNumbers)
                        currentDisplayItems.AddRange(tmpDisplayItems3)
                    End If

                End If
                ' Removes the duplicates left by the too-long-in-stock union, then replaces the
                ' grid's source with the new list.
                Me.dgArticleList.ItemsSource = currentDisplayItems.Distinct.ToList
            End If


        Catch ex As Exception
            logError(ex, "Failure checking selected Article or filtering functions.")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Refilters on every key release. On Return, a warning is logged only when the grid is empty.
    ''' </summary>
    Private Sub txtArticleSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles txtArticleSearch.KeyUp
        validateArticleInput()
        If e.Key = Key.Return Then
            If Not Me.dgArticleList.Items.Count = 1 OrElse IsNothing(Me.dgArticleList.SelectedItem) Then
                If Me.dgArticleList.Items.Count = 0 Then
                    logWarning("Artikel nicht gefunden.")
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Reloads with True and reapplies the filters. Unlike the event handler, it is not throttled
    ''' and does not update lastChanged.
    ''' </summary>
    Public Sub triggerActualizeData() Implements IModule.triggerActualizeData
        Me.dgArticleList.ItemsSource = AlraVex.getArticleList(True)
        Me.validateArticleInput()
        logInfo("Modul Bestandsliste: Daten aktualisert.")
    End Sub

    Private Sub cboxArticleTypes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboxArticleTypes.SelectionChanged
        Me.validateArticleInput()
    End Sub

    ''' <summary>
    ''' A single handler refilters for both states of all three check boxes.
    ''' </summary>
    Private Sub chkStockAvailable_Checked(sender As Object, e As RoutedEventArgs) Handles chkStockAvailable.Unchecked, chkStockAvailable.Checked, chkExpiringArticles.Checked, chkExpiringArticles.Unchecked, chkTooLongInStock.Checked, chkTooLongInStock.Unchecked
        Me.validateArticleInput()
    End Sub


    ''' <summary>
    ''' Copies the row's article number into the search box. Setting Text in code raises no KeyUp,
    ''' so the grid is not refiltered here.
    ''' </summary>
    Private Sub dgArticleList_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        If Not IsNothing(Me.dgArticleList.SelectedItem) Then
            Me.txtArticleSearch.Text = CType(Me.dgArticleList.SelectedItem, Article).articleNo
        End If
    End Sub

End Class
