' Shows stock locations in a grid filtered by a text box, and lets the user edit a location's
' quantity, clear its stock, or delete and restore an empty location. The grid is filled from
' AlraVex.getStockLocationList. It is refilled whenever frmMain raises DataChangedEvent for a
' stock location, stock rotation, article or lot number, and it is refiltered on each change to
' the filter text. The isInit flag stays True until loadStockLocations runs from the Loaded
' handler, so handlers fired during construction do nothing. Saving an edited quantity or clearing
' stock builds a stock-taking StockRotation and saves it with the location in one SaveObjects
' call.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class UCStockTaking
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Guards nearly every handler: it is True from construction until loadStockLocations clears
    ''' it, so TextChanged, SelectionChanged and data-changed events raised during setup are
    ''' ignored.
    ''' </summary>
    Dim isInit As Boolean = True

#Region "FormLoading"
    Public Sub New()

        ' Set the current UI and Culture of current thread. 
        Thread.CurrentThread.CurrentCulture = New CultureInfo(Configs.BrisaTecConfig.LanguageCode)
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(Configs.BrisaTecConfig.LanguageCode)

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        If Not IsNothing(dgLocationList) Then
            ' The second argument is False here, as it would be for an unchecked chkShowDeleted in
            ' the other calls.
            dgLocationList.ItemsSource = AlraVex.getStockLocationList(False, False)
        End If

        ' Starts in view mode; the removeFilter call inside toggleEditMode returns at once because
        ' isInit is still True.
        toggleEditMode(False)

        ' Me_Loaded removes this handler before adding it again, so construction followed by
        ' Loaded leaves one subscription.
        AddHandler frmMain.DataChangedEvent, AddressOf handleObjectManagerEvent
    End Sub

    ''' <summary>
    ''' Reloads the whole grid after a save of any type that can change what a location shows; other
    ''' types are ignored. The reload passes False for both flags, ignoring the filter text and
    ''' chkShowDeleted.
    ''' </summary>
    Private Sub handleObjectManagerEvent(addedOrChangedObject As BaseClassData)
        If isInit Then
            Exit Sub
        End If
        Dim objType As Type = addedOrChangedObject.GetType
        If objType = GetType(StockLocation) OrElse objType = GetType(StockRotation) OrElse objType = GetType(Article) OrElse objType = GetType(ArticleLotNumber) Then
            dgLocationList.ItemsSource = AlraVex.getStockLocationList(False, False)
        End If
    End Sub

    ''' <summary>
    ''' Read fresh on every access, so it changes whenever ItemsSource or the selection changes
    ''' between reads; non-StockLocation selections give Nothing.
    ''' </summary>
    Private ReadOnly Property selStockLocation As StockLocation
        Get
            If IsNothing(dgLocationList) OrElse IsNothing(dgLocationList.SelectedItem) Then
                Return Nothing
            End If
            If dgLocationList.SelectedItem IsNot Nothing AndAlso TypeOf dgLocationList.SelectedItem Is StockLocation Then
                Return CType(dgLocationList.SelectedItem, StockLocation)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only a location with stock 0 can be deleted or restored, each after OK in a confirmation
    ''' box. Deleting sets the Deleted state and restoring sets the default None state, saved
    ''' through Save, so nothing is physically removed. A missing or occupied selection only shows a
    ''' message.
    ''' </summary>
    Private Sub toggleDeleteStockLocation()
        If isInit Then
            Exit Sub
        End If
        Try
            If Not IsNothing(selStockLocation) AndAlso selStockLocation.stock = 0 Then
                If selStockLocation.inDeletedState Then
                    If MsgBox("Gelöschten " & selStockLocation.translatedFullDocumentName & " wieder herstellen?", vbOKCancel, "Lagerort wiederherstellen") = vbOK Then
                        selStockLocation.BeginEdit()
                        selStockLocation.state = State.getState(State.DefaultStates.None, selStockLocation.GetType.Name)
                        selStockLocation.Save()
                    End If
                    ' Runs even when the restore is cancelled. loadStockLocations only fills an
                    ' empty grid, so the refreshed list comes from removeFilter, which reruns
                    ' validateStockLocationInput with an empty filter.
                    loadStockLocations()
                    removeFilter()
                Else
                    If MsgBox(selStockLocation.translatedFullDocumentName & " löschen?", vbOKCancel, selStockLocation.translatedFullDocumentName) = vbOK Then
                        selStockLocation.BeginEdit()
                        selStockLocation.state = State.getState(State.DefaultStates.Deleted, selStockLocation.GetType.Name)
                        selStockLocation.Save()
                        loadStockLocations()
                        removeFilter()
                    End If
                End If
            ElseIf IsNothing(selStockLocation) Then
                MsgBox("Kein Lagerort ausgewählt.")
            Else
                MsgBox(selStockLocation.translatedFullDocumentName & " ist belegt und kann daher nicht gelöscht werden.")
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error deleting stocklocation", True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every load, including after Unloaded; removing before adding keeps a single
    ''' subscription to DataChangedEvent.
    ''' </summary>
    Private Sub Me_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        RemoveHandler frmMain.DataChangedEvent, AddressOf handleObjectManagerEvent
        AddHandler frmMain.DataChangedEvent, AddressOf handleObjectManagerEvent

        Me.FontSize = Configs.BrisaTecConfig.ResultingFontSize

        loadStockLocations()

    End Sub

    ''' <summary>
    ''' Detaches so a control that is no longer shown is not refreshed by data changes.
    ''' </summary>
    Private Sub Me_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Unloaded
        RemoveHandler frmMain.DataChangedEvent, AddressOf handleObjectManagerEvent
    End Sub

    ''' <summary>
    ''' Fetches with True as the first argument, but validateStockLocationInput then replaces
    ''' ItemsSource again with its own filtered list.
    ''' </summary>
    Private Sub forceActualizeData()
        dgLocationList.ItemsSource = AlraVex.getStockLocationList(True, chkShowDeleted.IsChecked.Value)
        validateStockLocationInput()
    End Sub

    Private Sub loadStockLocations()
        ' Fills the grid only when it has no source yet, so a reload after Unloaded and Loaded
        ' keeps the current list.
        If Not IsNothing(dgLocationList) AndAlso IsNothing(dgLocationList.ItemsSource) Then
            dgLocationList.ItemsSource = AlraVex.getStockLocationList(False, chkShowDeleted.IsChecked.Value)
        End If

        isInit = False
    End Sub

#End Region

    ''' <summary>
    ''' Refilters after every change, so both typing and the Text assignments in removeFilter and
    ''' btnEditQuantity_Click rebuild the grid.
    ''' </summary>
    Private Sub cboxStockLocationList_TextChangedChanged(sender As Object, e As EventArgs) Handles txtStockLocationFilter.TextChanged
        If isInit Then
            Exit Sub
        End If
        validateStockLocationInput()
    End Sub

    ''' <summary>
    ''' Enter with no matching row logs a warning; for example a filter of "zz" matching no
    ''' description leaves Items.Count at 0.
    ''' </summary>
    Private Sub cboxStockLocationList_KeyUp(sender As Object, e As KeyEventArgs) Handles txtStockLocationFilter.KeyUp
        If isInit Then
            Exit Sub
        End If

        validateStockLocationInput()
        If e.Key = Key.Enter Then
            If dgLocationList.Items.Count <> 1 OrElse IsNothing(dgLocationList.SelectedItem) Then
                If dgLocationList.Items.Count = 0 Then
                    LogManager.logWarning("Lagerort nicht gefunden.", True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handling Enter in the preview stage keeps it from reaching later KeyDown handlers;
    ''' validateStockLocationInput applies its own isInit guard.
    ''' </summary>
    Private Sub cboxStockLocationList_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            validateStockLocationInput()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Apostrophes and semicolons are removed and the text lowercased. With more than one character
    ''' left, text containing * keeps descriptions starting with it minus all asterisks; otherwise
    ''' descriptions must equal it. The length check runs before asterisks are removed, so "a*"
    ''' becomes prefix "a". Shorter input shows the full list. The early exit and the error path
    ''' return Nothing, which a Boolean function yields as False.
    ''' </summary>
    Private Function validateStockLocationInput() As Boolean
        If isInit Then
            Return Nothing
        End If
        Try
            ' Cleared first, so if the lookup below throws, the grid stays empty.
            dgLocationList.ItemsSource = Nothing
            Dim filter As String = txtStockLocationFilter.Text
            filter = filter.Replace("'", "").Replace(";", "").ToLower
            If Not String.IsNullOrEmpty(txtStockLocationFilter.Text) AndAlso filter.Length > 1 Then

                If txtStockLocationFilter.Text.Contains("*") Then
                    filter = filter.Replace("*", "")
                    dgLocationList.ItemsSource = AlraVex.getStockLocationList(False, chkShowDeleted.IsChecked.Value).FindAll(Function(x) x.description.ToLower.StartsWith(filter))
                Else
                    dgLocationList.ItemsSource = AlraVex.getStockLocationList(False, chkShowDeleted.IsChecked.Value).FindAll(Function(x) x.description.ToLower.Equals(filter))
                End If

            Else
                dgLocationList.ItemsSource = AlraVex.getStockLocationList(False, chkShowDeleted.IsChecked.Value)
            End If


            Return Not IsNothing(dgLocationList.SelectedItem) AndAlso txtStockLocationFilter.Text = CType(dgLocationList.SelectedItem, StockLocation).description

        Catch ex As Exception
            LogManager.logError(ex, "Failure checking selected StockLocation.", True)
        End Try
        Return Nothing
    End Function

    Private Sub dgLocationList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgLocationList.SelectionChanged
        If isInit Then
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' CancelEdit runs before toggleEditMode because that call clears the filter and rebuilds the
    ''' grid, after which selStockLocation may no longer return this location.
    ''' </summary>
    Private Sub cancelEditRemoveFilter()
        If isInit Then
            Exit Sub
        End If
        If Not IsNothing(selStockLocation) AndAlso selStockLocation.editMode Then
            selStockLocation.CancelEdit()
        End If
        toggleEditMode(False)
        removeFilter()
    End Sub

    ''' <summary>
    ''' Records the change as a stock-taking rotation whose amount is the sign of the change and
    ''' whose quantity is its size. For example, previousQuantity 10 and quantity 7 give amount -1
    ''' and quantity 3. Edit mode stays on if SaveObjects fails.
    ''' </summary>
    Private Sub btnSaveStockLocation_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSave.Click
        If isInit Then
            Exit Sub
        End If
        If Not IsNothing(selStockLocation) AndAlso selStockLocation.isModified Then
            ' The amount and quantity copied by createStockTakingStockRotation are overwritten
            ' just below.
            Dim sr As StockRotation = createStockTakingStockRotation(selStockLocation)
            If selStockLocation.quantity > selStockLocation.previousQuantity Then
                sr.amount = 1
            ElseIf selStockLocation.quantity < selStockLocation.previousQuantity Then
                sr.amount = -1
            Else
                sr.amount = 0
            End If
            sr.quantity = Math.Abs(selStockLocation.quantity - selStockLocation.previousQuantity)
            Dim worklist As New List(Of BaseClassData)
            worklist.Add(sr)
            worklist.Add(selStockLocation)
            If BaseClassData.SaveObjects(worklist) Then
                toggleEditMode(False)
            End If
        ElseIf IsNothing(selStockLocation) Then
            LogManager.logInfo("Kein Lagerort ausgewählt.", True)
            toggleEditMode(False)
        Else
            LogManager.logInfo(selStockLocation.translatedFullDocumentName & " wurde nicht geändert.", True)
            toggleEditMode(False)
        End If

    End Sub

    ''' <summary>
    ''' Narrows the grid to the location by putting its description in the filter, which triggers
    ''' the exact-match filter. It then reselects the location, locks the filter and grid, and opens
    ''' an edit on the location.
    ''' </summary>
    Private Sub btnEditQuantity_Click(sender As Object, e As RoutedEventArgs) Handles btnEditQuantity.Click
        If isInit Then
            Exit Sub
        End If
        If Not IsNothing(selStockLocation) Then
            If Not selStockLocation.inDeletedState Then
                ' Held in a local because setting the filter text rebuilds ItemsSource, which can
                ' drop the selection that selStockLocation reads.
                Dim editedLocation As StockLocation = selStockLocation
                txtStockLocationFilter.Text = editedLocation.description
                dgLocationList.SelectedItem = editedLocation
                toggleEditMode(True)
                editedLocation.BeginEdit()
            Else
                LogManager.logError(Nothing, "Editieren nicht möglich: " & selStockLocation.translatedFullDocumentName & " wurde gelöscht.", True)
            End If
        Else
            LogManager.logError(Nothing, "Editieren nicht möglich: Kein Lagerort ausgewählt.", True)
        End If
    End Sub

    ''' <summary>
    ''' The clear-stock button appears only in edit mode for a location whose stock is not 0, and it
    ''' uses Hidden rather than Collapsed so it keeps its layout space. txtQuantity is editable when
    ''' stock is positive or its text is not "0". Leaving edit mode clears the filter.
    ''' </summary>
    Private Sub toggleEditMode(ByVal enabled As Boolean)
        btnEditQuantity.Visibility = If(enabled, Visibility.Collapsed, Visibility.Visible)
        btnClearStock.Visibility = If(enabled AndAlso Not IsNothing(selStockLocation) AndAlso selStockLocation.stock <> 0, Visibility.Visible, Visibility.Hidden)
        btnSave.Visibility = If(enabled, Visibility.Visible, Visibility.Collapsed)
        btnCancel.Visibility = If(enabled, Visibility.Visible, Visibility.Collapsed)
        txtStockLocationFilter.IsEnabled = Not enabled
        dgLocationList.IsEnabled = Not enabled
        txtQuantity.IsEnabled = enabled AndAlso Not IsNothing(selStockLocation) AndAlso (selStockLocation.stock > 0 OrElse txtQuantity.Text <> "0")
        If Not enabled Then
            removeFilter()
        End If
    End Sub

    Private Sub removeFilter()
        If isInit Then
            Exit Sub
        End If
        txtStockLocationFilter.Text = ""
        validateStockLocationInput()
    End Sub

    ''' <summary>
    ''' Returns an unsaved rotation already in edit state, with the stock-taking state, the article,
    ''' the location, and the stock and quantity copied as amount and quantity; callers overwrite
    ''' these as needed.
    ''' </summary>
    Private Function createStockTakingStockRotation(stockLoc As StockLocation) As StockRotation
        Dim sr As New StockRotation
        sr.BeginEdit()
        sr.article = stockLoc.article
        sr.state = State.getStockRotationState(StockRotation.StockRotationTypes.StockTaking)
        sr.amount = stockLoc.stock 'change in stock
        sr.quantity = stockLoc.quantity 'quantity
        sr.stockLocation = stockLoc
        sr.articleLotNumber = selStockLocation.articleLotNumber
        Return sr
    End Function

    ''' <summary>
    ''' Runs only for a location with stock or quantity not 0, after confirmation. A location
    ''' holding an article gets a rotation whose amount is minus its stock, so stock 5 gives -5. For
    ''' lot-number articles, the lot also gets an outgoing date and rotation. The location is then
    ''' emptied and saved with the rotation; on failure the location edit is cancelled and the
    ''' rotation's Delete is called.
    ''' </summary>
    Private Sub btnClearStock_Click(sender As Object, e As RoutedEventArgs) Handles btnClearStock.Click
        Try
            If Not IsNothing(selStockLocation) AndAlso (selStockLocation.stock <> 0 Or selStockLocation.quantity <> 0) Then
                If MsgBox("Soll die Lagermenge wirklich zurückgesetzt werden?", MsgBoxStyle.OkCancel) = vbCancel Then
                    Exit Sub
                End If
                Dim stockRotation As StockRotation = Nothing
                If Not IsNothing(selStockLocation.article) Then
                    stockRotation = createStockTakingStockRotation(selStockLocation)
                    stockRotation.amount = -selStockLocation.stock 'change in stock
                    If selStockLocation.article.isLotNumberArticle AndAlso Not IsNothing(selStockLocation.articleLotNumber) Then
                        selStockLocation.articleLotNumber.BeginEdit()
                        selStockLocation.articleLotNumber.outgoingDate = DateTime.Now
                        selStockLocation.articleLotNumber.outgoingStockRotation = stockRotation
                        stockRotation.articleLotNumber = selStockLocation.articleLotNumber
                    End If
                End If
                selStockLocation.BeginEdit()
                selStockLocation.stock = 0
                selStockLocation.quantity = 0
                selStockLocation.incomingDate = Nothing
                selStockLocation.article = Nothing
                selStockLocation.articleLotNumber = Nothing
                If selStockLocation.articleLotNumberID.HasValue Then
                    selStockLocation.articleLotNumberID = Nothing
                End If
                Dim objectsToSave As New List(Of BaseClassData)
                objectsToSave.Add(selStockLocation)
                If Not IsNothing(stockRotation) Then
                    objectsToSave.Add(stockRotation)
                End If
                ' This list puts the location before the rotation, while the save button puts the
                ' rotation first.
                If BaseClassData.SaveObjects(objectsToSave) Then
                    LogManager.logInfo(selStockLocation.translatedFullDocumentName & ": Lagermenge wurde zurückgesetzt.", True)
                    toggleEditMode(False)
                Else
                    selStockLocation.CancelEdit()
                    If Not IsNothing(stockRotation) Then
                        stockRotation.Delete()
                    End If
                    toggleEditMode(False)
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to clear stock.", True)
        End Try
    End Sub
End Class
