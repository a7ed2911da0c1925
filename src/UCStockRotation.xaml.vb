' Shows stock rotations in a data grid, filtered either by the picked date or by an article-name
' search, plus the incoming, outgoing and stock-taking check boxes. adaptResults is the single
' refresh path: the date picker, Enter in the search box, Loaded and object-manager events all
' lead to it, and it moves itself onto the UI thread when needed. The isInit flag blocks every
' refresh until Loaded clears it. The ObjectAddedOrChanged subscription is made in the
' constructor, renewed on Loaded and dropped on Unloaded.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports BrisaTec.Configs

Public Class UCStockRotation

    ''' <summary>
    ''' Starts True so that refreshes raised while the control is being built return at once; Loaded
    ''' sets it False.
    ''' </summary>
    Private isInit As Boolean = True

    Private Delegate Sub handleObjectManagerEventDelegate(ByVal addedOrChangedObject As BaseClassData)


    Public Delegate Sub WrongThreadDelegate()


#Region " Init UserControl "

    Public Sub New()

        ' This call is required by the designer.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(BrisaTecConfig.LanguageCode)
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(BrisaTecConfig.LanguageCode)
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If Not IsNothing(dgRotations) Then
            ' isInit is still True here, so this call returns at once; the first real query
            ' happens in Loaded.
            adaptResults()
            txtArticleSearch.Focus()
        End If

        AddHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf handleObjectManagerEvent
        ' Every later SelectedDateChanged re-queries, including the ones raised when the code
        ' itself sets SelectedDate.
        AddHandler dpDate.SelectedDateChanged, AddressOf adaptResults

    End Sub

    Private Sub UCInventoryList_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        Me.FontSize = BrisaTecConfig.ResultingFontSize

        ' set focus (scanner should enter text inside text box)
        If Not IsNothing(dgRotations) Then
            If IsNothing(dgRotations.ItemsSource) Then
                ' Cleared before the call because adaptResults exits while isInit is True.
                isInit = False
                adaptResults()
            End If
        End If
        txtArticleSearch.Focus()
        isInit = False

        ' Removing first keeps a single subscription when Loaded runs after the constructor or
        ' again after an Unloaded.
        RemoveHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf handleObjectManagerEvent
        AddHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf handleObjectManagerEvent

    End Sub

    Private Sub UCStockRotation_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded

        RemoveHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf handleObjectManagerEvent

    End Sub

#End Region

    Private Sub handleObjectManagerEvent(ByVal addedOrChangedObject As BaseClassData)

        If isInit Then Exit Sub

        ' check if on right thread
        If Not Application.Current.Dispatcher.CheckAccess() Then

            Try
                ' Re-queues this same method on the UI thread without waiting; the current call
                ' then ends.
                Application.Current.Dispatcher.BeginInvoke(New handleObjectManagerEventDelegate(AddressOf handleObjectManagerEvent), addedOrChangedObject)
            Catch ex As ThreadInterruptedException
                ' Try again on correct thread
            End Try

            Exit Sub

        End If

        If TypeOf addedOrChangedObject Is StockRotation Then

            ' changes stockrotation-liste
            If addedOrChangedObject.createTime > Date.Today.AddDays(-1) Then

                adaptResults()

            End If

            Return

        End If

        If TypeOf addedOrChangedObject Is StockLocation Then

            ' StockLocation changes are ignored here.
            Return

        End If

    End Sub

#Region " Listview events "

    Private Sub cboxArticleList_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        ' A text of 8 or more characters on Enter is treated as a possible barcode and replaced by
        ' the parsed article number when that number differs.
        If txtArticleSearch.Text.Length >= 8 AndAlso
           e.Key = Key.Enter Then

            ' replace content with articleNo if results contains barcode
            Dim parsedBarcode As String = BarcodeHelper.parseArticleNoBarcode(txtArticleSearch.Text)

            ' set parsed article No
            If Not String.IsNullOrEmpty(parsedBarcode) AndAlso
                txtArticleSearch.Text <> parsedBarcode Then

                txtArticleSearch.Text = parsedBarcode

            End If

            e.Handled = True

        End If

    End Sub

#End Region

    Private Sub adaptResults()

        Try

            If isInit Then Exit Sub

            If Not Dispatcher.CheckAccess() Then

                Try
                    ' Waits 100 ms, then runs adaptResults synchronously on the UI thread and
                    ' leaves this call.
                    Thread.Sleep(100)
                    Dispatcher.Invoke(New WrongThreadDelegate(AddressOf adaptResults), System.Windows.Threading.DispatcherPriority.Normal)
                Catch ex As ThreadInterruptedException
                    ' Try again on correct thread
                End Try

                Exit Sub

            End If

            If IsNothing(dpDate) Then
                Exit Sub
            ElseIf IsNothing(dpDate.SelectedDate) Then
                ' Defaults to today; this assignment raises SelectedDateChanged and so re-enters
                ' adaptResults.
                dpDate.SelectedDate = Date.Today
            End If

            ' Strips apostrophes and semicolons and lowercases, so "O'Neil;" becomes "oneil".
            Dim searchString As String = txtArticleSearch.Text.Replace("'", "").Replace(";", "").ToLower
            Dim stockRotations As List(Of StockRotation)
            ' An empty search lists the selected day; any search text runs the article-name query,
            ' which takes no date.
            If String.IsNullOrEmpty(searchString) Then
                stockRotations = AlraVex.getStockRotationList(dpDate.SelectedDate.Value,
                                                                                 chkIncoming.IsChecked.Value,
                                                                                 chkOutgoing.IsChecked.Value,
                                                                                 chkStockTaking.IsChecked.Value)
            Else
                stockRotations = AlraVex.getStockRotationListByArticleNameQuery(searchString,
                                                                                                   chkIncoming.IsChecked.Value,
                                                                                                   chkOutgoing.IsChecked.Value,
                                                                                                   chkStockTaking.IsChecked.Value)
            End If
            ' The grid gets a new list on each run.
            dgRotations.ItemsSource = stockRotations

        Catch ex As Exception

            ' Any failure is logged and the grid keeps its previous items.
            LogManager.logError(ex, "Failure checking adapting StockRotations.", True)

        End Try


    End Sub

    Private Sub txtArticleSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles txtArticleSearch.KeyUp

        ' Article found?
        If e.Key = Key.Enter Then

            adaptResults()

            If dgRotations.Items.Count = 1 AndAlso
               Not IsNothing(dgRotations.SelectedItem) Then

            ElseIf dgRotations.Items.Count = 0 Then

                ' Reached when the query returned no rows.
                LogManager.logWarning("Artikel nicht gefunden.", True)

            End If

        End If

    End Sub

    Private Sub goNextDay()

        If isInit Then Exit Sub
        If IsNothing(dpDate.SelectedDate) Then
            dpDate.SelectedDate = Date.Today
        End If
        ' Clearing the search makes the refresh use the date query; the new date then fires
        ' SelectedDateChanged. With no date set, today is chosen first, so the result is tomorrow.
        txtArticleSearch.Text = ""
        dpDate.SelectedDate = dpDate.SelectedDate.Value.AddDays(1)

    End Sub

    Private Sub goPreviousDay()

        If isInit Then Exit Sub
        If IsNothing(dpDate.SelectedDate) Then
            dpDate.SelectedDate = Date.Today
        End If
        txtArticleSearch.Text = ""
        dpDate.SelectedDate = dpDate.SelectedDate.Value.AddDays(-1)

    End Sub

End Class
