Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports BrisaTec.Configs

Public Class UCTabStockTaking
    Implements IModule

    ''' <summary>
    ''' isInit starts True so handlers that fire while the control is still being built do nothing.
    ''' loadStockLocations sets it to False on the first Loaded event, and only then do filtering,
    ''' editing and event reloads become active.
    ''' </summary>
    Private isInit As Boolean = True
    ''' <summary>
    ''' This is the location being edited, deleted or cleared. The edit and delete actions copy it
    ''' from the grid selection, and save, clear and cancel reuse it. Those actions therefore act on
    ''' the location last picked by edit or delete, which need not be the current selection.
    ''' </summary>
    Private Property baseStockLocation As StockLocation
    Private RNS As String = BrisaTecConfig.RootNameSpace

    ''' <summary>
    ''' The user is looked up through ACLManager on every access. The result is Nothing both when no
    ''' user is found and when the user is inactive; the inactive case also logs a message. Callers
    ''' treat an inactive user exactly like a missing one.
    ''' </summary>
    Private ReadOnly Property currentUser As Users
        Get
            Dim cUser = ACLManager.getCurrentUser(RNS)
            If Not IsNothing(cUser) Then
                If cUser.isInactive Then
                    LogManager.logInfo("Benutzer " & cUser.windowsUserName & " ist deaktiviert.", True, False)
                    Return Nothing
                Else
                    Return cUser
                End If
            End If
            Return Nothing
        End Get
    End Property


    Public Sub New()
        ' The thread culture is set before InitializeComponent, so the XAML and later parsing on
        ' this UI thread use the configured language. Decimal.Parse in the save handler relies on
        ' this.
        System.Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(BrisaTecConfig.LanguageCode)
        System.Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(BrisaTecConfig.LanguageCode)
        Me.InitializeComponent()
        ' This first list, loaded without deleted rows, stays in the grid after Loaded.
        ' loadStockLocations only fills the grid while ItemsSource is still Nothing, so it skips
        ' loading unless this call returned Nothing.
        If Not IsNothing(dgLocationList) Then
            dgLocationList.ItemsSource = AlraVex.getStockLocationList(False, False)
        End If
        ' Only button visibility and enabled states change here. The removeFilter call inside
        ' toggleEditMode does nothing yet because isInit is still True.
        toggleEditMode(False)

        ' The handler ignores events until isInit becomes False.
        AddHandler frmMain.DataChangedEvent, AddressOf handleObjectManagerEvent
    End Sub


    ''' <summary>
    ''' The grid reloads whenever a stock location, stock rotation, article or article lot number is
    ''' added or changed, since each of these can alter a location row. The reload uses
    ''' getStockLocationList(False, False), so it ignores the text filter and both check boxes until
    ''' the next filter run.
    ''' </summary>
    Private Sub handleObjectManagerEvent(ByVal addedOrChangedObject As BaseClassData) Implements IModule.handleObjectManagerEvent
        If Not isInit Then
            Dim dataType As Type = addedOrChangedObject.GetType
            If dataType = GetType(StockLocation) OrElse
                    dataType = GetType(StockRotation) OrElse
                    dataType = GetType(Article) OrElse
                    dataType = GetType(ArticleLotNumber) Then
                dgLocationList.ItemsSource = AlraVex.getStockLocationList(False, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The selected grid item is returned only when it is a StockLocation. With no grid, no
    ''' selection or any other item type, the result is Nothing.
    ''' </summary>
    Private ReadOnly Property selStockLocation As StockLocation
        Get
            If Not IsNothing(dgLocationList) Then
                If Not IsNothing(dgLocationList.SelectedItem) Then
                    If TypeOf (dgLocationList.SelectedItem) Is StockLocation Then
                        Return dgLocationList.SelectedItem
                    End If
                End If
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Only empty locations (stock = 0) can change state; an occupied location just gets a message.
    ''' A deleted location is restored by setting its state back to None, any other location is
    ''' marked Deleted. Each change asks for confirmation and then saves the state through BeginEdit
    ''' and Save.
    ''' </summary>
    Private Sub toggleDeleteStockLocation()
        If Not isInit Then
            Try
                baseStockLocation = selStockLocation
                If Not IsNothing(baseStockLocation) Then
                    If baseStockLocation.stock = 0 Then
                        If baseStockLocation.inDeletedState Then ' wiederherstellen
                            If MsgBox("Gelöschten " & baseStockLocation.translatedDocumentName & " wieder herstellen?", MsgBoxStyle.OkCancel, "Lagerort wiederherstellen") = MsgBoxResult.Ok Then
                                baseStockLocation.BeginEdit(baseStockLocation)
                                baseStockLocation.state = State.getState(State.DefaultStates.None, baseStockLocation.GetType.Name)
                                baseStockLocation.Save()
                            End If
                            ' The refresh also runs when the restore is cancelled. The visible
                            ' reload comes from removeFilter re-running the filter, because
                            ' loadStockLocations does nothing while the grid already has an
                            ' ItemsSource.
                            loadStockLocations()
                            removeFilter()
                        Else ' löschen
                            If MsgBox(baseStockLocation.translatedDocumentName & " löschen?", MsgBoxStyle.OkCancel, baseStockLocation.translatedDocumentName) = MsgBoxResult.Ok Then
                                baseStockLocation.BeginEdit(baseStockLocation)
                                baseStockLocation.state = State.getState(State.DefaultStates.Deleted, baseStockLocation.GetType.Name)
                                baseStockLocation.Save()
                                loadStockLocations()
                                removeFilter()
                            End If
                        End If
                    Else
                        MsgBox(baseStockLocation.translatedDocumentName & " ist belegt und kann daher nicht gelöscht werden.")
                    End If
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Error deleting stocklocation", True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The first Loaded event runs the initial load, which is also where isInit is cleared.
    ''' </summary>
    Private Sub Me_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.FontSize = BrisaTecConfig.ResultingFontSize
        loadStockLocations()
    End Sub

    ''' <summary>
    ''' An external refresh re-runs the filter with the current text and check box settings.
    ''' </summary>
    Public Sub triggerActualizeData() Implements IModule.triggerActualizeData
        validateStockLocationInput()
        LogManager.logInfo("Modul Inventur: Daten aktualisert.", True, False)
    End Sub

    ''' <summary>
    ''' The "only with stock" option keeps rows whose stock is greater than 0. isInit is cleared
    ''' whether or not anything was loaded, so this method switches the control to interactive mode.
    ''' </summary>
    Private Sub loadStockLocations()
        If Not IsNothing(Me.dgLocationList) AndAlso IsNothing(Me.dgLocationList.ItemsSource) Then
            Dim stockLocList = AlraVex.getStockLocationList(True, chkShowDeleted.IsChecked.Value)
            If chkShowOnlyWithStock.IsChecked Then
                Me.dgLocationList.ItemsSource = stockLocList.FindAll(Function(x) x.stock > 0).ToList
            Else
                Me.dgLocationList.ItemsSource = stockLocList
            End If
        End If
        isInit = False
    End Sub

    ''' <summary>
    ''' Every text change in the filter box re-runs the search.
    ''' </summary>
    Private Sub cboxStockLocationList_TextChangedChanged(sender As Object, e As EventArgs) Handles txtStockLocationFilter.TextChanged
        If Not isInit Then
            validateStockLocationInput()
        End If
    End Sub

    ''' <summary>
    ''' Enter re-runs the filter. A warning is logged only when the grid then has no rows; any other
    ''' count or selection state leads to no further action.
    ''' </summary>
    Private Sub cboxStockLocationList_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles txtStockLocationFilter.KeyUp
        If Not isInit Then
            validateStockLocationInput()
            If e.Key = Input.Key.Enter Then
                If dgLocationList.Items.Count <> 1 OrElse IsNothing(dgLocationList.SelectedItem) Then
                    If dgLocationList.Items.Count = 0 Then
                        LogManager.logWarning("Lagerort nicht gefunden.", True)
                    End If
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Marking Enter as handled stops the key from reaching later handlers once the filter has run.
    ''' </summary>
    Private Sub cboxStockLocationList_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Input.Key.Enter Then
            validateStockLocationInput()
            e.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' The grid is rebuilt from the filter text. Quotes and semicolons are stripped and the text is
    ''' lowercased. The text is only used when the raw input is non-empty and the cleaned text has
    ''' at least two characters; "a" falls through to the full list. With a "*" anywhere, the stars
    ''' are removed and a prefix match is used ("ab*" becomes Description LIKE 'ab%'); otherwise the
    ''' description must match exactly.
    ''' </summary>
    Private Function validateStockLocationInput() As Boolean
        If isInit Then Return False

        Try
            ' ItemsSource is cleared first, so if the query throws the grid stays empty instead of
            ' showing a stale list.
            Me.dgLocationList.ItemsSource = Nothing
            Dim fltr As String = txtStockLocationFilter.Text
            fltr = fltr.Replace("'", "").Replace(";", "").ToLower
            If Not String.IsNullOrEmpty(txtStockLocationFilter.Text) AndAlso fltr.Length > 1 Then
                Dim foundLocationList As List(Of StockLocation) = Nothing
                If txtStockLocationFilter.Text.Contains("*") Then
                    fltr = fltr.Replace("*", "")
                    foundLocationList = ObjectCreationManager.getListByFilter("Description LIKE '" & fltr & "%' ", GetType(StockLocation), BrisaTecConfig.RootNameSpace).Cast(Of StockLocation).ToList
                Else
                    foundLocationList = ObjectCreationManager.getListByFilter("Description = '" & fltr & "' ", GetType(StockLocation), BrisaTecConfig.RootNameSpace).Cast(Of StockLocation).ToList
                End If

                ' Only rows whose deleted flag equals the check box survive. A checked box
                ' therefore shows deleted locations only, not deleted plus active ones.
                foundLocationList = foundLocationList.FindAll(Function(x) x.inDeletedState = chkShowDeleted.IsChecked.Value)
                Me.dgLocationList.ItemsSource = foundLocationList
            Else
                ' Without a usable filter the full list is loaded. Here the "only with stock"
                ' option filters on stockAvailable instead of stock > 0.
                If chkShowOnlyWithStock.IsChecked Then
                    Dim stockLocList = AlraVex.getStockLocationList(True, chkShowDeleted.IsChecked.Value)
                    Me.dgLocationList.ItemsSource = stockLocList.FindAll(Function(x) x.stockAvailable).ToList
                Else
                    Me.dgLocationList.ItemsSource = AlraVex.getStockLocationList(True, chkShowDeleted.IsChecked.Value)
                End If
            End If

            ' The result is True only when a row is selected and its description equals the raw
            ' filter text exactly. Every caller in this class ignores the result.
            If Not IsNothing(dgLocationList.SelectedItem) Then
                If txtStockLocationFilter.Text = DirectCast(dgLocationList.SelectedItem, StockLocation).description Then
                    Return True
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failure checking selected StockLocation.", True, False)
        End Try
        Return False
    End Function

    Private Sub dgLocationList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgLocationList.SelectionChanged
        If Not isInit Then
            If Not IsNothing(dgLocationList.SelectedItem) Then
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pending edits on the base location are discarded before leaving edit mode.
    ''' toggleEditMode(False) already calls removeFilter, so the filter runs again on the next line.
    ''' </summary>
    Private Sub cancelEditRemoveFilter()
        If Not isInit Then
            If Not IsNothing(baseStockLocation) Then
                If baseStockLocation.editMode Then
                    baseStockLocation.CancelEdit(baseStockLocation)
                End If
            End If

            toggleEditMode(False)
            removeFilter()
        End If

    End Sub

    ''' <summary>
    ''' A quantity that cannot be parsed is rethrown with a readable message and logged by the outer
    ''' Catch. A modified location gets a stock-taking rotation. Its amount holds the direction (+1,
    ''' -1 or 0) and its quantity the size of the change. For example, a previous quantity of 10 and
    ''' a new one of 7 give amount -1 and quantity 3. The rotation and the location are then saved
    ''' together.
    ''' </summary>
    Private Sub btnSaveStockLocation_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        Try
            If isInit Then Exit Sub
            If Not IsNothing(baseStockLocation) Then
                Dim tmpQuantity As Decimal = 0
                Try
                    tmpQuantity = Decimal.Parse(txtQuantity.Text)
                Catch ex As Exception
                    Throw New Exception("Wert in Stückzahl nicht lesbar.")
                End Try
                baseStockLocation.quantity = tmpQuantity

                If baseStockLocation.isModified Then
                    ' The rotation starts with the location's stock and quantity, and both values
                    ' are overwritten just below.
                    Dim stockRot As StockRotation = createStockTakingStockRotation(baseStockLocation)

                    If baseStockLocation.quantity > baseStockLocation.previousQuantity Then
                        stockRot.amount = 1
                    ElseIf baseStockLocation.quantity < baseStockLocation.previousQuantity Then
                        stockRot.amount = -1
                    Else
                        stockRot.amount = 0
                    End If
                    stockRot.quantity = Math.Abs(baseStockLocation.quantity - baseStockLocation.previousQuantity)

                    If BaseClassData.SaveObjects(New List(Of BaseClassData) From {stockRot, baseStockLocation}, False) Then
                        toggleEditMode(False)
                    End If
                Else
                    If baseStockLocation.editMode Then
                        baseStockLocation.CancelEdit(baseStockLocation)
                    End If
                    LogManager.logInfo(baseStockLocation.translatedDocumentName & " wurde nicht geändert.", True, False)
                End If

                ' Edit mode ends here whether or not SaveObjects succeeded. Only an exception
                ' skips this step.
                toggleEditMode(False)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Änderung konnte nicht gespeichert werden.", True, False)
        End Try

    End Sub

    ''' <summary>
    ''' Editing is refused with no selection, for a deleted location, or for a pallet-locked
    ''' location unless the user has goodsReleaseModule. A missing or inactive user counts as having
    ''' no permission through If(..., False).
    ''' </summary>
    Private Sub btnEditQuantity_Click(sender As Object, e As RoutedEventArgs) Handles btnEditQuantity.Click
        If Not isInit Then
            baseStockLocation = selStockLocation
            If IsNothing(baseStockLocation) Then
                LogManager.logError(Nothing, "Editieren nicht möglich: Kein Lagerort ausgewählt.", True, False)
                Exit Sub
            ElseIf baseStockLocation.inDeletedState Then
                LogManager.logError(Nothing, "Editieren nicht möglich: " & baseStockLocation.translatedDocumentName & " wurde gelöscht.", True, False)
                Exit Sub
            ElseIf baseStockLocation.palletLocked AndAlso Not If(currentUser?.goodsReleaseModule, False) Then
                LogManager.logError(Nothing, "Sie haben nicht die Berechtigung, gesperrte Ware zu editieren.", True, False)
            Else
                ' Setting the filter text fires TextChanged, which replaces ItemsSource and can
                ' drop the selection. The next line reselects the location for that reason.
                txtStockLocationFilter.Text = baseStockLocation.description
                dgLocationList.SelectedItem = baseStockLocation
                ' Edit mode is switched on before txtQuantity is filled, so the quantity box's
                ' enabled check sees the old text. For example, stock 0 with old text "0" leaves
                ' the box disabled.
                toggleEditMode(True)
                baseStockLocation.BeginEdit(baseStockLocation)
                txtQuantity.Text = baseStockLocation.quantity
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clearing acts on baseStockLocation, not on the current selection. A location with stock and
    ''' quantity both 0 is left alone without a message. After confirmation, a location holding an
    ''' article gets a stock-taking rotation with amount equal to minus the stock. A lot-number
    ''' article's lot is also closed with today's date and that rotation.
    ''' </summary>
    Private Sub btnClearStock_Click(sender As Object, e As RoutedEventArgs) Handles btnClearStock.Click
        Try
            If IsNothing(baseStockLocation) Then
                LogManager.logError(Nothing, "Editieren nicht möglich: Kein Lagerort ausgewählt.", True, False)
            ElseIf baseStockLocation.palletLocked AndAlso Not If(currentUser?.goodsReleaseModule, False) Then
                LogManager.logError(Nothing, "Sie haben nicht die Berechtigung, gesperrte Ware zu editieren.", True, False)
            ElseIf baseStockLocation.stock = 0 And baseStockLocation.quantity = 0 Then
                Exit Sub
            Else
                If MsgBox(baseStockLocation.translatedDocumentName & ": Soll die Lagermenge wirklich zurückgesetzt werden?", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                    Exit Sub
                Else
                    Dim stockRot As StockRotation = Nothing
                    ' BeginEdit is skipped when the edit action has already started an edit, so
                    ' the existing edit session is kept.
                    If Not baseStockLocation.editMode Then baseStockLocation.BeginEdit(baseStockLocation)
                    If Not IsNothing(baseStockLocation.article) Then
                        stockRot = createStockTakingStockRotation(baseStockLocation)
                        ' For a stock of 12 the amount is -12, while the quantity stays the
                        ' location's current quantity.
                        stockRot.amount = -baseStockLocation.stock
                        If baseStockLocation.article.isLotNumberArticle AndAlso Not IsNothing(baseStockLocation.articleLotNumber) Then
                            baseStockLocation.articleLotNumber.BeginEdit(baseStockLocation)
                            baseStockLocation.articleLotNumber.outgoingDate = Date.Now
                            baseStockLocation.articleLotNumber.outgoingStockRotation = stockRot
                            stockRot.articleLotNumber = baseStockLocation.articleLotNumber
                        End If
                    End If

                    ' The rotation was filled before these fields are reset, so it keeps the
                    ' article and lot that were on the location.
                    baseStockLocation.stock = 0
                    baseStockLocation.quantity = 0
                    baseStockLocation.incomingDate = Nothing
                    baseStockLocation.article = Nothing
                    baseStockLocation.articleLotNumber = Nothing
                    If baseStockLocation.articleLotNumberID IsNot Nothing Then baseStockLocation.articleLotNumberID = Nothing

                    Dim objList As New List(Of BaseClassData) From {baseStockLocation}
                    If Not IsNothing(stockRot) Then objList.Add(stockRot)
                    ' If saving fails, the location's edits are cancelled and the unsaved rotation
                    ' is deleted, so neither change persists.
                    If BaseClassData.SaveObjects(objList, False) Then
                        LogManager.logInfo(baseStockLocation.translatedDocumentName & ": Lagermenge wurde zurückgesetzt.", True, False)
                        toggleEditMode(False)
                    Else
                        baseStockLocation.CancelEdit(baseStockLocation)
                        If Not IsNothing(stockRot) Then stockRot.Delete()
                        toggleEditMode(False)
                    End If
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to clear stock.", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' In edit mode, Edit is hidden, Save and Cancel are shown, and the filter box and grid are
    ''' locked. Clear uses Hidden rather than Collapsed, so its space stays reserved. It appears
    ''' only when the selected location has non-zero stock or quantity. Leaving edit mode also
    ''' clears the filter.
    ''' </summary>
    Private Sub toggleEditMode(enabled As Boolean)
        Me.btnEditQuantity.Visibility = If(enabled, Visibility.Collapsed, Visibility.Visible)
        Me.btnClearStock.Visibility = If(enabled AndAlso Not IsNothing(selStockLocation) AndAlso (selStockLocation.stock <> 0 Or selStockLocation.quantity <> 0), Visibility.Visible, Visibility.Hidden)
        Me.btnSave.Visibility = If(enabled, Visibility.Visible, Visibility.Collapsed)
        Me.btnCancel.Visibility = If(enabled, Visibility.Visible, Visibility.Collapsed)

        Me.txtStockLocationFilter.IsEnabled = Not enabled
        Me.dgLocationList.IsEnabled = Not enabled

        ' The quantity box is editable only in edit mode with a selected location that has stock >
        ' 0 or a quantity text other than "0".
        Me.txtQuantity.IsEnabled = enabled AndAlso Not IsNothing(selStockLocation) AndAlso (selStockLocation.stock > 0 OrElse txtQuantity.Text <> "0")

        If Not enabled Then
            removeFilter()
        End If
    End Sub

    ''' <summary>
    ''' When the box held text, emptying it also fires TextChanged, so the filter then runs twice.
    ''' </summary>
    Private Sub removeFilter()
        If Not isInit Then
            Me.txtStockLocationFilter.Text = ""
            validateStockLocationInput()
        End If
    End Sub

    ''' <summary>
    ''' The new rotation is put into edit mode against the location and gets the stock-taking state.
    ''' It copies the location's article, lot, stock (as amount) and quantity, and both callers
    ''' overwrite the amount afterwards.
    ''' </summary>
    Private Function createStockTakingStockRotation(stockLoc As StockLocation) As StockRotation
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

End Class
