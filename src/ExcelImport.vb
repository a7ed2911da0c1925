' Imports article data from an Excel sheet into the database on a background thread, with a shared
' wait screen that shows progress. startImportArticleData starts importExcelArticleData on a new
' thread, but only if no import thread is still alive. checkImportExcelFile is separate: it checks
' the configured path and sheet name and asks the user to confirm. The import reads the sheet
' through the ACE OLE DB provider and matches rows to articles by article number. It creates or
' updates articles, marks unmatched zero-stock articles as deleted, and saves them all in one
' call. The wait screen's close button can set importCancelled through a handler registered in the
' shared constructor, and the row loop checks that flag.
Imports System.Data.OleDb
Imports System.Windows
Public Class ExcelImport

    ''' <summary>
    ''' Thread used for background operations. Used to be able to abort the thread when closing the waitscreen by the close button.
    ''' </summary>
    Private Shared currentBackgroundThread As System.Threading.Thread
    ''' <summary>
    ''' Set by the close handler, reset by startImportArticleData before each new thread, and
    ''' checked by the import loop before every row.
    ''' </summary>
    Private Shared importCancelled As Boolean = False
#Region "WaitScreen"

    ''' <summary>
    ''' Cached wait screen behind the waitScreen property; it may be swapped for the object in
    ''' newWaitScreenObjectWhenOldIsNoLongerAlive.
    ''' </summary>
    Private Shared _waitScreen As windowWaitScreen

    ''' <summary>
    ''' Parameterless delegate type so that initWaitScreen can be passed to Dispatcher.Invoke.
    ''' </summary>
    Private Delegate Sub InWrongThreadDelegate()

    ''' <summary>
    ''' Existing waitscreen or new object if needed. Ensures that no duplicates are created and that the next object is created in the 
    ''' right dispatcher thread.
    ''' </summary>
    Public Shared ReadOnly Property waitScreen As windowWaitScreen
        Get
            ' A screen that exists and is visible is reused as it is; it is rebuilt only when
            ' missing or hidden.
            If IsNothing(_waitScreen) OrElse Not _waitScreen.IsVisible Then
                ' The existing screen belongs to another dispatcher thread, so it cannot be
                ' replaced from here; initWaitScreen is run on its own dispatcher instead.
                If Not IsNothing(_waitScreen) AndAlso Not _waitScreen.Dispatcher.CheckAccess Then
                    ' A calling thread without a dispatcher jumps past the rebuild and falls
                    ' through to the initWaitScreen call below on the old object.
                    If (IsNothing(System.Windows.Threading.Dispatcher.FromThread(System.Threading.Thread.CurrentThread))) Then
                        GoTo skipMessyWaitScreen
                    End If
                    _waitScreen.Dispatcher.Invoke(New InWrongThreadDelegate(AddressOf _waitScreen.initWaitScreen))
                    ' If the old screen's dispatcher did not produce a replacement, initWaitScreen
                    ' is invoked again through the dispatcher of a newly created Application.
                    If IsNothing(_waitScreen.newWaitScreenObjectWhenOldIsNoLongerAlive) Then
                        Dim temp As System.Windows.Application
                        temp = New System.Windows.Application

                        temp.Dispatcher.Invoke(New InWrongThreadDelegate(AddressOf _waitScreen.initWaitScreen))
                    End If
                    ' Adopt the replacement and clear its link, so the same handover is not
                    ' followed again on the next access.
                    If Not IsNothing(_waitScreen.newWaitScreenObjectWhenOldIsNoLongerAlive) Then
                        _waitScreen = _waitScreen.newWaitScreenObjectWhenOldIsNoLongerAlive
                        _waitScreen.newWaitScreenObjectWhenOldIsNoLongerAlive = Nothing
                    End If
                    Return _waitScreen
                Else
                    ' Same thread, or no screen yet: create a new screen in Major display mode.
                    _waitScreen = New windowWaitScreen(windowWaitScreen.DisplayModeOption.Major)
                    With _waitScreen
                        .Title = "Artikelimport"
                        .logDebugMajor = False
                        .Width = 500
                    End With
                End If
