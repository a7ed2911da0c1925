' Shows one day's incoming stock rotations in a grid, narrowed by a search text that matches
' article number or description. adaptResults is the central refresh: the constructor, Loaded,
' date changes, search key presses and the object-change event all lead to it, and it moves itself
' onto the control's dispatcher thread when called from elsewhere. The isInit flag blocks
' object-change handling and day navigation until the first Loaded has finished. The subscription
' to ObjectCreationManager.ObjectAddedOrChanged is renewed on Loaded and dropped on Unloaded.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports BrisaTec.Configs

Public Class UCGoodsArrival
    ''' <summary>
    ''' Stays True until the end of the first Loaded; while True, handleObjectManagerEvent,
    ''' goNextDay and goPreviousDay return at once.
    ''' </summary>
    Private isInit As Boolean = True
    ''' <summary>
    ''' Initializes a new instance of the <see cref="UCGoodsArrival"/> class.
    ''' </summary>
    Public Sub New()

        ' set language
        Thread.CurrentThread.CurrentCulture = New CultureInfo(BrisaTecConfig.LanguageCode)

        ' set thread language 
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(BrisaTecConfig.LanguageCode)

        InitializeComponent()

        ' Once InitializeComponent has built the named elements, the grid is filled right away and
        ' the search box gets focus.
        If (Not IsNothing(Me.dgRotations)) Then
            adaptResults()
            Me.txtArticleSearch.Focus()
        End If

        AddHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf handleObjectManagerEvent


        ' Every date change refilters the grid; goNextDay and goPreviousDay refresh through this
        ' handler.
        AddHandler Me.dpDate.SelectedDateChanged, Sub()
                                                      adaptResults()
                                                  End Sub

    End Sub

    Private Sub UCInventoryList_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' Reloads only when the grid has no source yet, so a control that is loaded again keeps
        ' its current rows.
        If (Not IsNothing(Me.dgRotations) AndAlso IsNothing(Me.dgRotations.ItemsSource)) Then
            adaptResults()
        End If
        Me.txtArticleSearch.Focus()
        ' Removing before adding leaves exactly one subscription, even though the constructor
        ' already attached one and Loaded can fire again.
        RemoveHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf handleObjectManagerEvent
        AddHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf handleObjectManagerEvent
        isInit = False
    End Sub

    Private Sub UCGoodsArrival_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf handleObjectManagerEvent
    End Sub

    ''' <summary>
    ''' Used to post handleObjectManagerEvent back to the application dispatcher with the same
    ''' argument.
    ''' </summary>
    Private Delegate Sub handleObjectManagerEventDelegate(ByVal addedOrChangedObject As BaseClassData)
    Private Sub handleObjectManagerEvent(ByVal addedOrChangedObject As BaseClassData)
        If (isInit) Then
            Return
        End If
        ' Off the UI thread, the call is queued asynchronously on the dispatcher and this call
        ' returns; the queued call then runs the logic below.
        If (Not Application.Current.Dispatcher.CheckAccess()) Then
            Try
                Application.Current.Dispatcher.BeginInvoke(New handleObjectManagerEventDelegate(AddressOf handleObjectManagerEvent), addedOrChangedObject)
            Catch ex As ThreadInterruptedException

            End Try
            Return
        End If
        ' Matches the exact runtime type, so subclasses of these types fall through unhandled.
        Select Case addedOrChangedObject.GetType()
            Case GetType(StockRotation)
                ' Only rotations with a real creation year (after 1950) in the incoming-stock
                ' state are handled; a rotation with the default date 1/1/0001 is ignored.
                If (addedOrChangedObject.createTime.Year > 1950 AndAlso CType(addedOrChangedObject, StockRotation).stateID = State.getStockRotationState(StockRotation.StockRotationTypes.IncomingStock).stateID) Then

                    ' Loads the list for the rotation's creation day with the time removed, adds
                    ' the rotation if it is missing, and shows it; adaptResults then replaces it
                    ' with the filtered list for the picker's date.
                    Dim rotList As List(Of StockRotation) = AlraVex.getStockRotationList(New Date(addedOrChangedObject.createTime.Year, addedOrChangedObject.createTime.Month, addedOrChangedObject.createTime.Day), True, False, False)
                    If (Not rotList.Contains(CType(addedOrChangedObject, StockRotation))) Then
                        rotList.Add(CType(addedOrChangedObject, StockRotation))
                    End If
                    Me.dgRotations.ItemsSource = rotList
                    adaptResults()
                End If
            ' A changed stock location also leads to a refresh of the grid for the picked day.
            Case GetType(StockLocation)
                AlraVex.getStockRotationList(dpDate.SelectedDate.Value, True, False, False)
                adaptResults()
        End Select
    End Sub
    Private Sub cboxArticleList_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)

        ' Text of at least 8 characters followed by Enter is treated as a scanned barcode and
        ' replaced by the parsed article number when the parser returns one; marking Enter handled
        ' stops it from going further.
        If (Me.txtArticleSearch.Text.Length >= 8 AndAlso e.Key() = Key.Return) Then
            Dim articleNoS As String = BarcodeHelper.parseArticleNoBarcode(Me.txtArticleSearch.Text)
            If (Not String.IsNullOrEmpty(articleNoS) AndAlso Me.txtArticleSearch.Text <> articleNoS) Then
                Me.txtArticleSearch.Text = articleNoS
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Lets adaptResults re-run itself synchronously on the control's dispatcher.
    ''' </summary>
    Public Delegate Sub WrongThreadDelegate()
    ''' <summary>
    ''' Adapts the Results of the StockRotation list of the control.
    ''' /// </summary>
    Private Sub adaptResults()
        Try
            ' Called from another thread, it waits 100 ms, then runs itself on the dispatcher and
            ' returns, so the body only ever runs on the UI thread.
            If (Not Me.Dispatcher.CheckAccess()) Then
                Try
                    Thread.Sleep(100)
                    Me.Dispatcher.Invoke(New WrongThreadDelegate(AddressOf adaptResults), DispatcherPriority.Normal)

                Catch ex As ThreadInterruptedException

                End Try
                Return
            End If

            ' Guarantees a date for the .Value reads below; after the constructor has attached its
            ' handler, this assignment also raises SelectedDateChanged and a nested refresh.
            If (IsNothing(Me.dpDate.SelectedDate)) Then
                Me.dpDate.SelectedDate = Date.Today
            End If

            ' Apostrophes and semicolons are removed and case is ignored, so "AB'12" searches for
            ' "ab12".
            Dim articleSearchFilter As String = Me.txtArticleSearch.Text.Replace("'", "").Replace(";", "").ToLower()

            Dim rotations As List(Of StockRotation) = AlraVex.getStockRotationList(dpDate.SelectedDate.Value, True, False, False)

            If (Not String.IsNullOrEmpty(articleSearchFilter)) Then
                ' The day range is half-open: for the 5th, times from 00:00 on the 5th count, but
                ' 00:00 on the 6th does not.
                rotations = rotations.FindAll(Function(rot As StockRotation) (rot.createTime >= Me.dpDate.SelectedDate.Value AndAlso rot.createTime < Me.dpDate.SelectedDate.Value.AddDays(1)) AndAlso (rot.article.articleNo.ToLower().Contains(articleSearchFilter) _
                                     OrElse rot.article.description.ToLower().Contains(articleSearchFilter)))
            Else
                rotations = rotations.FindAll(Function(rot As StockRotation) (rot.createTime >= Me.dpDate.SelectedDate.Value AndAlso rot.createTime < Me.dpDate.SelectedDate.Value.AddDays(1)))

            End If

            Me.dgRotations.ItemsSource = rotations
        Catch ex As Exception
            ' Any failure is logged and the grid keeps its previous rows.
            LogManager.logError(ex, "Failure checking adapting StockRotations.", True)
        End Try

    End Sub
    ''' <summary>
    ''' Handles the KeyUp event of the txtArticleSearch control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="KeyEventArgs"/> instance containing the event data.</param>
    Private Sub txtArticleSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles txtArticleSearch.KeyUp

        ' The grid is refiltered on every key release.
        adaptResults()

        ' Enter with no matching rows logs a warning that the article was not found.
        If (e.Key() = Key.Return) Then
            If (dgRotations.Items.Count = 1 AndAlso Not IsNothing(dgRotations.SelectedItem)) Then
            ElseIf (dgRotations.Items.Count = 0) Then
                LogManager.logWarning("Artikel nicht gefunden.", True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Goes the next Day
    ''' </summary>
    Private Sub goNextDay()
        ' An empty picker starts from today before moving one day; AddDays rolls across months, so
        ' 31 January becomes 1 February, and the date-change handler refreshes the grid.
        If (isInit) Then
            Return
        End If
        If (IsNothing(Me.dpDate.SelectedDate)) Then
            Me.dpDate.SelectedDate = Date.Today
        End If
        Me.dpDate.SelectedDate = Me.dpDate.SelectedDate.Value.AddDays(1)
    End Sub
    ''' <summary>
    ''' Goes the Previous Day
    ''' </summary>
    Private Sub goPreviousDay()
        ' Mirrors goNextDay, moving one day back, for example from 1 March to the last day of
        ' February.
        If (isInit) Then
            Return
        End If
        If (IsNothing(Me.dpDate.SelectedDate)) Then
            Me.dpDate.SelectedDate = Date.Today
        End If
        Me.dpDate.SelectedDate = Me.dpDate.SelectedDate.Value.AddDays(-1)
    End Sub
End Class
