' A WPF user control that lists stock rotation records in a grid, either for one selected date or
' filtered by article or stock location text. Every refresh goes through adaptResults, which picks
' one of three AlraVex queries and passes the incoming, outgoing and stocktaking checkbox states.
' The isInit flag blocks refreshes until the Loaded handler has run. After that, the grid reloads
' on date changes, on Enter in either search box, on the IModule refresh call and on
' ObjectCreationManager change events.
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Threading
Imports System.Globalization
Imports BrisaTec.Configs

Public Class UCTabStockRotation
    Inherits UserControl
    Implements IModule

    Private Delegate Sub handleObjectManagerEventDelegate(addedOrChangedObject As BaseClassData)

    ''' <summary>
    ''' Starts True so adaptResults and the change-event handler do nothing until Loaded clears it.
    ''' </summary>
    Dim isInit As Boolean = True

    Public Sub New()
        ' Dieser Aufruf ist erforderlich.
        Thread.CurrentThread.CurrentCulture = New CultureInfo(BrisaTecConfig.LanguageCode)
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(BrisaTecConfig.LanguageCode)
        InitializeComponent()
        If Not IsNothing(dgRotations) Then
            ' isInit is still True here, so this call returns at once without querying.
            adaptResults()
            txtArticleSearch.Focus()
        End If
        AddHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf handleObjectManagerEvent
        ' Any date change reloads the grid through this lambda, including the ones made by
        ' goNextDay and goPreviousDay.
        AddHandler dpDate.SelectedDateChanged, Sub(s, a) adaptResults()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub UCInventoryList_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        FontSize = BrisaTecConfig.ResultingFontSize
        If Not IsNothing(dgRotations) Then
            isInit = False
            adaptResults()
        End If
        txtArticleSearch.Focus()
        isInit = False
        ' Removing before adding leaves a single subscription even though the constructor already
        ' added one and Loaded can run again after Unloaded.
        RemoveHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf handleObjectManagerEvent
        AddHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf handleObjectManagerEvent
    End Sub

    Private Sub UCTabStockRotation_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf handleObjectManagerEvent
    End Sub

    Private Sub handleObjectManagerEvent(addedOrChangedObject As BaseClassData) Implements IModule.handleObjectManagerEvent
        If Not isInit Then
            ' Events raised on other threads are posted asynchronously to the application
            ' dispatcher, where this method runs again and passes CheckAccess.
            If Not Application.Current.Dispatcher.CheckAccess() Then
                Try
                    Application.Current.Dispatcher.BeginInvoke(New handleObjectManagerEventDelegate(AddressOf handleObjectManagerEvent), addedOrChangedObject)
                Catch ex As System.Threading.ThreadInterruptedException
                End Try
            Else
                adaptResults()
            End If
        End If
    End Sub

    ''' <summary>
    ''' On Enter with at least 8 characters, the text is replaced by the article number parsed from
    ''' the barcode. If the parse yields nothing, the text stays unchanged, but Enter is consumed
    ''' either way.
    ''' </summary>
    Private Sub cboxArticleList_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' This is used to cope with direct article barcodes.
        If txtArticleSearch.Text.Length >= 8 AndAlso e.Key = Key.Enter Then
            Dim barcodeArticleNo As String = BarcodeHelper.parseArticleNoBarcode(txtArticleSearch.Text)
            If Not String.IsNullOrEmpty(barcodeArticleNo) Then
                If Not txtArticleSearch.Text = barcodeArticleNo Then txtArticleSearch.Text = barcodeArticleNo
            End If
            e.Handled = True
        End If
    End Sub

    Public Delegate Sub WrongThreadDelegate()

    Private Sub adaptResults()
        Try
            If isInit Then Exit Sub
            If Not IsLoaded Then Exit Sub
            ' Off the UI thread, it waits 100 ms and then calls itself synchronously on the
            ' control's dispatcher.
            If Not Me.Dispatcher.CheckAccess() Then
                Try
                    Thread.Sleep(100)
                    Dispatcher.Invoke(New WrongThreadDelegate(AddressOf adaptResults), DispatcherPriority.Normal)
                Catch ex As System.Threading.ThreadInterruptedException
                End Try
            Else
                If IsNothing(dpDate) Then Exit Sub
                ' Setting a missing date raises SelectedDateChanged, which runs adaptResults once
                ' more before this call continues.
                If IsNothing(dpDate.SelectedDate) Then dpDate.SelectedDate = Date.Today
                ' Apostrophes and semicolons are stripped and the text is lowercased, so "O'Neil;"
                ' becomes "oneil".
                Dim lCaseSearch As String = txtArticleSearch.Text.Replace("'", "").Replace(";", "").ToLower()
                Dim lCaseSearchLocations As String = txtStockLocationSearch.Text.Replace("'", "").Replace(";", "").ToLower()
                Dim lArticles As List(Of StockRotation)
                ' Article text wins over location text. Only when both are empty is the date-based
                ' query used.
                If String.IsNullOrEmpty(lCaseSearch) AndAlso String.IsNullOrEmpty(lCaseSearchLocations) Then
                    lArticles = AlraVex.getStockRotationList(dpDate.SelectedDate.Value, chkIncoming.IsChecked.Value, chkOutgoing.IsChecked.Value, chkStockTaking.IsChecked.Value)
                ElseIf Not String.IsNullOrEmpty(lCaseSearch) Then
                    lArticles = AlraVex.getStockRotationListByArticleNameQuery(lCaseSearch, chkIncoming.IsChecked.Value, chkOutgoing.IsChecked.Value, chkStockTaking.IsChecked.Value)
                Else
                    lArticles = AlraVex.getStockRotationListByLocationNameQuery(lCaseSearchLocations, chkIncoming.IsChecked.Value, chkOutgoing.IsChecked.Value, chkStockTaking.IsChecked.Value)
                End If
                dgRotations.ItemsSource = lArticles
            End If
        Catch ex As Exception
            ' On any failure, the grid keeps its previous ItemsSource.
            LogManager.logError(ex, "Failure checking adapting StockRotations.")
        End Try
    End Sub

    Private Sub txtArticleSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles txtArticleSearch.KeyUp
        If e.Key = Key.Enter Then
            ' Clearing the location box keeps the two filters from being mixed in later refreshes.
            If Not String.IsNullOrEmpty(txtStockLocationSearch.Text) Then
                txtStockLocationSearch.Text = ""
                txtArticleSearch.Focus()
            End If
            adaptResults()
            ' The warning is logged only when the refreshed grid is empty.
            If Not (dgRotations.Items.Count = 1 AndAlso Not IsNothing(dgRotations.SelectedItem)) Then
                If dgRotations.Items.Count = 0 Then LogManager.logWarning("Artikel nicht gefunden.")
            End If
        End If
    End Sub

    Private Sub txtStockLocationSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles txtStockLocationSearch.KeyUp
        If e.Key = Key.Enter Then
            ' Clearing the article box is required here, because otherwise adaptResults would run
            ' the article query instead of the location query.
            If Not String.IsNullOrEmpty(txtArticleSearch.Text) Then
                txtArticleSearch.Text = ""
                txtStockLocationSearch.Focus()
            End If
            adaptResults()
            If Not (dgRotations.Items.Count = 1 AndAlso Not IsNothing(dgRotations.SelectedItem)) Then
                If dgRotations.Items.Count = 0 Then LogManager.logWarning("Lagerort nicht gefunden.")
            End If
        End If
    End Sub

    Public Sub triggerActualizeData() Implements IModule.triggerActualizeData
        adaptResults()
        LogManager.logInfo("Modul Lagerbewegung: Daten aktualisert.")
    End Sub

    ''' <summary>
    ''' Both search boxes are cleared so the refresh uses the date query. Stepping the date then
    ''' triggers that refresh, for example 31 March becomes 1 April.
    ''' </summary>
    Private Sub goNextDay()
        If Not isInit Then
            If IsNothing(dpDate.SelectedDate) Then dpDate.SelectedDate = Date.Today
            txtArticleSearch.Text = ""
            txtStockLocationSearch.Text = ""
            dpDate.SelectedDate = dpDate.SelectedDate.Value.AddDays(1)
        End If
    End Sub

    Private Sub goPreviousDay()
        If Not isInit Then
            If IsNothing(dpDate.SelectedDate) Then dpDate.SelectedDate = Date.Today
            txtArticleSearch.Text = ""
            txtStockLocationSearch.Text = ""
            ' Same as goNextDay but one day back, for example 1 January becomes 31 December of the
            ' previous year.
            dpDate.SelectedDate = dpDate.SelectedDate.Value.AddDays(-1)
        End If
    End Sub

End Class
