Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class UCTabGoodsRelease
    Implements IModule

    ''' <summary>
    ''' Stays True until loadStockLocations runs from the Loaded handler, and every handler checks
    ''' it, so timer ticks, data-change events and text events that arrive before the first load do
    ''' nothing.
    ''' </summary>
    Dim isInit As Boolean = True

    Public Sub New()
        ' The culture is set on the thread before InitializeComponent, so the XAML is built with
        ' the language taken from the configuration.
        Thread.CurrentThread.CurrentCulture = New CultureInfo(Configs.BrisaTecConfig.LanguageCode)
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(Configs.BrisaTecConfig.LanguageCode)
        InitializeComponent()
        ' The grid is filled here with the False variant of the list. loadStockLocations only
        ' loads when ItemsSource is still Nothing, so if this call returns a list, the Loaded
        ' handler keeps it and skips the True variant.
        If Not IsNothing(dgLocationList) Then dgLocationList.ItemsSource = AlraVex.getStockLocationToReleaseList(False)
        AddHandler frmMain.DataChangedEvent, AddressOf handleObjectManagerEvent
        AddHandler frmMain.DatabasePeriodicCheck, AddressOf periodicCheckDatabaseForGoodsToRelease
    End Sub

    'tritt bei Timer ein
    Private Sub periodicCheckDatabaseForGoodsToRelease()
        ' Ticks that arrive before the first load are ignored.
        If Not isInit Then

            'wenn der aktuelle Thread sein Datenzugriff nicht mit dem dispatcher zugreift, muss hier mit Dispatcher.Invoke(DispatcherPriority.Normal, Sub() Me.Run()) oder Me.Dispatcher.BeginInvoke(...) gearbeitet werden (Siehe CheckDatabase)
            If Not Me.Dispatcher.CheckAccess() Then
                Try
                    Thread.Sleep(100)
                    Me.Dispatcher.Invoke(New WrongThreadDelegate(AddressOf periodicCheckDatabaseForGoodsToRelease), DispatcherPriority.Normal)
                Catch ex As ThreadInterruptedException

                End Try
            Else

                ' The grid is refreshed only while visible and with no row selected, so a periodic
                ' reload cannot drop the row the user picked for release.
                If Me.IsVisible AndAlso IsNothing(selStockLocation) Then
                    triggerActualizeData()
                End If

            End If
        End If
    End Sub

    Private Delegate Sub WrongThreadDelegate()

    ''' <summary>
    ''' A change to any of these four types reloads the grid. If the filter box is empty, the
    ''' unfiltered False list is shown; otherwise the filter search is rerun. Changes to other types
    ''' are ignored.
    ''' </summary>
    Private Sub handleObjectManagerEvent(addedOrChangedObject As BaseClassData) Implements IModule.handleObjectManagerEvent
        If Not isInit Then
            Select Case addedOrChangedObject.GetType
                Case GetType(StockLocation)
                    If String.IsNullOrEmpty(txtArticleNoFilter.Text) Then dgLocationList.ItemsSource = AlraVex.getStockLocationToReleaseList(False) Else validateArticleNoInput()
                Case GetType(StockRotation)
                    If String.IsNullOrEmpty(txtArticleNoFilter.Text) Then dgLocationList.ItemsSource = AlraVex.getStockLocationToReleaseList(False) Else validateArticleNoInput()
                Case GetType(Article)
                    If String.IsNullOrEmpty(txtArticleNoFilter.Text) Then dgLocationList.ItemsSource = AlraVex.getStockLocationToReleaseList(False) Else validateArticleNoInput()
                Case GetType(ArticleLotNumber)
                    If String.IsNullOrEmpty(txtArticleNoFilter.Text) Then dgLocationList.ItemsSource = AlraVex.getStockLocationToReleaseList(False) Else validateArticleNoInput()
            End Select
        End If
    End Sub