skipMessyWaitScreen:
            End If
            ' Runs on every path except the cross-thread one above, which returns early.
            _waitScreen.initWaitScreen()
            ' Same replacement handover as on the cross-thread path, in case initWaitScreen
            ' produced a new object.
            If Not IsNothing(_waitScreen) AndAlso Not IsNothing(_waitScreen.newWaitScreenObjectWhenOldIsNoLongerAlive) Then
                _waitScreen = _waitScreen.newWaitScreenObjectWhenOldIsNoLongerAlive
                _waitScreen.newWaitScreenObjectWhenOldIsNoLongerAlive = Nothing
            End If
            Return _waitScreen
        End Get
    End Property

    'Even if the "Close Waitscreen" button is not shown, this even can be called when the close button ("X") is clicked by the user. 
    'If a background Thread is running, then show a messagebox that asks if the process should be stopped.
    Private Shared Sub handleWaitScreenCloseEvent()
        ' Nothing happens when no import thread has ever been started.
        If Not IsNothing(currentBackgroundThread) Then
            If Not IsNothing(currentBackgroundThread) AndAlso currentBackgroundThread.IsAlive() Then
                ' Yes closes the screen and sets the cancel flag; No leaves the import thread
                ' running.
                If MessageBox.Show("Soll der Vorgang abgebrochen werden?", "Abbrechen?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    If Not IsNothing(_waitScreen) Then
                        _waitScreen.closeWaitScreen(windowWaitScreen.DisplayModeOption.None)
                    End If

                    ' The import thread stops before its next row, so its Finally block still
                    ' closes the Excel connection and the wait screen.
                    importCancelled = True
                End If
            Else
                ' The thread has already finished, so the screen is just closed without asking.
                If Not IsNothing(_waitScreen) Then
                    _waitScreen.closeWaitScreen(windowWaitScreen.DisplayModeOption.None)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared constructor, so the handler for the shared closeClicked event is registered once,
    ''' before any shared member of this class is first used.
    ''' </summary>
    Shared Sub New()
        AddHandler windowWaitScreen.closeClicked, AddressOf handleWaitScreenCloseEvent
    End Sub
#End Region
    Public Shared Function startImportArticleData() As Boolean
        Try
            ' Only one import at a time; a live thread gives an info message and a False result.
            If IsNothing(currentBackgroundThread) OrElse Not currentBackgroundThread.IsAlive Then
                Dim temp As windowWaitScreen
                ' Reading the property here creates or refreshes the wait screen on the calling
                ' thread, not on the background thread.
                temp = waitScreen 'Refresh waitscreen if necessary
                ' Reset before the new thread starts; otherwise an earlier cancel would stop the
                ' new import at its first row.
                importCancelled = False
                currentBackgroundThread = New System.Threading.Thread(AddressOf ExcelImport.importExcelArticleData)
                currentBackgroundThread.Start()
                ' True means only that the thread was started; the thread's Integer result is not
                ' used here.
                Return True
            Else
                LogManager.logInfoMessageBox("Der Import läuft bereits.", "Info", True, True)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Sync article data from Excel file failed.", True, False)
        End Try
        ' Reached after an exception or when an import is already running.
        Return False
    End Function



    ''' <summary>
    ''' Returns True only when both settings are filled, the file exists, and the user confirms with
    ''' OK. Or evaluates both checks, which is harmless here.
    ''' </summary>
    Public Shared Function checkImportExcelFile() As Boolean
        If String.IsNullOrEmpty(SystemOptionsManager.ArticleImportExcelSheetName) Or String.IsNullOrEmpty(SystemOptionsManager.ArticleImportPath) Then
            MessageBox.Show("Pfad zur Exceldatei bzw. Mappenname nicht angegeben. Import kann nicht durchgeführt werden." & Environment.NewLine & "Pfad zur Datei kann in den Systemoptionen geändert werden.")
            Return False
        End If

        If Not My.Computer.FileSystem.FileExists(SystemOptionsManager.ArticleImportPath) Then
            MessageBox.Show("Import-Datei " & SystemOptionsManager.ArticleImportPath & " nicht gefunden. Pfad zur Datei kann in den Systemoptionen geändert werden.")
            Return False
        End If

        Dim ExcelFileInfo As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(SystemOptionsManager.ArticleImportPath)

        ' A last import at or after midnight today counts as today; the prompt then shows its time
        ' and the file's last write time.
        If Not IsNothing(SystemOptionsManager.LastArticleImportDate) AndAlso SystemOptionsManager.LastArticleImportDate >= Date.Today Then
            If MsgBox("Heute wurde bereits ein Import um " & SystemOptionsManager.LastArticleImportDate.ToString("HH:mm") & " Uhr durchgeführt. " & System.Environment.NewLine & "Die Excel-Tabelle wurde zuletzt am " & ExcelFileInfo.LastWriteTime.ToString("dd.MM.yyyy HH:mm") & " Uhr geändert. " & System.Environment.NewLine & "Soll der Import erneut durchgeführt werden?", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                Return False
            Else
                Return True
            End If
        Else
            If MsgBox("Soll die Artikelliste importiert werden? Dieser Vorgang kann mehrere Minuten dauern.", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Sync articles from Excel file to DB. Artikel wird importiert, aktualisiert, falls geändert.
    ''' </summary>
    ''' <returns>Number of updated/added Articles, 0 if nothing was imported or -1 in case of an error.</returns>
    Private Shared Function importExcelArticleData() As Integer
        ' The sheet name is used as the OLE DB table name, with "$" appended in the query below.
        Dim ArticleTable As String = SystemOptionsManager.ArticleImportExcelSheetName

        Dim ExcelConnection As OleDbConnection = Nothing

        Dim dsDataSet As New DataSet
        Try
            Dim currUser As Users
            ' The user check runs before the Excel file is opened; a missing or inactive user
            ' gives 0.
            currUser = ACLManager.getCurrentUser(Configs.BrisaTecConfig.RootNameSpace)

            If IsNothing(currUser) Then
                MsgBox("Kein Benutzer gefunden oder nicht mit Datenbank verbunden.", MsgBoxStyle.OkOnly, "Import kann nicht durchgeführt werden")
                Return 0
            End If

            If currUser.isInactive Then
                MsgBox("Aktueller Benutzer ist deaktiviert.", MsgBoxStyle.OkOnly, "Import kann nicht durchgeführt werden")
                Return 0
            End If

            LogManager.logDebug("Importing Excel File: " + SystemOptionsManager.ArticleImportPath, True, Nothing)
            ' HDR=YES makes the first sheet row the column header, so data rows start at the
            ' second sheet row.
            ExcelConnection = New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + SystemOptionsManager.ArticleImportPath + ";Extended Properties='Excel 12.0 XML;HDR=YES;';")
            ExcelConnection.Open()
            Dim ExcelDataAdapter As New OleDbDataAdapter("SELECT * FROM [" + ArticleTable + "$]", ExcelConnection)
            ' The filled table is the only one in the DataSet, so Tables(0) below refers to it.
            ExcelDataAdapter.Fill(dsDataSet, ArticleTable)

            ' newlyFilledArticles holds existing articles matched by a row and decides later which
            ' ones are kept; ArticlesToSave gathers new, changed and deleted articles for one save
            ' call.
            Dim newlyFilledArticles As New List(Of Article)
            Dim ArticlesToSave As New List(Of Article)

            AlraVex.getArticleList(False)

            Dim counter As Integer = 0

            'If import failed at some point, we do not want to delete articles. 

            If dsDataSet.Tables.Count > 0 AndAlso dsDataSet.Tables(0).Columns.Count > 2 Then
                ' One entry per failing row; any entry blocks all deletions and triggers the
                ' error-log prompt at the end.
                Dim failureLog As New List(Of String)

                'Iterate through rows. Column 0 is the int type article number, column 1 is the article description. Column 2 is the type (item, device, part, labor, other)
                For Each row As DataRow In dsDataSet.Tables(0).Rows
                    ' Cancel returns -1 before anything is saved, because saving happens only
                    ' after the loop; the Finally block still runs.
                    If importCancelled Then Return -1
                    counter += 1
                    ' Logs every 50 rows and updates the screen every 20. For 130 rows: log at 50
                    ' and 100, screen at 20, 40 and so on up to 120, then full after the loop.
                    If counter Mod 50 = 0 Then
                        LogManager.logDebug("Importiere " & counter & " von " & dsDataSet.Tables(0).Rows.Count & " Artikeln.", True, Nothing)
                    End If
                    If counter Mod 20 = 0 Then
                        waitScreen.updateProgressMajor("Importiere " & counter & " von " & dsDataSet.Tables(0).Rows.Count & " Artikeln.", counter, dsDataSet.Tables(0).Rows.Count)
                    End If

                    Dim description As String = Article.sanitizeDescription(row.Item(1).ToString, " ")

                    Try
                        ' Looks up the article number in a filter string; single quotes are
                        ' doubled, so A'1 becomes 'A''1'.
                        Dim CurrentList As List(Of Article) = ObjectCreationManager.getListByFilter("ArticleNo = '" & row.Item(0).ToString.Replace("'", "''") & "'", GetType(Article), ObjectCreationManager.defaultRootNameSpace).Cast(Of Article).ToList
                        If IsNothing(CurrentList) OrElse CurrentList.Count = 0 Then
                            'Create new article if database has no article with this article no.
                            Dim NewArticle As New Article(True)
                            ' The new article has no ID yet, which later counts it as added rather
                            ' than updated.
                            NewArticle.BeginEdit(NewArticle)
                            NewArticle.articleNo = row.Item(0).ToString
                            NewArticle.description = description
                            NewArticle.articleTypeToken = Article.getTypeToken(row.Item(2).ToString)
                            NewArticle.state = State.getState(State.DefaultStates.None, DBs.BrisaTecDB.TAB.Article)
                            ArticlesToSave.Add(NewArticle)
                        ElseIf CurrentList.Count >= 1 Then
                            ' When several articles share the number, only the first is used and
                            ' kept.
                            Dim CurrArticle As Article = CurrentList.First
                            newlyFilledArticles.Add(CurrArticle)
                            ' Saved only if type, description or state differs; the state is
                            ' compared against None, so a deleted article listed in the sheet is
                            ' restored.
                            If Not CurrArticle.articleTypeToken.ToString.Equals(Article.getTypeToken(row.Item(2).ToString).ToString) OrElse Not CurrArticle.description.Equals(description) OrElse Not CurrArticle.state.Equals(State.getState(State.DefaultStates.None, DBs.BrisaTecDB.TAB.Article)) Then
                                CurrArticle.BeginEdit(CurrArticle)
                                CurrArticle.articleTypeToken = Article.getTypeToken(row.Item(2).ToString).ToString
                                CurrArticle.description = description
                                CurrArticle.state = State.getState(State.DefaultStates.None, DBs.BrisaTecDB.TAB.Article)
                                ArticlesToSave.Add(CurrArticle)
                            End If
                        End If
                    Catch ex As Exception
                        ' The index is zero-based within the data rows, so index 0 is the second
                        ' sheet row because of the header.
                        failureLog.Add("Fehler beim Importieren von Zeile " & dsDataSet.Tables(0).Rows.IndexOf(row) & If(Not IsNothing(row.Item(0)), ",  1: " & row.Item(0), "") & If(Not IsNothing(row.Item(1)), ", 2: " & row.Item(1).ToString, ""))
                        LogManager.logError(ex, failureLog.Last, True, False)
                    End Try

                Next

                ' Forces the bar to full, since the in-loop update only fires on multiples of 20.
                waitScreen.updateProgressMajor("Importiere " & counter & " von " & dsDataSet.Tables(0).Rows.Count & " Artikeln.", dsDataSet.Tables(0).Rows.Count, dsDataSet.Tables(0).Rows.Count)

                'Throw away articles not marked for deletion that exist in the excel and are therefore not to be deleted 
                Dim ArticleList As List(Of Article) = ObjectCreationManager.getObjectList(GetType(Article), Configs.BrisaTecConfig.RootNameSpace, False, False, True).Cast(Of Article).ToList

                ' All articles are loaded and those already in deleted state are left out of the
                ' deletion pass.
                Dim nonDeletedArticles As List(Of Article) = ArticleList.FindAll(Function(x) Not x.inDeletedState)

                Dim notDeletedArticlesWithStock As New List(Of Article)

                For Each artikel As Article In nonDeletedArticles
                    ' An article is kept only if a sheet row matched it by number. If any row
                    ' failed, no article is deleted.
                    If failureLog.Count = 0 AndAlso Not artikel.inDeletedState AndAlso newlyFilledArticles.FindAll(Function(x) x.articleNo = artikel.articleNo).Count = 0 Then
                        artikel.BeginEdit(artikel)
                        ' Only articles with zero stock are marked deleted; others have their edit
                        ' cancelled and are listed in the final message.
                        If artikel.stock = 0 Then
                            artikel.state = State.getState(State.DefaultStates.Deleted, DBs.BrisaTecDB.TAB.Article)
                            ArticlesToSave.Add(artikel)
                        Else
                            'Cannot set article to deleted, because still stock is set. Log and cancel edit.
                            LogManager.logDebug(artikel.translatedFullDocumentName & ": Cannot set article to state deleted because there is still stock set. ", True, Nothing)
                            artikel.CancelEdit(artikel)
                            notDeletedArticlesWithStock.Add(artikel)
                        End If

                    End If
                Next

                ' With nothing to save, a warning is shown, 0 is returned, and
                ' LastArticleImportDate stays unchanged.
                If ArticlesToSave.Count > 0 Then
                    ' This count excludes new articles. For example, 3 new and 2 changed give
                    ' added 3 and updated 2.
                    Dim updatedArticleCount As Integer = ArticlesToSave.FindAll(Function(x) Not x.inDeletedState And x.ID.HasValue).ToList.Count
                    Dim addedArticleCount As Integer = ArticlesToSave.FindAll(Function(x) Not x.inDeletedState And Not x.ID.HasValue).Count
                    ' Articles marked deleted here all came from the database, so they have an ID.
                    Dim deletedArticleCount As Integer = ArticlesToSave.FindAll(Function(x) x.inDeletedState And x.ID.HasValue).Count

                    waitScreen.updateProgressMajor("Speichere " & ArticlesToSave.Count & " neue/geänderte Artikel.", dsDataSet.Tables(0).Rows.Count, dsDataSet.Tables(0).Rows.Count)
                    ' Only a successful save updates LastArticleImportDate, which drives the
                    ' "already imported today" prompt in checkImportExcelFile.
                    If BaseClassData.SaveObjects(ArticlesToSave.Cast(Of BaseClassData).ToList, False) Then
                        SystemOptionsManager.beginEditSystemOptions()
                        SystemOptionsManager.LastArticleImportDate = DateTime.Now
                        SystemOptionsManager.saveSystemOptions()
                        Dim importFinishedMessage As String = "Artikelimport erfolgreich abgeschlossen. " & ArticlesToSave.Count & " Artikel wurden eingelesen:" & Environment.NewLine & " - " & addedArticleCount & " neue Artikel hinzugefügt. " & Environment.NewLine & " - " & updatedArticleCount & " Artikel geupdated. " & Environment.NewLine & " - " & deletedArticleCount & " Artikel gelöscht." & Environment.NewLine
                        If notDeletedArticlesWithStock.Count > 0 Then
                            importFinishedMessage = importFinishedMessage & Environment.NewLine & "Folgende Artikel wurden NICHT gelöscht, weil sie noch Lagerbestand haben: " & Environment.NewLine & String.Join(Environment.NewLine, notDeletedArticlesWithStock.Select(Function(x) x.translatedFullDocumentName).ToList) & Environment.NewLine
                        End If
                        importFinishedMessage = importFinishedMessage & "Starten Sie die Lagerverwaltung neu, um die Änderungen zu sehen."
                        LogManager.logDebug(importFinishedMessage, True, Nothing)
                        MsgBox(importFinishedMessage, MsgBoxStyle.OkOnly, "Artikelimport beendet")
                        ' The import still counts as finished when rows failed; choosing to view
                        ' the log returns -1 although the articles were saved.
                        If failureLog.Count > 0 Then


                            If MsgBox("Es sind " & failureLog.Count & " Fehler beim Import aufgetreten. " & Environment.NewLine & "Fehlerlog anzeigen?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                                LogManager.showLogUI()
                                Return -1
                            End If
                        End If
                        ' Counts new and updated articles, not deleted ones. For example, 3 new, 2
                        ' changed and 4 deleted give 5.
                        Return ArticlesToSave.FindAll(Function(x) Not x.inDeletedState).ToList.Count
                    Else
                        ' A failed save falls through the Finally block to the generic failure
                        ' message and -1.
                        MsgBox("Beim Speichern der Artikel ist ein Fehler aufgetreten. Bitte überprüfen Sie die Logdatei.")
                    End If
                Else
                    LogManager.logWarning("0 Artikel importiert. Prüfen Sie eventuell die Logdatei. ", True)
                    MsgBox("0 Artikel importiert. Prüfen Sie eventuell die Logdatei. ")
                    Return 0
                End If
            Else
                ' A sheet with fewer than three columns is rejected before any article is touched.
                MsgBox("Die Excel-Datei kann nicht gelesen werden. Es sind keine Tabellen oder keine Spalten vorhanden.")
                Return -1
            End If
        Catch ex As Exception
            ' The hint depends on whether the message contains "already opened"; any other
            ' exception gets the provider hint.
            LogManager.logFatalError(ex, "Excel Import fehlgeschlagen. " & If(ex.Message.Contains("already opened"), "Möglicherweise ist die Excel-Tabelle momentan von einem anderen Benutzer geöffnet.", "Möglicherweise ist der 'Microsoft.ACE.OLEDB.12.0'-Provider nicht auf dem Computer registriert (Treiber Y:Service\AccessDatabaseEngine.exe auf dem PC installieren)."), True)
        Finally
            ' Runs on every exit from the Try, including cancel and early returns, so the
            ' connection and screen are closed each time.
            If Not IsNothing(ExcelConnection) Then ExcelConnection.Close()
            If Not IsNothing(_waitScreen) Then
                _waitScreen.closeWaitScreen(windowWaitScreen.DisplayModeOption.None)
            End If
        End Try

        ' Reached only after a failed save or a caught exception.
        MsgBox("Der Import ist fehlgeschlagen. Bitte überprüfen Sie die Logdatei. ")
        Return -1
    End Function
End Class
