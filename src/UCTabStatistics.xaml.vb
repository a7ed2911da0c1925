' Builds a WPF tab that lists SQL Server views of the stat schema and stored procedures of the exe
' schema as tree nodes, loads the chosen view or procedure result into a DataGrid, and lets the
' user narrow results through filter controls. Both tree builders fetch object names, pull
' MS_Description and MS_Tooltip extended properties in one batch, and hang names that carry an
' underscore prefix under a group node. Selecting a node goes through treeViewItemSelected to
' loadDatabaseView for views, or to createParameterFilters for procedures. Filter controls keep an
' SQL fragment with a {TEXT} placeholder in their Tag. fillPlaceholder fills it before
' actualizeFilter joins the fragments into a WHERE clause, or RecursiveGetFilter joins them into
' EXEC arguments. Each grid's Tag holds the bare object name that reloads, printing and export
' read back.
Imports BrisaTec.AbleObjects
Imports BrisaTec.DBs
Imports BrisaTec.VorlagenFactory
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media

''' <summary>
''' Acts as a host module through IModule: a data refresh request clears both trees, while
''' object-manager notifications are accepted and ignored.
''' </summary>
Public Class UCTabStatistics
    Implements IModule

    ''' <summary>
    ''' Shared across every instance of the control. Me_Loaded overwrites it from the current
    ''' connection string, and getTableTranslationAndTooltip uses it to qualify
    ''' sys.extended_properties, so it must be set before the first tree read.
    ''' </summary>
    Private Shared DBNAME As String = "BrisaTec"

#Region "Propertys"

    ''' <summary>
    ''' list of filters to be applied on the current statistics 
    ''' table columnName = param
    ''' </summary>
    ''' <remarks></remarks>
    Private filtersToApply As New List(Of String)

    'Platzhalter für Filter;
    Private Const PLACEHOLDER_TEXT As String = "{TEXT}"

    ''' <summary>
    ''' Set on the first Loaded event that finds the statistics tree unread, so later Loaded events
    ''' do not read the views again.
    ''' </summary>
    Private _initialized As Boolean = False
    ''' <summary>
    ''' Node tags are these prefixes plus a dot and the object name, e.g.
    ''' "Statistics.Views.Offers_Open". The load and execute code strips the prefix to get the
    ''' object name, while DisplayPanel collapses the tag to the prefix to pick a tab.
    ''' </summary>
    Private Const tagViewPrefix As String = "Statistics.Views"
    ''' <summary>
    ''' Procedure nodes use the same tag scheme. Everything up to the last dot is cut before use, so
    ''' "Statistics.Procedures.Summary" becomes "Summary".
    ''' </summary>
    Private Const tagProcedurePrefix As String = "Statistics.Procedures"

    ''' <summary>
    ''' Group nodes built during the current tree read. Each read clears the list, uses it to find
    ''' an existing parent by tag, and afterwards sorts every group's children through it.
    ''' </summary>
    Private statisticsGroupTviList As New List(Of TreeViewItem)()
    Private proceduresGroupTviList As New List(Of TreeViewItem)()

    ''' <summary>
    ''' Cell styles for generated grid columns. readStyles looks them up once and replaces missing
    ''' resources with plain alignment styles; onAutoGeneratingColumn assigns them.
    ''' </summary>
    Private styleLeft As Style
    Private styleCenter As Style
    Private styleRight As Style
    ''' <summary>
    ''' Accumulator for RecursiveGetFilter. executeSelectedProcedure resets it before each walk, and
    ''' every filled input appends its fragment followed by ", ".
    ''' </summary>
    Private FilterString As String = ""

#End Region

#Region "Privates"

    ''' <summary>
    ''' Names of the DataSet tables that getTableTranslationAndTooltip fills, and the alias of the
    ''' extended-property value column that both tree builders read back.
    ''' </summary>
    Private Const TB_DESCRIPTION As String = "TB_DESCRIPTION"
    Private Const TB_TOOLTIP As String = "TB_TOOLTIP"
    Private Const COL_TRANSLATION As String = "COL_TRANSLATION"

    ''' <summary>
    ''' threshold for number of results (top..)
    ''' if more results are in sight show message
    ''' </summary>
    ''' <remarks></remarks>
    Private thresholdForPrompt As Integer = 10000

    ''' <summary>
    ''' printfilter saved in plain language
    ''' </summary>
    ''' <remarks></remarks>
    Private printFilter As String = ""

    ''' <summary>
    ''' Feeds cboOrderByColumn1: the key is the raw database column name and the value is its
    ''' translated caption. onColumnsGenerated fills it and hideFilters empties it. Adding a name
    ''' twice throws inside an empty catch, so each name appears once.
    ''' </summary>
    Private dictOrderByColumns As New Dictionary(Of String, String)

#End Region

#Region "Constructor"

    Public Sub New()

        InitializeComponent()

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Runs on every Loaded event. DBNAME is refreshed each time, but the view tree is read only
    ''' once, and only while it still holds no more than one child; ribbon adaptation and style
    ''' lookup run on every load.
    ''' </summary>
    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try
            'initialize connectiondependent variables
            DBNAME = BrisaTec.DBs.DataBaseManager.DBName(Configs.BrisaTecConfig.ConnectionString)
            ' Items.Count <= 1 means unread because readAndFilterDatabaseStatistics leaves the
            ' search-results node as a child even after clearing.
            If _initialized = False AndAlso tviDatabaseStatistics.Items.Count <= 1 Then
                _initialized = True

                readDatabaseStatistics()
            End If

            adaptRibbonMenu()
            readStyles()
        Catch ex As Exception
            LogManager.logError(ex, "Fehler beim Laden der Statistiken.", True, False)
        End Try

    End Sub


    ''' <summary>
    ''' Resolves the three cell styles from resources only while any of them is still Nothing. Each
    ''' one still missing afterwards gets a bare style that sets only HorizontalAlignment, so
    ''' columns generated afterwards receive a non-Nothing style.
    ''' </summary>
    Private Sub readStyles()

        If IsNothing(styleLeft) OrElse IsNothing(styleCenter) OrElse IsNothing(styleRight) Then
            styleLeft = TryFindResource("BaseStyle.DatagridCell.Statistics.Left")
            styleCenter = TryFindResource("BaseStyle.DatagridCell.Statistics.Center")
            styleRight = TryFindResource("BaseStyle.DatagridCell.Statistics.Right")
        End If

        If IsNothing(styleLeft) Then
            styleLeft = New Style
            styleLeft.Setters.Add(New Setter(HorizontalAlignmentProperty, HorizontalAlignment.Left))
        End If
        If IsNothing(styleCenter) Then
            styleCenter = New Style
            styleCenter.Setters.Add(New Setter(HorizontalAlignmentProperty, HorizontalAlignment.Center))
        End If
        If IsNothing(styleRight) Then
            styleRight = New Style
            styleRight.Setters.Add(New Setter(HorizontalAlignmentProperty, HorizontalAlignment.Right))
        End If

    End Sub

    ''' <summary>
    ''' Dispatches ribbon clicks by the sender's Name, comparing both sides in upper case so the
    ''' match ignores case. The refresh button clears both trees and marks the event handled; other
    ''' names leave the event unhandled.
    ''' </summary>
    Public Sub HandleRibbonButtonEvent(ByVal sender As Object, e As RoutedEventArgs)

        Try
            Dim activeDataGrid As System.Windows.Controls.DataGrid = dgDatabaseView

            If dgDatabaseViewProc.IsVisible Then
                activeDataGrid = dgDatabaseViewProc
            End If

            ' Skips when there is no sender or the event is already handled. sender is late-bound,
            ' so a sender without a Name member raises an exception that lands in the catch.
            If Not (IsNothing(sender) Or e.Handled) AndAlso Not String.IsNullOrEmpty(sender.Name) Then

                'depending on the name of the sender (equal to name of linkbutton) reacte on event
                Dim ribbonButtonName As String = sender.Name.ToString().ToUpper()
                If ribbonButtonName = "RbbtnStatisticsRefresh".ToUpper() Then
                    refreshContent()
                    e.Handled = True
                ElseIf ribbonButtonName = "RbbtnPreviewStatistics".ToUpper() Then
                ElseIf ribbonButtonName = "RbbtnPintStatistics".ToUpper() Then
                Else
                End If
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Failed handling ribbonbuttontype", True, False)
        End Try

    End Sub


    ''' <summary>
    ''' The print, preview and PDF entry points all go through printOrPreviewStatistic and differ
    ''' only in the preview flag and the print type.
    ''' </summary>
    Public Sub printStatistic()
        printOrPreviewStatistic(False, SelsaRen.PrintType.Print)
    End Sub

    Public Sub previewStatistic()
        printOrPreviewStatistic(True, SelsaRen.PrintType.Print)
    End Sub

    Public Sub pdfStatistic()
        printOrPreviewStatistic(False, SelsaRen.PrintType.PDF)
    End Sub




    ''' <summary>
    ''' Turns the WHERE text saved by the last view load into a readable description, then hands the
    ''' view name, description and caption to the print manager. Field tokens become
    ''' "{&lt;view&gt;.&lt;field&gt;}" using the statistics grid's Tag. Compare, and, and or tokens
    ''' are padded with spaces, and value tokens show SQL % wildcards as *. Tokens of any other kind
    ''' are dropped.
    ''' </summary>
    Private Sub printOrPreviewStatistic(previewOnly As Boolean, printType As SelsaRen.PrintType)

        Dim printDescription As String = ""
        If Not String.IsNullOrEmpty(printFilter) Then
            ' Create a new Tokenizer
            Dim t As New Tokenizer(printFilter)

            ' Tokenize the text
            Dim tokens As IEnumerable(Of Token) = t.Tokenize()

            ' Loop through and display the token types
            For Each token As Token In tokens
                If TypeOf (token) Is FieldToken Then
                    printDescription += "{" & dgDatabaseView.Tag & "." & token.ToString() & "}"
                ElseIf TypeOf (token) Is CompareToken Then
                    printDescription += " " + token.ToString() + " "
                ElseIf TypeOf (token) Is ValueToken Then
                    printDescription += token.ToString.Replace("%", "*")
                ElseIf TypeOf (token) Is AndToken Or TypeOf (token) Is OrToken Then
                    printDescription += " " + token.ToString() + " "
                End If
            Next
        End If

        ' Grids over 500 rows ask for confirmation first, and Cancel aborts before any print call.
        ' The count comes from the statistics grid, not the procedure grid.
        If dgDatabaseView.Items.Count > 500 AndAlso MessageBoxResult.Cancel = MessageBox.Show("Die Statistik enthält " + dgDatabaseView.Items.Count.ToString() + " Einträge, sind Sie sicher?", "Hohe Anzahl Einträge", MessageBoxButton.OKCancel) Then
            Exit Sub
        End If

        If Not IsNothing(dgDatabaseView) AndAlso Not IsNothing(dgDatabaseView.Tag) Then
            ' A False result from the print manager means no output could be produced for this
            ' view. The user is told that each printable statistic needs its own report layout.
            If Not BrisaTec.SelsaRen.PrintManager.PrintStatistics(dgDatabaseView.Tag, printDescription, lblCaptionStat.Content, previewOnly, printType) Then
                LogManager.logInfoMessageBox("Die Statistik-Druckvorschau '" + dgDatabaseView.Tag.ToString() + "' konnte nicht erstellt werden. " + Environment.NewLine +
                                                    "Für jede Statistik, die gedruckt werden soll, muss ein separater Report (Ausdruck) vorhanden sein.", "Info", True, True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes the grid of the selected tab to a CSV file in the configured export folder. The file
    ''' name is a tab-specific prefix, then the caption text before its first colon, then an
    ''' underscore and a day.month.year_hour.minute stamp. A caption "Lager: 40 Ergebnisse"
    ''' therefore gives "Statistik-Lager_&lt;stamp&gt;.csv".
    ''' </summary>
    Private Sub exportStatisticsToCSV()

        Dim dtNow As String = DateTime.Now.ToString("dd.MM.yyyy_HH.mm")

        Dim activeDataGrid As DataGrid = Nothing
        Dim fileName As String = ""
        If tbDatabaseStatistics.IsSelected Then
            activeDataGrid = dgDatabaseView
            ' A caption without a colon adds nothing, leaving only the "Statistik-" prefix.
            fileName = "Statistik-" + (If(Not String.IsNullOrEmpty(lblCaptionStat.Content) AndAlso lblCaptionStat.Content.ToString().Contains(":"), lblCaptionStat.Content.ToString().Split(":")(0), ""))

        ElseIf tbDatabaseProcedures.IsSelected Then
            activeDataGrid = dgDatabaseViewProc
            fileName = "Prozedur-" + (If(Not String.IsNullOrEmpty(lblCaptionProc.Content) AndAlso lblCaptionProc.Content.ToString().Contains(":"), lblCaptionProc.Content.ToString().Split(":")(0), ""))
        End If

        ' Two kinds of view get fixed file names regardless of the caption. The tag match ignores
        ' case, and when a tag holds both words the later StockRotation check wins.
        Dim tagVal As String = activeDataGrid.Tag
        If Not String.IsNullOrEmpty(tagVal) Then
            If tagVal.ToUpper().Contains("InventoryValuation".ToUpper()) Then
                fileName = "filling_degree"
            End If
            If tagVal.ToUpper().Contains("StockRotation".ToUpper()) Then
                fileName = "warehouse_movement"
            End If
        End If

        ' An empty grid writes no file and only logs an info message.
        If activeDataGrid.Items.Count() > 0 Then
            HelperClasses.CSVHelper.exportDataToCSV(activeDataGrid, fileName + "_" + dtNow + ".csv", SystemOptionsManager.CSVExportPath)
        Else
            LogManager.logInfo("Keine exportierbaren Daten in der Statistik/Prozedur vorhanden.", True, False)
        End If

    End Sub

    ''' <summary>
    ''' Collects the distinct non-null values of one column over all rows of the statistics grid and
    ''' returns them as ";column=value" pairs in row order. For example, values 5, 7, 5 in column Id
    ''' give ";Id=5;Id=7". The result starts with a separator and is empty when the grid has no
    ''' rows. A missing column or other failure is logged at debug level, and whatever was built so
    ''' far is returned.
    ''' </summary>
    Private Function getIDString(columnName As String) As String

        Dim result As String = String.Empty

        Try

            Dim idList As New List(Of String)
            If Not IsNothing(dgDatabaseView) AndAlso Not IsNothing(dgDatabaseView.Items) Then
                For Each oneRow As DataRowView In dgDatabaseView.Items
                    If Not IsDBNull(oneRow(columnName)) AndAlso Not idList.Contains(oneRow(columnName)) Then
                        idList.Add(oneRow(columnName))
                    End If
                Next

                For Each singleID As String In idList
                    result += ";" + columnName + "=" + singleID
                Next

            End If
        Catch ex As Exception
            LogManager.logDebug("Error getting IDList Of statistic Using columnName " + columnName + "." + Environment.NewLine + ex.Message, True, Nothing)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Clears and collapses both trees, which also removes the search-results node, and empties the
    ''' search box. The tree readers treat a tree with at most one child as unread, so their next
    ''' call rebuilds it even without doReload.
    ''' </summary>
    Protected Sub refreshContent()

        tviDatabaseStatistics.Items.Clear()
        tviDatabaseStatistics.IsExpanded = False
        tviDatabaseExecutables.Items.Clear()
        tviDatabaseExecutables.IsExpanded = False
        txtSearchStatistics.Text = ""

    End Sub

    ''' <summary>
    ''' IModule.triggerActualizeData override
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub triggerActualizeData() Implements IModule.triggerActualizeData

        ' A refresh request from the host only clears the trees; rebuilding waits for the next
        ' read.
        Me.refreshContent()

    End Sub

    ''' <summary>
    ''' Accepts the changed object and does nothing, so object-manager notifications leave the tab
    ''' as it is.
    ''' </summary>
    Protected Sub emptysub(addedOrChangedObject As BaseClassData)
    End Sub

    ''' <summary>
    ''' IModule.handleObjectManagerEvent override
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub handleObjectManagerEvent(addedOrChangedObject As BaseClassData) Implements IModule.handleObjectManagerEvent
        emptysub(addedOrChangedObject)
    End Sub

    Protected Sub OpenToolbarSearch(sender As Object, e As RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Reads the procedure tree without a search term and without forcing a rebuild.
    ''' </summary>
    Private Sub readDatabaseExecutableProcedures()
        readAndFilterDatabaseExecutableProcedures(Nothing, False)
    End Sub


    ''' <summary>
    ''' Builds the procedure tree from the routines of the exe schema. When the tree holds more than
    ''' one child and doReload is False, only the group list is cleared and the tree expanded.
    ''' Otherwise the tree is cleared and rebuilt, leaving out names whose displayed header does not
    ''' contain searchFilter, compared without case. Names with an underscore go under a bold blue
    ''' group node named after the part before the first underscore.
    ''' </summary>
    Private Sub readAndFilterDatabaseExecutableProcedures(searchFilter As String, doReload As Boolean)

        Try
            ' The group list is cleared even when no rebuild follows, so it describes only groups
            ' created by this call.
            proceduresGroupTviList.Clear()
            If Not tviDatabaseExecutables.IsExpanded Then
                tviDatabaseExecutables.IsExpanded = True
            End If

            If tviDatabaseExecutables.Items.Count <= 1 OrElse doReload Then
                tviDatabaseExecutables.Items.Clear()
                Dim procedureList As DataTable = DBs.DataBaseManager.getProcedureList(Configs.BrisaTecConfig.ConnectionString)
                If Not IsNothing(procedureList) Then

                    ' Each name is wrapped in single quotes so the list can be joined straight
                    ' into the IN clause of getTableTranslationAndTooltip; the quotes are removed
                    ' again per name below. Offers_Open becomes 'Offers_Open'.
                    Dim procedureNameList As List(Of String) = (From x In procedureList.Select("ROUTINE_TYPE = 'PROCEDURE' AND ROUTINE_SCHEMA = '" + DBs.DataBaseManager.DBScheme.exe.ToString() + "'") Select "'" & x("ROUTINE_NAME") & "'").Cast(Of String)().ToList()

                    If IsNothing(procedureNameList) OrElse procedureNameList.Count() <= 0 Then
                    Else

                        ' One batch lookup fetches descriptions and tooltips for all procedures
                        ' instead of running a query per node.
                        Dim tableDescription As DataSet = getTableTranslationAndTooltip(procedureNameList)

                        For Each singleView As String In procedureNameList
                            singleView = singleView.Replace("'", "")
                            ' The group key is the text before the first underscore: "Offers_Open"
                            ' yields "Offers", while "Summary" yields an empty key and stays at
                            ' the top level.
                            Dim parentTreeViewItemName As String = If(singleView.Contains("_"), singleView.Substring(0, singleView.IndexOf("_")), "")

                            Dim viewNameDescription As String = singleView
                            ' The header starts as the raw routine name and is replaced below when
                            ' a description exists; the tag keeps the raw name for execution.
                            Dim tvi As New TreeViewItem() With {.Tag = tagProcedurePrefix + "." + singleView, .Header = viewNameDescription, .MinHeight = 25, .VerticalAlignment = System.Windows.VerticalAlignment.Center, .VerticalContentAlignment = System.Windows.VerticalAlignment.Center, .FontWeight = FontWeights.Regular}

                            ' All description work, including search filtering, runs only when the
                            ' DataSet holds tables. getTableTranslationAndTooltip returns a
                            ' DataSet without tables for an empty name list.
                            If Not IsNothing(tableDescription) AndAlso tableDescription.Tables.Count > 0 Then

                                'set name
                                If tableDescription.Tables.Contains(TB_DESCRIPTION) Then
                                    Dim view_descripitons() As DataRow = tableDescription.Tables(TB_DESCRIPTION).Select("TABLE_NAME = '" + singleView + "'")
                                    If view_descripitons.Count() >= 1 Then
                                        tvi.Header = view_descripitons.First()(COL_TRANSLATION)
                                    End If
                                End If

                                'filter views with searchterm
                                If (Not String.IsNullOrWhiteSpace(searchFilter) AndAlso Not tvi.Header.ToUpper().Contains(searchFilter.ToUpper())) Then
                                    'apply filters on displayed viewnames
                                    LogManager.logDebug("- View doesnt match filter '" + searchFilter + "' : " & tvi.Header, True, Nothing)
                                    ' The node is skipped before any parent lookup, so no group is
                                    ' created for a prefix whose members all miss the search term.
                                    Continue For
                                End If

                                ' The tooltip comes from the MS_Tooltip property when one is set
                                ' for this name.
                                If tableDescription.Tables.Contains(TB_TOOLTIP) Then
                                    Dim view_descripitons() As DataRow = tableDescription.Tables(TB_TOOLTIP).Select("TABLE_NAME = '" + singleView + "'")
                                    If view_descripitons.Count() >= 1 Then
                                        tvi.ToolTip = view_descripitons.First()(COL_TRANSLATION)
                                    End If
                                End If

                            End If

                            ' Ungrouped procedures get the selection handler. Grouped ones are
                            ' logged and disabled so they cannot be picked; vTag is used only in
                            ' the log text.
                            Dim vTag As String = "exe." + parentTreeViewItemName
                            If parentTreeViewItemName = "" Then
                                AddHandler tvi.Selected, AddressOf treeViewItemSelected
                            Else
                                LogManager.logDebug("Read permissions denied for: Procedures with tag '" + vTag + "' ", True, Nothing)
                                tvi.IsEnabled = False
                            End If

                            If parentTreeViewItemName = "" Then
                                tviDatabaseExecutables.Items.Add(tvi)
                            Else
                                'search for a group parent of this analysis
                                Dim parentNode As TreeViewItem = Nothing
                                ' Linear search by tag through the groups made so far in this
                                ' call.
                                For Each oneParent As TreeViewItem In proceduresGroupTviList
                                    If oneParent.Tag = tagProcedurePrefix + "." + parentTreeViewItemName Then
                                        parentNode = oneParent
                                        Exit For
                                    End If
                                Next

                                'create a group node
                                If IsNothing(parentNode) Then
                                    ' A group header is the translated prefix plus "-Prozeduren";
                                    ' the prefixes Mandates and Offers get fixed headers instead.
                                    parentNode = New TreeViewItem() With {.Tag = tagProcedurePrefix + "." + parentTreeViewItemName, .Header = GermanDictionary.translate(parentTreeViewItemName) + "-Prozeduren", .Foreground = Brushes.Blue, .MinHeight = 25, .Padding = New Thickness(0, 6, 0, 6), .VerticalAlignment = System.Windows.VerticalAlignment.Center, .FontWeight = FontWeights.Bold, .VerticalContentAlignment = System.Windows.VerticalAlignment.Center}

                                    If parentTreeViewItemName = "Mandates" Then
                                        parentNode.Header = "Auftrags-Prozeduren"
                                    ElseIf parentTreeViewItemName = "Offers" Then
                                        parentNode.Header = "Angebots-Prozeduren"
                                    End If

                                    proceduresGroupTviList.Add(parentNode)
                                    ' Procedure groups start expanded whether or not a search term
                                    ' is given.
                                    parentNode.IsExpanded = True
                                    If Not String.IsNullOrEmpty(searchFilter) Then
                                        parentNode.IsExpanded = True
                                    End If
                                    tviDatabaseExecutables.Items.Add(parentNode)

                                End If

                                'add view
                                parentNode.Items.Add(tvi)

                            End If
                        Next
                    End If

                    ' Top-level items and each group's children are sorted by Header, so groups
                    ' and ungrouped procedures mix alphabetically at the top level.
                    tviDatabaseExecutables.Items.SortDescriptions.Clear()
                    tviDatabaseExecutables.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("Header", System.ComponentModel.ListSortDirection.Ascending))

                    For Each tviGroup As TreeViewItem In proceduresGroupTviList
                        tviGroup.Items.SortDescriptions.Clear()
                        tviGroup.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("Header", System.ComponentModel.ListSortDirection.Ascending))
                    Next

                    If Not tviDatabaseExecutables.IsExpanded Then
                        tviDatabaseExecutables.IsExpanded = True
                    End If

                End If
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Failed to read database views.", True, False)
        End Try

    End Sub

    ''' <summary>
    ''' Handles a Selected event that reaches the procedures root. It empties the procedure grid so
    ''' a previous procedure's rows do not stay under a new selection, and marks the event handled.
    ''' </summary>
    Private Sub handleTreeViewSelectionChanged(sender As Object, e As RoutedEventArgs) Handles tviDatabaseExecutables.Selected

        If Not IsNothing(e) AndAlso Not IsNothing(e.Source) AndAlso Not IsNothing(e.Source.tag) Then

            Dim activeTag As String = e.Source.tag
            If activeTag.StartsWith(tagProcedurePrefix) Then
                activeTag = activeTag.Substring(activeTag.LastIndexOf(".") + 1)
            End If

            dgDatabaseViewProc.ItemsSource = Nothing

            e.Handled = True

        End If

    End Sub

    Private Sub createParameterFilters(procedureName As String)

        If procedureName.StartsWith(tagProcedurePrefix) Then
            procedureName = procedureName.Substring(procedureName.LastIndexOf(".") + 1)
        End If

        LogManager.logDebug("clearing Panel-ProcParameters filters.", True, Nothing)
        ' Clearing first drops the inputs of the previously selected procedure.
        panelProcParameters.Children.Clear()

        Dim parameterList As DataTable = DBs.DataBaseManager.getParameterList(Configs.BrisaTecConfig.ConnectionString)
        If Not IsNothing(parameterList) Then

            ' Selects this routine's parameter rows in the exe schema; each row supplies
            ' PARAMETER_NAME with its @ and DATA_TYPE.
            Dim RowsToLoad() As DataRow = parameterList.Select("ROUTINE_TYPE = 'PROCEDURE' AND ROUTINE_SCHEMA = '" + DBs.DataBaseManager.DBScheme.exe.ToString() + "' AND ROUTINE_NAME = '" + procedureName + "'")

            Dim paramDescription As New DataSet
            ' Loads every described parameter of every object in one query, and the rows for this
            ' procedure are picked out per parameter below. The WHERE clause keeps only parameters
            ' that have an MS_Description, so the others keep their bare name as label.
            DBs.DataBaseManager.DBtoDataSet("   SELECT      t.name AS [table_Name],
    		                u.name as [table_scheme],
                            td.value AS [table_desc],
                            c.name AS [param_name],
                            cd.value AS [param_desc] 
                    FROM        sysobjects t
                    INNER JOIN  sys.schemas u
                    On      u.schema_id = t.uid
                    LEFT OUTER JOIN sys.extended_properties td
                    On      td.major_id = t.id
                    And     td.minor_id = 0
                    And     td.name = 'MS_Description'
                    INNER JOIN  sys.parameters c
                    On      c.object_id = t.id
                    LEFT OUTER JOIN sys.extended_properties cd
                    On      cd.major_id = c.object_id
                    And     cd.minor_id = c.parameter_id
                    And     cd.name = 'MS_Description'
                    WHERE  Not cd.value Is null ", "parameterTrans", Configs.BrisaTecConfig.RootNameSpace, Configs.BrisaTecConfig.ConnectionString, paramDescription, True, IsolationLevel.ReadCommitted)


            For Each Row As DataRow In RowsToLoad

                'check if parameter has translation
                Dim parameterName As String = Row("PARAMETER_NAME").Replace("@", "")

                Dim bHasTranslation As Boolean = False

                If Not IsNothing(paramDescription) AndAlso paramDescription.Tables.Count > 0 Then
                    ' DataTable column lookup ignores case, so TABLE_NAME and PARAM_NAME match the
                    ' table_Name and param_name aliases. The parameter name is compared with its @
                    ' because sys.parameters stores names that way.
                    Dim param_descripitons() As DataRow = paramDescription.Tables(0).Select("TABLE_NAME = '" + procedureName + "' AND PARAM_NAME = '" & Row("PARAMETER_NAME") & "'")
                    If param_descripitons.Count() >= 1 Then
                        parameterName = param_descripitons(0)("PARAM_DESC")
                        bHasTranslation = True
                    End If
                End If

                Dim viewFilterName As String = Row("PARAMETER_NAME").Replace("@", "")
                Dim viewFilterRangeAddon As String = ""

                ' For DateTime, Int and decimal parameters, From or To in the name marks one end
                ' of a range and is stripped to find the shared filter panel. "@CreatedFrom" and
                ' "@CreatedTo" both map to "Created", with the addons From and To. From is checked
                ' first when a name holds both.
                If String.Equals(Row("DATA_TYPE"), "DateTime", StringComparison.CurrentCultureIgnoreCase) Or String.Equals(Row("DATA_TYPE"), "Int", StringComparison.CurrentCultureIgnoreCase) Or String.Equals(Row("DATA_TYPE"), "decimal", StringComparison.CurrentCultureIgnoreCase) Then
                    viewFilterRangeAddon = If(viewFilterName.Contains("From"), "From", If(viewFilterName.Contains("To"), "To", ""))
                    viewFilterName = viewFilterName.Replace("From", "").Replace("To", "")
                End If

                Dim bIsAvailable As Boolean = False
                Dim smallFilterStackPanel As StackPanel = Nothing
                ' The procedure panel is searched first, so the second half of a range finds the
                ' panel the first half added. Only then is the view filter panel searched. A match
                ' there is cloned, because a WPF element can have only one parent and the original
                ' must stay among the view filters.
                Dim avFilterStackpanel As StackPanel = VisualTreeHelpers.FindChildByTag(Of StackPanel)(panelProcParameters, viewFilterName)
                If IsNothing(avFilterStackpanel) Then
                    avFilterStackpanel = VisualTreeHelpers.FindChildByTag(Of StackPanel)(panelFilters, viewFilterName)
                    If Not IsNothing(avFilterStackpanel) Then
                        smallFilterStackPanel = VisualTreeHelpers.XamlClone(Of StackPanel)(avFilterStackpanel)
                    End If
                Else
                    smallFilterStackPanel = avFilterStackpanel
                    bIsAvailable = True
                End If

                If Not IsNothing(smallFilterStackPanel) Then

                    ' Cloned view filters may have been collapsed by hideFilters, so the copy is
                    ' made visible.
                    smallFilterStackPanel.Visibility = Visibility.Visible
                    If bHasTranslation Then
                        ' With a description, the first label shows it followed by a colon.
                        VisualTreeHelpers.FindChild(Of Label)(smallFilterStackPanel).Content = parameterName + If(Not parameterName.EndsWith(":"), ":", ":")
                    End If

                    Dim controlList As List(Of Object)
                    'set in label in stackpanels control
                    controlList = VisualTreeHelpers.FindChildren(smallFilterStackPanel, GetType(TextBox))
                    If Not IsNothing(controlList) Then
                        Dim nameSet As Boolean = False
                        If controlList.Count > 1 Then
                            For Each ctrlFilter As TextBox In controlList
                                'catch special range inputfield
                                If String.IsNullOrEmpty(viewFilterRangeAddon) OrElse ctrlFilter.Name.Contains(viewFilterRangeAddon) Then
                                    ctrlFilter.Name = ctrlFilter.Name.Replace("View", "ParamProcedure")
                                    ' Drops the range suffix from the tag and swaps the column
                                    ' name for the parameter name: "Users_Name = '{TEXT}'" for
                                    ' "@Users_Name" becomes "@Users_Name = '{TEXT}'". Without a
                                    ' suffix, the first Replace looks for a literal that the shown
                                    ' tags do not contain, so it changes nothing. A range tag's >=
                                    ' or <= becomes =, because EXEC arguments take only "name = value".
                                    ctrlFilter.Tag = ctrlFilter.Tag.Replace(If(String.isnullorempty(viewFilterRangeAddon), "BLA", viewFilterRangeAddon), "").Replace(viewFilterName, Row("PARAMETER_NAME")).Replace(">=", "=").Replace("<=", "=")
                                    nameSet = True
                                    Exit For
                                End If
                            Next
                            If Not nameSet AndAlso controlList.Count > 0 Then
                                controlList.FirstOrDefault().Name = controlList.FirstOrDefault().Name.Replace("View", "ParamProcedure")
                                controlList.FirstOrDefault().Tag = controlList.FirstOrDefault().Tag.Replace(If(String.IsNullOrEmpty(viewFilterRangeAddon), "BLA", viewFilterRangeAddon), "").Replace(viewFilterName, Row("PARAMETER_NAME")).Replace(">=", "=").Replace("<=", "=")
                            End If
                        ElseIf controlList.Count = 1 Then
                            controlList.FirstOrDefault().Name = controlList.FirstOrDefault().Name.Replace("View", "ParamProcedure")
                            controlList.FirstOrDefault().Tag = controlList.FirstOrDefault().Tag.Replace(If(String.IsNullOrEmpty(viewFilterRangeAddon), "BLA", viewFilterRangeAddon), "").Replace(viewFilterName, Row("PARAMETER_NAME")).Replace(">=", "=").Replace("<=", "=")
                        End If
                    End If

                    ' Date pickers get a fresh quoted tag "@Param = '{TEXT}'", which
                    ' RecursiveGetFilter fills with an ISO date. With several pickers, the choice
                    ' follows the textbox rules.
                    controlList = VisualTreeHelpers.FindChildren(smallFilterStackPanel, GetType(DatePicker))
                    If Not IsNothing(controlList) Then
                        Dim nameSet As Boolean = False
                        If controlList.Count > 1 Then
                            For Each datePicker As DatePicker In controlList
                                If String.IsNullOrEmpty(viewFilterRangeAddon) OrElse datePicker.Name.Contains(viewFilterRangeAddon) Then
                                    datePicker.Name = datePicker.Name + "Procedure"
                                    datePicker.Tag = Row("PARAMETER_NAME") & " = '{TEXT}'"
                                    nameSet = True
                                    Exit For
                                End If
                            Next
                            If Not nameSet AndAlso controlList.Count > 0 Then
                                controlList.FirstOrDefault().Name = controlList.FirstOrDefault().Name & "Procedure"
                                controlList.FirstOrDefault().Tag = Row("PARAMETER_NAME") & " = '{TEXT}'"
                            End If
                        ElseIf controlList.Count = 1 Then
                            controlList.FirstOrDefault().Name = controlList.FirstOrDefault().Name & "Procedure"
                            controlList.FirstOrDefault().Tag = Row("PARAMETER_NAME") & " = '{TEXT}'"
                        End If
                    End If

                    ' The copied search button's tag is renamed like the inputs, and the button
                    ' gets a click handler.
                    Dim btnOpenSearch As Button = VisualTreeHelpers.FindChild(Of Button)(smallFilterStackPanel)
                    If Not IsNothing(btnOpenSearch) Then
                        btnOpenSearch.Tag = btnOpenSearch.Tag.Replace("View", "ParamProcedure")
                        AddHandler btnOpenSearch.Click, AddressOf OpenToolbarSearch
                    End If

                    ' Only new clones are added; a reused range panel already sits in the
                    ' procedure panel.
                    If Not bIsAvailable Then
                        'addfilter Button
                        LogManager.logDebug("adding 1 Panel-ProcParameter filter from stackpanel.", True, Nothing)
                        panelProcParameters.Children.Add(smallFilterStackPanel)
                    End If
                Else
                    ' With no matching view filter, a fresh styled panel is built and labelled
                    ' with the description or the bare parameter name.
                    Dim FilterElement_Stackpanel As Style = Application.Current.TryFindResource("FilterElement.StackPanel")
                    Dim smallFilterElementStackPanel As New StackPanel() With {.Style = FilterElement_Stackpanel}
                    Dim smallFilterLabel As New Label() With {.Content = parameterName}
                    smallFilterElementStackPanel.Children.Add(smallFilterLabel)
                    If Not Row("DATA_TYPE").ToString.ToUpper = "Bit".ToUpper Then
                        Dim AdvancedSearchbox_Style As Style = Application.Current.TryFindResource("Filter.TextBox")
                        Dim smallFilterTextBox As New TextBox() With {.MinWidth = 100, .Style = AdvancedSearchbox_Style}

                        ' Tags depend on the type: datetime and text types quote the value, while
                        ' int leaves it bare so fillPlaceholder accepts only a number. Other types
                        ' get no Tag, and RecursiveGetFilter skips untagged boxes, so such
                        ' parameters are not sent.
                        Select Case Row("DATA_TYPE").tostring().ToUpper()
                            Case "datetime".ToUpper()
                                smallFilterTextBox.Tag = Row("PARAMETER_NAME") & " = '{TEXT}'"
                            Case "int".ToUpper()
                                smallFilterTextBox.Tag = Row("PARAMETER_NAME") & " = {TEXT}"
                            Case "nvarchar".ToUpper(), "varchar".ToUpper(), "char".ToUpper()
                                smallFilterTextBox.Tag = Row("PARAMETER_NAME") & " = '{TEXT}'"
                        End Select
                        ' Pressing Enter in the box runs the procedure with the current inputs.
                        AddHandler smallFilterTextBox.PreviewKeyDown, AddressOf paramProcedure_Enter
                        smallFilterElementStackPanel.Children.Add(smallFilterTextBox)
                    Else
                        ' A bit parameter becomes a checkbox whose fixed tag is sent only while it
                        ' is checked. An unchecked box leaves the parameter out of the EXEC.
                        Dim smallFilterCheckBox As New CheckBox() With {.MinWidth = 100, .VerticalAlignment = System.Windows.VerticalAlignment.Center, .VerticalContentAlignment = System.Windows.VerticalAlignment.Center}
                        smallFilterCheckBox.Tag = Row("PARAMETER_NAME") & " = 'true'"
                        smallFilterElementStackPanel.Children.Add(smallFilterCheckBox)
                    End If
                    LogManager.logDebug("adding 1 Panel-ProcParameter new checkbox .", True, Nothing)
                    panelProcParameters.Children.Add(smallFilterElementStackPanel)
                End If
            Next

            If Not tviDatabaseExecutables.IsExpanded Then
                tviDatabaseExecutables.IsExpanded = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' In WPF, Key.Enter and Key.Return share one value, so either test catches the same key.
    ''' Marking the key handled keeps the textbox from processing it further.
    ''' </summary>
    Private Sub paramProcedure_Enter(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Input.Key.Enter Or e.Key = Input.Key.Return Then
            executeProcedures()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Runs the procedure named by the procedure grid's Tag. That Tag holds either the full node
    ''' tag set on selection or the bare name set after a run, and executeSelectedProcedure accepts
    ''' both.
    ''' </summary>
    Private Sub executeProcedures()
        If Not IsNothing(dgDatabaseViewProc) AndAlso Not IsNothing(dgDatabaseViewProc.Tag) Then
            executeSelectedProcedure(dgDatabaseViewProc.Tag, lblCaptionProc.Content)
        End If
    End Sub

    ''' <summary>
    ''' Builds and runs "EXEC [exe].&lt;name&gt; &lt;arguments&gt;" and shows the single result
    ''' table. The caption text is reduced to the procedure description by cutting the result count
    ''' and the not-yet-run marker, then rebuilt with the new row count. Any failure, including a
    ''' FormatException from fillPlaceholder, is logged and leaves the grid as it was.
    ''' </summary>
    Private Sub executeSelectedProcedure(procedureName As String, procedureDescription As String)

        Try
            If Not String.IsNullOrEmpty(procedureName) Then
                If procedureName.StartsWith(tagProcedurePrefix) Then
                    procedureName = procedureName.Substring(procedureName.LastIndexOf(".") + 1)
                End If
                If procedureDescription.Contains("Ergebnisse") Then
                    procedureDescription = procedureDescription.Split(":").First()
                End If
                procedureDescription = procedureDescription.Replace("Noch nicht ausgeführt.", "")

                Dim procedureList As New DataTable
                Dim sqlCommand As String = "EXEC [" + DBs.DataBaseManager.DBScheme.exe.ToString() + "]." + procedureName
                ' Arguments are collected from the parameter panel in visual order, each followed
                ' by ", ". Inputs @Id = 5 and @Name = 'a' yield "EXEC [exe].Proc @Id = 5, @Name =
                ' 'a', ".
                If panelProcParameters.Children.Count > 0 Then
                    FilterString = ""
                    RecursiveGetFilter(panelProcParameters)
                    sqlCommand += " " + FilterString
                End If

                ' The trailing separator is cut at the last comma, so the example ends with "@Name
                ' = 'a'". With no filled input the command stays a bare EXEC.
                If sqlCommand.Trim().EndsWith(",") Then
                    sqlCommand = sqlCommand.Substring(0, sqlCommand.LastIndexOf(","))
                End If

                LogManager.logDebug("Execute Procedure with SQL:  " + sqlCommand, True, Nothing)
                ' A Nothing result shows a could-not-read caption and keeps the old grid rows.
                procedureList = DBs.DataBaseManager.ExecuteCommandAndReturnSingleTable(sqlCommand, Configs.BrisaTecConfig.RootNameSpace)

                If Not IsNothing(procedureList) Then

                    LogManager.logDebug("Execute Procedure with SQL:  " + sqlCommand + " -> " + procedureList.Rows.Count().ToString() + " results.", True, Nothing)
                    dgDatabaseViewProc.ItemsSource = procedureList.DefaultView

                    lblCaptionProc.Content = procedureDescription + ":  " + procedureList.Rows.Count().ToString() + " Ergebnisse"

                    ' The grid Tag now holds the bare name that the next Enter-triggered run uses.
                    dgDatabaseViewProc.Tag = procedureName
                    dgDatabaseViewProc.Visibility = Visibility.Visible

                Else
                    lblCaptionProc.Content = "Tabelle " + procedureName + " konnte nicht gelesen werden."
                End If
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Failed to execute procedure: " + procedureName, True, False)
        End Try

    End Sub

    ''' <summary>
    ''' Walks the containers below a parameter panel and appends one filled fragment to FilterString
    ''' for each filled input. Any Panel subclass, including Grid, StackPanel and DockPanel,
    ''' contributes its Children; GroupBox and Expander contribute the children of StackPanel or
    ''' Grid content. Elements without children are treated as inputs, and unrecognised elements are
    ''' ignored.
    ''' </summary>
    Private Sub RecursiveGetFilter(ByRef parentElement As Object)
        If Not IsNothing(parentElement) Then

            Dim actChildren As System.Windows.Controls.UIElementCollection = Nothing

            If parentElement.GetType().Equals(GetType(System.Windows.Controls.Grid)) Then
                actChildren = DirectCast(parentElement, System.Windows.Controls.Grid).Children
            ElseIf GetType(System.Windows.Controls.Panel).IsAssignableFrom(parentElement.GetType()) Then
                actChildren = DirectCast(parentElement, System.Windows.Controls.Panel).Children
            ElseIf parentElement.GetType().Equals(GetType(System.Windows.Controls.StackPanel)) Then
                actChildren = DirectCast(parentElement, System.Windows.Controls.StackPanel).Children
            ElseIf parentElement.GetType().Equals(GetType(System.Windows.Controls.DockPanel)) Then
                actChildren = DirectCast(parentElement, System.Windows.Controls.DockPanel).Children
            ElseIf parentElement.GetType().Equals(GetType(System.Windows.Controls.GroupBox)) Then
                Dim mainGrp As System.Windows.Controls.GroupBox = DirectCast(parentElement, System.Windows.Controls.GroupBox)
                If mainGrp.Content.GetType().Equals(GetType(System.Windows.Controls.StackPanel)) Then
                    actChildren = mainGrp.Content.children
                ElseIf mainGrp.Content.GetType().Equals(GetType(System.Windows.Controls.Grid)) Then
                    actChildren = mainGrp.Content.children
                End If
            ElseIf parentElement.GetType().Equals(GetType(System.Windows.Controls.Expander)) Then
                Dim mainExpander As System.Windows.Controls.Expander = DirectCast(parentElement, System.Windows.Controls.Expander)
                If Not IsNothing(mainExpander.Content) Then

                    If mainExpander.Content.GetType().Equals(GetType(System.Windows.Controls.StackPanel)) Then
                        actChildren = mainExpander.Content.children
                    ElseIf mainExpander.Content.GetType().Equals(GetType(System.Windows.Controls.Grid)) Then
                        actChildren = mainExpander.Content.children
                    End If
                End If
            End If

            If Not IsNothing(actChildren) Then
                For Each actControl As Object In actChildren
                    RecursiveGetFilter(actControl)
                Next
            Else
                ' handle the actual element
                If parentElement.GetType().Equals(GetType(System.Windows.Controls.CheckBox)) Then
                    Dim checkBox As System.Windows.Controls.CheckBox = CType(parentElement, System.Windows.Controls.CheckBox)
                    ' A checkbox contributes only while checked. A {TEXT} in its tag becomes
                    ' "True", and a tag without a placeholder, such as "@Flag = 'true'", is sent
                    ' unchanged.
                    If (Not checkBox.IsChecked OrElse checkBox.IsChecked) AndAlso Not String.IsNullOrEmpty(checkBox.Tag) AndAlso checkBox.IsChecked Then
                        FilterString &= checkBox.Tag.replace(PLACEHOLDER_TEXT, checkBox.IsChecked.ToString()) & ", "
                    End If

                ElseIf parentElement.GetType().Equals(GetType(System.Windows.Controls.RadioButton)) Then
                    Dim radioBtn As System.Windows.Controls.RadioButton = CType(parentElement, System.Windows.Controls.RadioButton)
                    If (Not radioBtn.IsChecked OrElse radioBtn.IsChecked) AndAlso Not String.IsNullOrEmpty(radioBtn.Tag) AndAlso radioBtn.IsChecked Then
                        FilterString &= radioBtn.Tag.replace(PLACEHOLDER_TEXT, radioBtn.IsChecked.ToString()) & ", "
                    End If

                ElseIf parentElement.GetType().Equals(GetType(System.Windows.Controls.DatePicker)) Then
                    Dim dtPicker As System.Windows.Controls.DatePicker = CType(parentElement, System.Windows.Controls.DatePicker)
                    If Not String.IsNullOrEmpty(dtPicker.Text) AndAlso Not String.IsNullOrEmpty(dtPicker.Tag) Then
                        ' Uses the same ISO date format as the view filters. Text that did not
                        ' parse into SelectedDate fills the placeholder with an empty string.
                        FilterString &= dtPicker.Tag.replace(PLACEHOLDER_TEXT, If(dtPicker.SelectedDate.HasValue, dtPicker.SelectedDate.Value.ToString("yyyy-MM-ddTHH:mm:ss.fff"), "")) & ", "
                    End If

                    'is combobox filter
                ElseIf parentElement.GetType().Equals(GetType(System.Windows.Controls.ComboBox)) Then
                    Dim comboBx As System.Windows.Controls.ComboBox = CType(parentElement, System.Windows.Controls.ComboBox)
                    ' A combobox counts only when its selected value is a non-empty string, but
                    ' the fragment is filled with the displayed Text rather than that value.
                    If Not IsNothing(comboBx.SelectedValue) AndAlso comboBx.SelectedValue.GetType() Is GetType(String) AndAlso Not String.IsNullOrEmpty(comboBx.SelectedValue) AndAlso Not String.IsNullOrEmpty(comboBx.Tag) Then
                        FilterString &= fillPlaceholder(comboBx.Tag, comboBx.Text) & ", "
                    End If
                    'is text filter
                ElseIf parentElement.GetType().Equals(GetType(System.Windows.Controls.TextBox)) Then
                    Dim activeTxtFilterBox As System.Windows.Controls.TextBox = DirectCast(parentElement, System.Windows.Controls.TextBox)
                    ' Blank boxes and boxes still showing the hint text are skipped. The trimmed
                    ' text goes through fillPlaceholder, which throws for a non-numeric value in
                    ' an unquoted slot.
                    If Not String.IsNullOrEmpty(activeTxtFilterBox.Text.Trim()) AndAlso activeTxtFilterBox.Text <> "Suchbegriff eingeben" AndAlso Not String.IsNullOrEmpty(activeTxtFilterBox.Tag) Then
                        FilterString &= fillPlaceholder(activeTxtFilterBox.Tag, activeTxtFilterBox.Text.Trim()) & ", "
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills a filter tag's {TEXT} with a user value so the value stays a single SQL literal. It
    ''' counts the single quotes before the first placeholder: an odd count means the slot sits
    ''' inside a quoted string, so quotes in the value are doubled. "Note LIKE '%{TEXT}%'" with it's
    ''' gives "Note LIKE '%it''s%'". An even count means a bare slot, which must parse as a decimal.
    ''' </summary>
    Private Shared Function fillPlaceholder(filterTag As String, value As String) As String
        Dim placeholderIndex As Integer = filterTag.IndexOf(PLACEHOLDER_TEXT)
        If placeholderIndex < 0 Then
            ' A tag without a placeholder is returned as it is.
            Return filterTag
        End If

        'placeholder inside a string literal: escape quotes
        Dim quotesBefore As Integer = filterTag.Substring(0, placeholderIndex).Count(Function(c) c = "'"c)
        If quotesBefore Mod 2 = 1 Then
            ' Every placeholder in the tag is replaced, though only the first one decided the
            ' quoting.
            Return filterTag.Replace(PLACEHOLDER_TEXT, value.Replace("'", "''"))
        End If

        'placeholder outside a string literal: only numeric values
        Dim number As Decimal
        ' Only surrounding blanks, a leading sign and a dot are allowed. " -12.5 " gives "-12.5",
        ' while "12,5" or "1e3" raise a FormatException that the calling method's catch logs.
        If Not Decimal.TryParse(value, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, number) Then
            Throw New FormatException("Ungültiger Zahlenwert: " + value)
        End If
        ' The parsed number, not the typed text, is written back, formatted with a dot as decimal
        ' separator.
        Return filterTag.Replace(PLACEHOLDER_TEXT, number.ToString(CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' Looks up MS_Description into TB_DESCRIPTION and MS_Tooltip into TB_TOOLTIP for all given
    ''' objects, using two queries in all. Each row carries COL_TRANSLATION and TABLE_NAME, so the
    ''' tree builders can pick a node's text by name. The names must already be quoted, as the tree
    ''' builders provide them. An empty list runs no query and returns a DataSet without tables.
    ''' </summary>
    Private Function getTableTranslationAndTooltip(viewList As List(Of String)) As DataSet
        Dim viewDescriptionDS As New DataSet()

        If viewList.Count = 0 Then
            Return viewDescriptionDS
        End If

        DBs.DataBaseManager.DBtoDataSet(
            "SELECT [major_id],[value] as [COL_TRANSLATION] ,t.name as [TABLE_NAME] " +
            "FROM [" + DBNAME + "].[sys].[extended_properties] As ext " +
            " LEFT JOIN sysobjects t On t.id = ext.major_id " +
            " WHERE ext.name ='MS_Description' " +
            " AND t.name in (" + String.Join(",", viewList) + ")", TB_DESCRIPTION, Configs.BrisaTecConfig.RootNameSpace, Configs.BrisaTecConfig.ConnectionString, viewDescriptionDS, True, IsolationLevel.ReadCommitted)
        DBs.DataBaseManager.DBtoDataSet(
            "SELECT [major_id],[value] as [COL_TRANSLATION] ,t.name as [TABLE_NAME] " +
            "FROM [" + DBNAME + "].[sys].[extended_properties] as ext " +
            " LEFT JOIN sysobjects t on t.id = ext.major_id " +
            " WHERE ext.name ='MS_Tooltip' " +
            " AND t.name in (" + String.Join(",", viewList) + ")", TB_TOOLTIP, Configs.BrisaTecConfig.RootNameSpace, Configs.BrisaTecConfig.ConnectionString, viewDescriptionDS, True, IsolationLevel.ReadCommitted)

        'return translations
        Return viewDescriptionDS
    End Function

    ''' <summary>
    ''' Rebuilds both trees with the search box text, forcing a reload so that nodes hidden by an
    ''' earlier search can come back.
    ''' </summary>
    Private Sub startSearchStatistics()

        readAndFilterDatabaseStatistics(txtSearchStatistics.Text, True)
        readAndFilterDatabaseExecutableProcedures(txtSearchStatistics.Text, True)

    End Sub

    ''' <summary>
    ''' Reads the view tree without a search term and without forcing a rebuild.
    ''' </summary>
    Private Sub readDatabaseStatistics()
        readAndFilterDatabaseStatistics(Nothing, False)
    End Sub

    ''' <summary>
    ''' Builds the statistics tree from views of the stat schema, mirroring the procedure reader
    ''' with some differences. The search-results node is put back as a child, filter panels are
    ''' reset, and the stock rotation combobox is filled once. Groups expand on selection and start
    ''' open only during a search. Search filtering happens only where a description table exists.
    ''' </summary>
    Private Sub readAndFilterDatabaseStatistics(searchFilter As String, doReload As Boolean)

        Try
            'handle treeviewitem for searchresults
            statisticsGroupTviList.Clear()
            ' Kept before the clear so the search-results node can be re-added; this node is what
            ' makes Items.Count <= 1 mean an unread tree.
            Dim searchResults As TreeViewItem = tviSearchDatabaseStatistics
            If Not tviDatabaseStatistics.IsExpanded Then
                tviDatabaseStatistics.IsExpanded = True
            End If

            If tviDatabaseStatistics.Items.Count <= 1 OrElse doReload Then

                ' The combobox is filled only while it has no items, so repeated rebuilds do not
                ' query the state list again.
                If Not IsNothing(cboStockRotationTypes.Items) AndAlso cboStockRotationTypes.Items.Count = 0 Then
                    cboStockRotationTypes.ItemsSource = State.getFullStateList("StockRotation", Configs.BrisaTecConfig.RootNameSpace)
                End If

                ' Filter panels and the order-by list belong to the previously shown view, so they
                ' are reset along with the tree.
                hideFilters()
                tviDatabaseStatistics.Items.Clear()
                tviDatabaseStatistics.Items.Add(searchResults)

                Dim viewList As DataTable = DBs.DataBaseManager.getTableList(Configs.BrisaTecConfig.ConnectionString)
                If Not IsNothing(viewList) Then

                    ' Only objects of type View in the stat schema are listed, quoted for the IN
                    ' list as in the procedure reader.
                    Dim viewNameList As List(Of String) = (From x In viewList.Select("TABLE_TYPE = 'View' AND TABLE_SCHEMA = '" + DBs.DataBaseManager.DBScheme.stat.ToString() + "'") Select "'" & x("TABLE_NAME") & "'").Cast(Of String)().ToList()
                    Dim viewDescriptions As DataSet = getTableTranslationAndTooltip(viewNameList)

                    For Each singleView As String In viewNameList
                        singleView = singleView.Replace("'", "")
                        Dim parentTreeViewItemName As String = If(singleView.Contains("_"), singleView.Substring(0, singleView.IndexOf("_")), "")

                        Dim viewNameDescription As String = singleView
                        Dim tvi As New TreeViewItem() With {.Tag = tagViewPrefix + "." + singleView, .Header = viewNameDescription, .MinHeight = 25, .VerticalAlignment = System.Windows.VerticalAlignment.Center, .VerticalContentAlignment = System.Windows.VerticalAlignment.Center, .FontWeight = FontWeights.Regular}

                        If Not IsNothing(viewDescriptions) AndAlso viewDescriptions.Tables.Count > 0 Then

                            If viewDescriptions.Tables.Contains(TB_DESCRIPTION) Then
                                Dim view_descripitons() As DataRow = viewDescriptions.Tables(TB_DESCRIPTION).Select("TABLE_NAME = '" + singleView + "'")
                                If view_descripitons.Count() >= 1 Then
                                    tvi.Header = view_descripitons.First()(COL_TRANSLATION)
                                End If

                                ' Search filtering sits inside the description branch here, so
                                ' without a TB_DESCRIPTION table every view is shown regardless of
                                ' the search term.
                                If (Not String.IsNullOrWhiteSpace(searchFilter) AndAlso Not tvi.Header.ToUpper().Contains(searchFilter.ToUpper())) Then
                                    'apply filters on displayed viewnames
                                    LogManager.logDebug("- View doesnt match filter '" + searchFilter + "' : " & tvi.Header, True, Nothing)
                                    Continue For
                                End If
                            End If

                            If viewDescriptions.Tables.Contains(TB_TOOLTIP) Then
                                Dim view_descripitons() As DataRow = viewDescriptions.Tables(TB_TOOLTIP).Select("TABLE_NAME = '" + singleView + "'")
                                If view_descripitons.Count() >= 1 Then
                                    tvi.ToolTip = view_descripitons.First()(COL_TRANSLATION)
                                End If
                            End If

                        End If

                        ' As with procedures, ungrouped views get the selection handler and
                        ' grouped ones are disabled.
                        Dim vTag As String = "stat." + parentTreeViewItemName
                        If parentTreeViewItemName = "" Then
                            AddHandler tvi.Selected, AddressOf treeViewItemSelected
                        Else
                            LogManager.logDebug("Read permissions denied for: Statistics with tag '" + vTag + "' ", True, Nothing)
                            tvi.IsEnabled = False
                        End If

                        If parentTreeViewItemName = "" Then
                            tviDatabaseStatistics.Items.Add(tvi)
                        Else
                            'search for a group parent of this analysis
                            Dim parentNode As TreeViewItem = Nothing
                            For Each oneParent As TreeViewItem In statisticsGroupTviList
                                If oneParent.Tag = tagViewPrefix + "." + parentTreeViewItemName Then
                                    parentNode = oneParent
                                    Exit For
                                End If
                            Next

                            'create a group node
                            If IsNothing(parentNode) Then
                                parentNode = New TreeViewItem() With {.Tag = tagViewPrefix + "." + parentTreeViewItemName, .Header = GermanDictionary.translate(parentTreeViewItemName) + "-Statistiken", .Foreground = Brushes.Blue, .MinHeight = 25, .Padding = New Thickness(0, 6, 0, 6), .VerticalAlignment = System.Windows.VerticalAlignment.Center, .FontWeight = FontWeights.Bold, .VerticalContentAlignment = System.Windows.VerticalAlignment.Center}

                                statisticsGroupTviList.Add(parentNode)
                                ' Selecting a group sets IsExpanded to its selection state, which
                                ' opens it. Without a search term, groups start collapsed.
                                AddHandler parentNode.Selected, AddressOf toggleExpanded
                                If Not String.IsNullOrEmpty(searchFilter) Then
                                    parentNode.IsExpanded = True
                                End If
                                tviDatabaseStatistics.Items.Add(parentNode)

                            End If

                            'add view
                            parentNode.Items.Add(tvi)

                        End If
                    Next

                    ' Sorting by Header also places the search-results node among the other
                    ' top-level items.
                    tviDatabaseStatistics.Items.SortDescriptions.Clear()
                    tviDatabaseStatistics.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("Header", System.ComponentModel.ListSortDirection.Ascending))

                    For Each tviGroup As TreeViewItem In statisticsGroupTviList
                        tviGroup.Items.SortDescriptions.Clear()
                        tviGroup.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("Header", System.ComponentModel.ListSortDirection.Ascending))
                    Next

                    If Not tviDatabaseStatistics.IsExpanded Then
                        tviDatabaseStatistics.IsExpanded = True
                    End If

                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to read database views.", True, False)
        End Try

    End Sub

    ''' <summary>
    ''' Resets every filter input in the view filter panel and empties the collected WHERE parts.
    ''' The row-limit box goes back to 100 rather than empty. Other boxes, dates and combobox text
    ''' are emptied, and check and radio boxes are unchecked.
    ''' </summary>
    Private Sub clearFilters()
        Try
            ' With an empty tree there is no view to filter, so the panels are hidden as well.
            If tviDatabaseStatistics.Items.Count = 0 Then
                hideFilters()
            End If

            filtersToApply.Clear()

            Dim types As Type() = New Type() {GetType(TextBox), GetType(DatePicker), GetType(ComboBox), GetType(CheckBox), GetType(RadioButton)}
            For Each type As Type In types
                Dim controlList As List(Of Object) = VisualTreeHelpers.FindChildren(panelFilters, type)
                For Each ctrlInstance As Object In controlList
                    If TypeOf ctrlInstance Is TextBox Then
                        If txtLimitTopCount.Equals(ctrlInstance) Then
                            txtLimitTopCount.Text = 100
                        Else
                            CType(ctrlInstance, TextBox).Text = ""
                        End If
                    End If
                    If TypeOf ctrlInstance Is DatePicker Then
                        CType(ctrlInstance, DatePicker).Text = ""
                    End If
                    If TypeOf ctrlInstance Is ComboBox Then
                        CType(ctrlInstance, ComboBox).Text = ""
                    End If
                    If TypeOf ctrlInstance Is CheckBox Then
                        CType(ctrlInstance, CheckBox).IsChecked = False
                    End If
                    If TypeOf ctrlInstance Is RadioButton Then
                        CType(ctrlInstance, RadioButton).IsChecked = False
                    End If
                Next
            Next

        Catch ex As Exception
            ' Failures reach only the debug log; controls reset before the failure stay reset.
            LogManager.logDebug("failed in clearfilters: " + ex.Message, True, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Loads one stat view into the statistics grid. It counts the rows first and optionally resets
    ''' filters. It then builds a SELECT with an optional TOP, the collected WHERE parts and an
    ''' ORDER BY, and shows a caption with the loaded and total counts. viewName may be a full node
    ''' tag or a bare name, and an old ": n Ergebnisse" suffix on viewDescription is cut off.
    ''' </summary>
    Private Sub loadDatabaseView(viewName As String, viewDescription As String, doClearFilters As Boolean)

        If Not String.IsNullOrEmpty(viewName) Then
            If viewName.StartsWith(tagViewPrefix) Then
                viewName = viewName.Split(".").Last
            End If

            If viewDescription.Contains("Ergebnisse") Then
                viewDescription = viewDescription.Split(":").First()
            End If

            Try

                Dim dsView As New DataSet()

                'get number of elements in view
                Dim nElements As List(Of Integer) = ObjectCreationManager.ExecuteCommandAndReturnIDs("SELECT COUNT (*) FROM [" + DBs.DataBaseManager.DBScheme.stat.ToString() + "]." + viewName, Configs.BrisaTecConfig.RootNameSpace, IsolationLevel.ReadCommitted)
                ' The total counts unfiltered rows; any result other than exactly one value counts
                ' as 0.
                Dim countElements As Integer = If(Not IsNothing(nElements) AndAlso nElements.Count() = 1, nElements.First(), 0)
                Dim countLimit As Integer = 0

                ' On a fresh selection the filters reset and the limit becomes 100; views of up to
                ' 500 rows then drop the limit and load whole. A view of 300 rows loads all 300,
                ' while a view of 800 loads "TOP (100)" and shows "…: 100 Ergebnisse von 800".
                If doClearFilters Then
                    'remove filters from previously opened views
                    clearFilters()

                    If countElements <= 500 Then
                        txtLimitTopCount.Text = ""
                    End If
                End If

                'commandtext
                Dim sqlCommand As String

                ' A positive integer in the limit box always wins; a blank, zero or non-numeric
                ' entry means no limit.
                If Integer.TryParse(txtLimitTopCount.Text, countLimit) AndAlso countLimit > 0 Then
                    sqlCommand = "SELECT TOP (" + countLimit.ToString() + ") * FROM [" + DBs.DataBaseManager.DBScheme.stat.ToString() + "]." + viewName
                Else
                    'no limit
                    If countElements >= thresholdForPrompt AndAlso countLimit <= 0 AndAlso MessageBoxResult.Cancel = MessageBox.Show("Es werden bis zu " + countElements.ToString() + " Datensätze geladen, sind Sie sicher?", "Über " + thresholdForPrompt.ToString() + " Ergebnisse", MessageBoxButton.OKCancel) Then
                        ' Without a limit, views of 10000 or more rows ask first, and Cancel
                        ' leaves the grid and caption untouched.
                        Exit Sub
                    End If

                    sqlCommand = "SELECT * FROM [" + DBs.DataBaseManager.DBScheme.stat.ToString() + "]." + viewName
                    'reset textbox to avoid user confusion
                    txtLimitTopCount.Text = ""
                End If

                'apply filters
                If filtersToApply.Count > 0 Then
                    ' All WHERE parts are joined with AND, and the same text is kept in
                    ' printFilter for the print description; a load without filters empties
                    ' printFilter.
                    sqlCommand += " WHERE " + String.Join(" AND ", filtersToApply)

                    'save filterdescription for printing
                    printFilter = String.Join(" AND ", filtersToApply)
                Else
                    printFilter = ""
                End If

                'apply newly defined orderby SQL
                If Not String.IsNullOrEmpty(cboOrderByColumn1.SelectedValue) Then
                    ' The chosen column sorts ascending or descending according to the radio
                    ' button. With no column chosen, the first two result columns sort descending.
                    sqlCommand &= " ORDER BY " & cboOrderByColumn1.SelectedValue & " " & If(rdioOrderBy1Asc.IsChecked, "ASC", "DESC")
                Else
                    'default orderby
                    sqlCommand += " ORDER BY 1 DESC, 2 DESC"
                End If

                LogManager.logDebug("Load statistics with SQL: " + Environment.NewLine + "  " + sqlCommand, True, Nothing)
                DBs.DataBaseManager.DBtoDataSet(sqlCommand, viewName, Configs.BrisaTecConfig.RootNameSpace, Configs.BrisaTecConfig.ConnectionString, dsView, False, IsolationLevel.ReadCommitted)

                'save as defaultview
                If Not IsNothing(dsView) AndAlso dsView.Tables.Count > 0 Then

                    dgDatabaseView.ItemsSource = Nothing
                    dgDatabaseView.ItemsSource = dsView.Tables(0).DefaultView

                    ' " von <total>" appears whenever a limit or filter makes the loaded row count
                    ' differ from the unfiltered total.
                    lblCaptionStat.Content = viewDescription + ": " + dsView.Tables(0).Rows.Count().ToString() + " Ergebnisse" + If(countElements <> dsView.Tables(0).Rows.Count(), " von " + countElements.ToString(), "") 'Anzahl ausgeben
                    ' The grid Tag keeps the bare view name that filter reloads, printing and
                    ' export read back.
                    dgDatabaseView.Tag = viewName
                    dgDatabaseView.Visibility = Visibility.Visible

                Else
                    lblCaptionStat.Content = "Tabelle " + viewName + " konnte nicht gelesen werden."
                End If

            Catch ex As Exception
                ' A failed query reaches only the debug log, leaving the previous grid and
                ' caption.
                LogManager.logDebug("Failed to show database view: " + viewName + Environment.NewLine + ex.Message, True, Nothing)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Resets the view filter area. It collapses every filter StackPanel, empties the order-by
    ''' dictionary and rebinds the combobox to it, clears the selection, and hides the actualize and
    ''' clear buttons. onColumnsGenerated later shows the panels that match the new columns.
    ''' </summary>
    Private Sub hideFilters()
        'hide all stackpanels
        For Each stkPnl As Object In panelFilters.Children
            If TypeOf stkPnl Is StackPanel Then
                CType(stkPnl, StackPanel).Visibility = Visibility.Collapsed
            End If
        Next

        dictOrderByColumns.Clear()
        ' Reassigning the same dictionary makes the combobox notice that it is now empty.
        cboOrderByColumn1.ItemsSource = dictOrderByColumns
        cboOrderByColumn1.SelectedItem = Nothing

        btnActualize.Visibility = Visibility.Collapsed
        btnClearFilters.Visibility = Visibility.Collapsed

    End Sub

    Private Sub onAutoGeneratingColumn(sender As Object, e As System.Windows.Controls.DataGridAutoGeneratingColumnEventArgs)
        Try
            Dim column As System.Windows.Controls.DataGridTextColumn = TryCast(e.Column, System.Windows.Controls.DataGridTextColumn)

            If IsNothing(column) Then
            ElseIf e.PropertyType Is GetType(Date) Then
                If column.Header.ToString().ToLower().EndsWith("time") Then
                    column.Binding.StringFormat = "dd/MM/yyyy HH:mm"
                Else
                    column.Binding.StringFormat = "dd/MM/yyyy"
                End If
                column.CellStyle = styleLeft
            ElseIf (e.PropertyType Is GetType(Integer) Or e.PropertyType Is GetType(Int32)) Then
                column.CellStyle = styleRight
            ElseIf (e.PropertyType Is GetType(Decimal)) Then
                ' Decimal columns pick a format by header keyword. Quantity-like names get two
                ' decimals (N2), percentage names get a literal percent sign, and everything else
                ' gets currency (C2) in the current culture.
                If Not IsNothing(column.Header) AndAlso (column.Header.ToString().ToLower.Contains("stock") OrElse column.Header.ToString().ToLower.Contains("amount") OrElse column.Header.ToString().ToLower.Contains("quantity") OrElse column.Header.ToString().ToLower.Contains("weight") OrElse column.Header.ToString().ToLower.Contains("index") OrElse column.Header.ToString().ToLower.Contains("shippingunit") OrElse column.Header.ToString().ToLower.Contains("counted")) Then
                    column.Binding.StringFormat = "N2"
                ElseIf column.Header.ToString().ToLower.Contains("percentage") OrElse column.Header.ToString().ToLower.Contains("prozent") Then
                    ' The escaped % is printed as a character, so the value is not multiplied by
                    ' 100: 42 shows as "42%".
                    column.Binding.StringFormat = "{0:#\%}"
                Else
                    column.Binding.StringFormat = "C2"
                End If

                column.CellStyle = styleRight
            Else
                column.CellStyle = styleLeft
                column.MaxWidth = 300
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed setting string format for column " + e.Column.Header.ToString(), True, False)
        End Try
    End Sub

    ''' <summary>
    ''' After the columns exist, shows the filter panels that fit them and fills the sort choices. A
    ''' panel becomes visible when its Tag is empty, equals a column header ignoring case, or is
    ''' "OrderBy". Each column's raw name goes into dictOrderByColumns before the header itself is
    ''' translated, so panel Tags must match database column names.
    ''' </summary>
    Private Sub onColumnsGenerated(sender As Object, e As EventArgs)
        Try
            If TypeOf sender Is DataGrid Then

                Dim activeSender As DataGrid = CType(sender, DataGrid)
                hideFilters()

                Dim hasStringFilters = False

                'set visibility of included filters
                For Each oneColumn As System.Windows.Controls.DataGridColumn In activeSender.Columns

                    For Each UICtrl As Object In panelFilters.Children
                        If TypeOf UICtrl Is StackPanel AndAlso Not IsNothing(CType(UICtrl, StackPanel).Tag) Then
                            If String.IsNullOrEmpty(CType(UICtrl, StackPanel).Tag.ToString()) _
                                OrElse CType(UICtrl, StackPanel).Tag.ToString().ToUpper.Equals(oneColumn.Header.ToString.ToUpper()) _
                                OrElse CType(UICtrl, StackPanel).Tag.ToString().ToUpper.Equals("OrderBy".ToUpper()) Then
                                CType(UICtrl, StackPanel).Visibility = Visibility.Visible
                                ' Any panel made visible, including the order-by panel, later
                                ' reveals the actualize button.
                                hasStringFilters = True
                            End If
                        End If

                        ' Print options appear only for the statistics grid, not for procedure
                        ' results.
                        If Equals(activeSender, dgDatabaseView) Then
                            spPrintOptions.Visibility = Visibility.Visible
                        End If

                    Next

                    'fill up the sortitems of the CBO
                    Try
                        ' The binding is refreshed after each added column because a Dictionary
                        ' sends no change notifications to the combobox.
                        dictOrderByColumns.Add(oneColumn.Header, GermanDictionary.translate(oneColumn.Header.ToString()))
                        refreshBinding()
                    Catch ex As Exception

                    End Try

                    oneColumn.Header = GermanDictionary.translate(oneColumn.Header.ToString())
                Next

                adaptRibbonMenu()

                ' The actualize button shows only when at least one panel was made visible; the
                ' clear button is shown in every case.
                btnActualize.Visibility = If(Not hasStringFilters, Visibility.Collapsed, Visibility.Visible)
                btnClearFilters.Visibility = Visibility.Visible

            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed in onColumnsGenerated", True, False)
        End Try
    End Sub


    ''' <summary>
    ''' Adapt the ribbonbar menu to this module
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub adaptRibbonMenu()

        ' While the control is not visible nothing happens. Otherwise the visible grid is
        ' determined, and the procedure grid takes precedence when both are visible.
        Try
            ' if statistics-module is not active currently, there is no need to alter the menu (case: active tab is main window)
            If Not Me.IsVisible Then

            Else

                Dim activeDataGrid As DataGrid = Nothing
                If dgDatabaseView.IsVisible Then
                    activeDataGrid = dgDatabaseView
                End If
                If dgDatabaseViewProc.IsVisible Then
                    activeDataGrid = dgDatabaseViewProc
                End If

            End If


        Catch ex As Exception

            LogManager.logError(ex, "Failed adapting link ribbonbuttons.", True, False)

        End Try

    End Sub

    ''' <summary>
    ''' Makes cboOrderByColumn1 re-read its items after dictOrderByColumns changed. A missing
    ''' combobox raises an exception that this method's own catch logs.
    ''' </summary>
    Protected Overridable Sub refreshBinding()
        Try
            If Not IsNothing(cboOrderByColumn1) Then
                cboOrderByColumn1.Items.Refresh()
                Dim bindingExpression As BindingExpression = cboOrderByColumn1.GetBindingExpression(ItemsControl.ItemsSourceProperty)
                If Not IsNothing(bindingExpression) Then
                    bindingExpression.UpdateTarget()
                End If
            Else
                Throw New Exception("refreshBinding: cboOrderByColumn1 Property not set")
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Failed to refresh binding.", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds filtersToApply from the visible inputs of tagged filter panels and reloads the
    ''' current view with them, keeping the limit box as it is. Labels and the order-by combobox are
    ''' skipped. Text, date and combo inputs fill their tag through fillPlaceholder, and a checked
    ''' toggle adds its tag unchanged.
    ''' </summary>
    Private Sub actualizeFilter()

        Try

            ' Without a loaded view, shown by a missing grid Tag, nothing is collected or
            ' reloaded.
            If Not IsNothing(dgDatabaseView) AndAlso Not IsNothing(dgDatabaseView.Tag) Then
                filtersToApply.Clear()

                For Each oneFilter As UIElement In panelFilters.Children

                    If TypeOf oneFilter Is StackPanel AndAlso Not String.IsNullOrEmpty(CType(oneFilter, StackPanel).Tag) Then

                        For Each filterVisual As UIElement In CType(oneFilter, StackPanel).Children
                            If filterVisual.IsVisible AndAlso Not TypeOf filterVisual Is Label AndAlso Not Equals(filterVisual, cboOrderByColumn1) Then

                                If TypeOf filterVisual Is TextBox AndAlso Not String.IsNullOrEmpty(CType(filterVisual, TextBox).Tag) Then
                                    ' Whitespace-only text is wiped to empty and adds no filter.
                                    If Not String.IsNullOrWhiteSpace(CType(filterVisual, TextBox).Text) Then
                                        'add to where-filter
                                        filtersToApply.Add(fillPlaceholder(CType(filterVisual, TextBox).Tag, CType(filterVisual, TextBox).Text))
                                    Else
                                        CType(filterVisual, TextBox).Text = ""
                                    End If
                                ElseIf TypeOf filterVisual Is DatePicker Then
                                    If Not String.IsNullOrWhiteSpace(CType(filterVisual, DatePicker).Text) AndAlso Not String.IsNullOrEmpty(CType(filterVisual, DatePicker).Tag) Then
                                        ' The selected date is written in ISO 8601 form, which
                                        ' SQL Server reads the same under any language setting.
                                        filtersToApply.Add(fillPlaceholder(CType(filterVisual, DatePicker).Tag, If(CType(filterVisual, DatePicker).SelectedDate.HasValue, CType(filterVisual, DatePicker).SelectedDate.Value.ToString("yyyy-MM-ddTHH:mm:ss.fff"), CType(filterVisual, DatePicker).Text)))
                                    End If
                                ElseIf TypeOf filterVisual Is ComboBox Then
                                    If Not String.IsNullOrWhiteSpace(CType(filterVisual, ComboBox).Text) AndAlso Not String.IsNullOrEmpty(CType(filterVisual, ComboBox).Tag) Then
                                        ' The combobox's selected value is preferred; typed text
                                        ' that matches no item is used as it is.
                                        If Not IsNothing(CType(filterVisual, ComboBox).SelectedValue) Then
                                            filtersToApply.Add(fillPlaceholder(CType(filterVisual, ComboBox).Tag, CType(filterVisual, ComboBox).SelectedValue.ToString()))
                                        Else
                                            filtersToApply.Add(fillPlaceholder(CType(filterVisual, ComboBox).Tag, CType(filterVisual, ComboBox).Text))
                                        End If

                                    End If
                                    'is radiobutton or checkbox filter
                                Else
                                    ' Controls that are not toggle buttons yield False and add
                                    ' nothing. An indeterminate checkbox passes the first test but
                                    ' fails the HasValue check, so only checked toggles add their
                                    ' tag.
                                    Dim isChecked = If(GetType(System.Windows.Controls.Primitives.ToggleButton).IsAssignableFrom(filterVisual.GetType()), CType(filterVisual, System.Windows.Controls.Primitives.ToggleButton).IsChecked, False)
                                    If Not isChecked.HasValue OrElse isChecked.GetValueOrDefault() Then
                                        If Not String.IsNullOrEmpty(CType(filterVisual, System.Windows.Controls.Primitives.ToggleButton).Tag) AndAlso isChecked.HasValue Then
                                            filtersToApply.Add(CType(filterVisual, System.Windows.Controls.Primitives.ToggleButton).Tag)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next

                LogManager.logDebug("Filters that will be applied: " + String.Join(" AND ", filtersToApply), True, Nothing)

                'reload with current Filters
                loadDatabaseView(dgDatabaseView.Tag, lblCaptionStat.Content, False)

            End If

        Catch ex As Exception
            ' A FormatException from a bare numeric slot ends here, before the reload, so the grid
            ' keeps the previous filter result.
            LogManager.logError(ex, "Statistik aktualisieren fehlgeschlagen.", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets a group's expansion to its selection state while the tab is visible. The handler runs
    ''' on Selected, so selecting a group that has children expands it.
    ''' </summary>
    Private Sub toggleExpanded(sender As Object, e As EventArgs)
        If Me.IsVisible AndAlso Not IsNothing(sender) AndAlso TypeOf sender Is TreeViewItem AndAlso Not String.IsNullOrEmpty(sender.Tag) AndAlso CType(sender, TreeViewItem).Items.Count > 0 Then
            CType(sender, TreeViewItem).IsExpanded = CType(sender, TreeViewItem).IsSelected
        End If
    End Sub

    ''' <summary>
    ''' Opens the selected view or prepares the selected procedure, then normalises tree fonts.
    ''' Views load with filters reset. Procedures only get their caption, tooltip and parameter
    ''' inputs, and run later through executeProcedures. Nothing happens while the tab is hidden or
    ''' when the event was already handled.
    ''' </summary>
    Private Sub treeViewItemSelected(sender As Object, eventA As RoutedEventArgs)

        Try
            'without active tabitem, nothing needs to be done
            If Not Me.IsVisible Then
                Exit Sub
            End If

            If eventA.Handled Then Exit Sub

            If IsNothing(sender) OrElse Not TypeOf sender Is TreeViewItem Then
                Exit Sub
            End If

            Dim tviItem As TreeViewItem = CType(sender, TreeViewItem)
            If Not IsNothing(tviItem.Tag) Then

                ' Marking the bubbling Selected event handled keeps handlers on ancestor nodes
                ' that skip handled events from reacting to the same selection.
                eventA.Handled = True

                If tviItem.Tag.contains(tagViewPrefix) Then
                    'stat fill datagid
                    'clear filters
                    'create filters depending on title
                    loadDatabaseView(tviItem.Tag, tviItem.Header, True)

                ElseIf tviItem.Tag.contains(tagProcedurePrefix) Then
                    lblCaptionProc.Content = tviItem.Header & ": Noch nicht ausgeführt."
                    dgDatabaseViewProc.Tag = tviItem.Tag
                    lblTooltipProc.Content = tviItem.ToolTip
                    createParameterFilters(dgDatabaseViewProc.tag)
                End If

                ' Both trees are reset to bold groups with regular children and regular ungrouped
                ' nodes, and then the selected node alone is made bold.
                Dim treeArray() As TreeViewItem = {tviDatabaseStatistics, tviDatabaseExecutables}
                For Each treeParentitem As TreeViewItem In treeArray
                    'normalize all parents
                    For Each tvi As Object In treeParentitem.Items 'group
                        If TypeOf tvi Is TreeViewItem Then
                            Dim tviSubItem As TreeViewItem = CType(tvi, TreeViewItem)
                            If tviSubItem.Items.Count = 0 Then
                                tviSubItem.FontWeight = FontWeights.Regular
                            Else
                                tviSubItem.FontWeight = FontWeights.Bold
                                For Each snd As Object In tviSubItem.Items
                                    If TypeOf snd Is TreeViewItem Then
                                        CType(snd, TreeViewItem).FontWeight = FontWeights.Regular
                                    End If
                                Next
                            End If
                        End If
                    Next
                Next

                'push selected parent node
                tviItem.FontWeight = FontWeights.Bold
            End If

            adaptRibbonMenu()

        Catch ex As Exception
            LogManager.logError(ex, "Failed in Treeviewitem.Selected.", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' treeMenuSelection changed. show the panel belonging to the selected item
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub treeMenu_SelectedItemChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles treeMenu.SelectedItemChanged

        Try
            If Not IsNothing(treeMenu.SelectedItem) AndAlso TypeOf treeMenu.SelectedItem Is TreeViewItem Then

                DisplayPanel(CType(treeMenu.SelectedItem, TreeViewItem).Tag)
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Failed to select Item", True, False)
        End Try

    End Sub


    Private Sub initializeTreeHandling()

    End Sub

    ''' <summary>
    ''' Show and/or fill the panel with the given datacontext
    ''' </summary>
    ''' <param name="tag">tag referring the type of data that shall be displayed</param>
    ''' <remarks></remarks>
    Private Sub DisplayPanel(tag As String)
        ' Any view or procedure tag collapses to its prefix, e.g. "Statistics.Views.Offers_Open"
        ' becomes "Statistics.Views", so a whole family of nodes maps to one tab.
        If Not String.IsNullOrEmpty(tag) Then
            If tag.StartsWith(tagViewPrefix) Then
                tag = tagViewPrefix
            End If
            If tag.StartsWith(tagProcedurePrefix) Then
                tag = tagProcedurePrefix
            End If
            Me.gridDisplayContent.Visibility = Visibility.Visible

            'tag in tviItem might not be given, but the tag matches the tag of the tabItem
            For Each singleItem As TabItem In Me.tabctrlMenuContent.Items
                ' A tab matches by its own Tag or by the Tag of a Grid used as its content; the
                ' first match is selected.
                If (Not (String.IsNullOrEmpty(singleItem.Tag)) AndAlso singleItem.Tag.Equals(tag)) OrElse
                   (TypeOf singleItem.Content Is Grid AndAlso CType(singleItem.Content, Grid).Tag.Equals(tag)) Then
                    tabctrlMenuContent.SelectedItem = singleItem
                    Exit For
                End If
            Next
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Hiding the statistics grid updates the ribbon for whichever grid is left visible.
    ''' </summary>
    Private Sub dgDatabaseView_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles dgDatabaseView.IsVisibleChanged
        If Not dgDatabaseView.IsVisible Then
            'Ribbon anpassen
            adaptRibbonMenu()
        End If
    End Sub

    ''' <summary>
    ''' Clearing before actualizing reloads the current view unfiltered. clearFilters sets the limit
    ''' to 100 and the reload keeps it, so the query uses "TOP (100)" even for small views.
    ''' </summary>
    Private Sub btnClearFilters_Click(sender As Object, e As RoutedEventArgs) Handles btnClearFilters.Click
        clearFilters()
        actualizeFilter()
    End Sub
End Class