#Region "loading"

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.FontSize = Configs.BrisaTecConfig.ResultingFontSize
        loadStockLocations()
    End Sub

    ''' <summary>
    ''' The refresh goes through validateArticleNoInput, so the current filter text is honoured.
    ''' </summary>
    Public Sub triggerActualizeData() Implements IModule.triggerActualizeData
        validateArticleNoInput()
        LogManager.logInfo("Modul Warenfreigabe: Daten aktualisert.", True, False)
    End Sub

    ''' <summary>
    ''' The list is loaded only once, when nothing was bound yet. isInit is cleared either way,
    ''' which enables all other handlers.
    ''' </summary>
    Private Sub loadStockLocations()
        If Not IsNothing(dgLocationList) AndAlso IsNothing(dgLocationList.ItemsSource) Then
            Dim listElements As List(Of StockLocation) = AlraVex.getStockLocationToReleaseList(True)

            dgLocationList.ItemsSource = listElements
        End If

        isInit = False
    End Sub

#End Region




#Region "Review Gui"

    Private Sub cboxStockLocationList_TextChangedChanged(sender As Object, e As EventArgs) Handles txtArticleNoFilter.TextChanged, txtArticleNoFilter.KeyUp
        If Not isInit Then
            validateArticleNoInput()
        End If
    End Sub

    Private Sub txtArticleNoFilter_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles txtArticleNoFilter.KeyUp
        If Not isInit Then
            validateArticleNoInput()
        End If
    End Sub

    ''' <summary>
    ''' The grid is rebuilt from the filter box. Short input shows the full release list; otherwise
    ''' matching articles are looked up and then their locked stock locations.
    ''' </summary>
    Private Sub validateArticleNoInput()
        If Not isInit Then
            Try
                ' The grid is cleared first, so if a query throws, it stays empty and the error is
                ' only logged.
                dgLocationList.ItemsSource = Nothing

                Dim filterText = txtArticleNoFilter.Text
                ' Quotes and semicolons are stripped and the text is lowercased before it is
                ' spliced into the filter strings below.
                filterText = filterText.Replace("'", "").Replace(";", "").ToLower

                ' The length is checked on the cleaned text, which still contains any "*". For
                ' example, "ab'c" becomes "abc" (3 characters) and shows the full list, while
                ' "abc*" (4 characters) passes.
                If Not String.IsNullOrEmpty(txtArticleNoFilter.Text) AndAlso filterText.Length > 3 Then
                    'search for ArticleID
                    Dim articleList As List(Of Article) = Nothing
                    Dim stockLocationList As List(Of StockLocation) = Nothing


                    ' A "*" anywhere in the text switches to a prefix match, and every "*" is
                    ' removed. For example, "12*34" searches for ArticleNo LIKE '1234%'.
                    If txtArticleNoFilter.Text.Contains("*") Then
                        'Article prefixes should be returned as well.
                        filterText = filterText.Replace("*", "")
                        articleList = ObjectCreationManager.getListByFilter("ArticleNo LIKE '" & filterText & "%'  ", GetType(Article), Configs.BrisaTecConfig.RootNameSpace).Cast(Of Article).ToList()

                    Else 'return exact match
                        ' Without a "*", only an exact article number matches.
                        articleList = ObjectCreationManager.getListByFilter("ArticleNo = '" & filterText & "'  ", GetType(Article), Configs.BrisaTecConfig.RootNameSpace).Cast(Of Article).ToList()
                    End If

                    ' If no article matches, the grid falls back to the full release list rather
                    ' than showing an empty result.
                    If articleList.Count > 0 Then
                        'List of articles returned, resolve ids
                        stockLocationList = ObjectCreationManager.getListByFilter("ArticleID IN (" & String.Join(",", articleList.Select(Function(x) x.articleID).ToList()) & ") AND PalletLocked = 1", GetType(StockLocation), Configs.BrisaTecConfig.RootNameSpace).Cast(Of StockLocation).ToList()
                        'double check for not binding OCM behaviour
                        stockLocationList = stockLocationList.FindAll(Function(x) x.palletLocked = True)
                        dgLocationList.ItemsSource = stockLocationList
                    Else
                        dgLocationList.ItemsSource = AlraVex.getStockLocationToReleaseList(True)
                    End If

                Else
                    ' An empty filter, or one of 3 characters or fewer, shows the full release
                    ' list.
                    dgLocationList.ItemsSource = AlraVex.getStockLocationToReleaseList(True)
                End If

            Catch ex As Exception
                LogManager.logError(ex, "Failure checking selected StockLocation.", True, False)
            End Try

        End If
    End Sub

    Private Sub removeFilter()
        If Not isInit Then
            ' Clearing the text also raises TextChanged, which reruns the same search.
            txtArticleNoFilter.Text = ""
            validateArticleNoInput()
        End If
    End Sub

#End Region

#Region "Realize Gui-Input"

    ''' <summary>
    ''' The selection is copied to baseStockLocation and checked for absence, deleted state and an
    ''' already released pallet. After an OK confirmation, palletLocked is set to False and saved.
    ''' </summary>
    Private Sub btnRelease_Click(sender As Object, e As RoutedEventArgs) Handles btnRelease.Click
        If Not isInit Then
            baseStockLocation = selStockLocation
            If IsNothing(baseStockLocation) Then
                LogManager.logError(Nothing, "Warenfreigabe nicht möglich: Kein Lagerort ausgewählt.", True, False)
                Return
            ElseIf baseStockLocation.inDeletedState Then
                LogManager.logError(Nothing, "Editieren nicht möglich: " & baseStockLocation.translatedDocumentName & " wurde gelöscht.", True, False)
                Return
            End If

            If Not baseStockLocation.palletLocked Then
                LogManager.logInfo("Die Ware an Lagerort " & baseStockLocation.description & " ist bereits freigegeben.", True, False)
                Return
            End If

            If MessageBoxResult.OK = MessageBox.Show("Die Ware an Lagerort " & baseStockLocation.description & " freigeben?", "Ware freigeben", MessageBoxButton.OKCancel) Then
                Try
                    baseStockLocation.BeginEdit(baseStockLocation)
                    baseStockLocation.palletLocked = False
                    baseStockLocation.Save()
                Catch ex As Exception
                    ' If BeginEdit, the assignment or Save throws, CancelEdit reverts the pending
                    ' edit and the failure is logged.
                    baseStockLocation.CancelEdit(baseStockLocation)
                    LogManager.logError(ex, "Ware freigeben fehlgeschlagen.", True, False)
                End Try
            End If
        End If
    End Sub

#End Region

#Region "Properties"
    Private Property baseStockLocation As StockLocation
    ''' <summary>
    ''' Returns the grid's selected row only when it is a StockLocation, otherwise Nothing. The
    ''' periodic check relies on this to know whether a row is selected.
    ''' </summary>
    Private ReadOnly Property selStockLocation As StockLocation
        Get
            'Answers the selected stockLocation
            If Not IsNothing(dgLocationList) AndAlso Not IsNothing(dgLocationList.SelectedItem) AndAlso TypeOf dgLocationList.SelectedItem Is StockLocation Then
                Return dgLocationList.SelectedItem
            Else
                Return Nothing
            End If
        End Get
    End Property
#End Region


End Class
