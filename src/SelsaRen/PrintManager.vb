' Picks a Crystal Reports file and a printer for a named report, fills in the report's parameters,
' and then prints it, previews it in a window or exports it as a PDF. The choice of report and
' printer comes from the current user's PrintRelation records when one fits, and otherwise from
' SystemOptionsManager defaults. The PrintRelation records are loaded once into the shared
' _printRelationList by InitializeData, and every lookup calls InitializeData itself first.
' Objects to print arrive as one BaseClassData or a list of them: their IDs go into report
' parameter 0, and a one-letter type token from ReportTypeToken usually goes into the parameter
' after the IDs. Before filling parameters, the print, preview and PDF paths point the report's
' data connections at the configured SQL Server database through setDataBase.
Option Explicit On
Imports BrisaTec.DBs
Imports BrisaTec.Configs
Imports BrisaTec.HelperClasses
Imports BrisaTec.SystemOptionsManager
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportAppServer.DataDefModel
Imports CrystalDecisions.Shared
Imports System.data.SqlClient
Imports System.IO
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.IO.Compression
Imports System.ComponentModel
Imports System.Windows

Namespace SelsaRen
    Partial Public Class PrintManager

        ''' <summary>
        ''' Tells CreatePDF what to do once the file exists. CreateMail and CreateAndSendSMTPMail
        ''' hand the file to MailAndFaxHelper; SaveOnly and CreateFaxMail both reach the Case Else
        ''' branch, which only saves the file and may open it.
        ''' </summary>
        Private Enum PDFExportType
            SaveOnly = 0
            CreateMail = 1
            CreateAndSendSMTPMail = 2
            CreateFaxMail = 3
        End Enum
        ''' <summary>
        ''' Cached result of ACLManager.getCurrentUser. If that call returns Nothing, the cache
        ''' stays empty and the next read of currentUser asks again.
        ''' </summary>
        Private Shared _currentUser As Users
        ''' <summary>
        ''' Shared by every lookup in the class and filled by InitializeData. It stays Nothing until
        ''' a current user is known, so FindAll on it throws until then; the lookup methods catch
        ''' that and return an empty result.
        ''' </summary>
        Private Shared _printRelationList As List(Of PrintRelation)
        ''' <summary>
        ''' Fills _currentUser lazily on first read, using the configured root namespace.
        ''' </summary>
        Private Shared ReadOnly Property currentUser As Users
            Get
                If IsNothing(_currentUser) Then
                    _currentUser = ACLManager.getCurrentUser(BrisaTec.Configs.BrisaTecConfig.RootNameSpace)
                End If
                Return _currentUser
            End Get
        End Property
        ''' <summary>
        ''' Joins object IDs into the first report parameter; for example, IDs 12 and 15 become
        ''' "12|15".
        ''' </summary>
        Private Const arraySeparationChar As Char = "|"c
        ''' <summary>
        ''' Set only after InitializeData has completed without an exception. Once True,
        ''' InitializeData returns at once on every later call.
        ''' </summary>
        Private Shared isDataInitialized As Boolean = False
        ''' <summary>
        ''' Maps the two offer reports to the names of the properties that hold the printed marker
        ''' and the document date.
        ''' </summary>
        Private Shared printedFieldName As New Dictionary(Of ReportName, String) From {{ReportName.OfferPrint, "documentPrinted"}, {ReportName.OfferPDF, "documentPrinted"}}
        Private Shared documentDateFieldName As New Dictionary(Of ReportName, String) From {{ReportName.OfferPrint, "documentDate"}, {ReportName.OfferPDF, "documentDate"}}
        ''' <summary>
        ''' Maps print types to the token passed as a report parameter. EMail and PDF share "P", so
        ''' the token alone cannot tell those two apart.
        ''' </summary>
        Private Shared ReportTypeToken As New Dictionary(Of PrintType, String) From {{PrintType.EMail, "P"}, {PrintType.Print, "O"}, {PrintType.PDF, "P"}, {PrintType.Copy, "C"}, {PrintType.Fax, "F"}, {PrintType.Special, "S"}}
        ''' <summary>
        ''' Ensures PrintStatistics logs the installed printer list at most once per process, on its
        ''' first printer failure.
        ''' </summary>
        Private Shared displayedPrinterNames As Boolean = False
        ''' <summary>
        ''' Asks ObjectCreationManager for the PrintRelation list with the given flags, then calls
        ''' InitializeData. InitializeData returns immediately once isDataInitialized is True, and
        ''' it only refills _printRelationList when that list is Nothing or empty.
        ''' </summary>
        Public Shared Sub reloadPrintRelationsFromDB()
            ObjectCreationManager.getObjectList(GetType(PrintRelation), BrisaTec.Configs.BrisaTecConfig.RootNameSpace, False, False, True)
            InitializeData()
        End Sub
        ''' <summary>
        ''' Loads the current user's PrintRelation rows, filtered on the UsersID column, into the
        ''' shared list. If no user is known, it returns without setting the flag, so a later call
        ''' tries again. Exceptions are logged and leave the flag False.
        ''' </summary>
        Private Shared Sub InitializeData()
            Try
                If isDataInitialized Then Exit Sub
                If IsNothing(currentUser) Then Exit Sub

                ' Queries only when the list is missing or empty, so relations already held are
                ' kept.
                If IsNothing(_printRelationList) OrElse _printRelationList.Count = 0 Then
                    _printRelationList = (From p As PrintRelation In ObjectCreationManager.getListByFilter(currentUser.usersID, "UsersID", GetType(PrintRelation), String.Empty, False)).ToList
                End If

                ' An empty result becomes an empty list rather than Nothing, so later FindAll
                ' calls have something to search.
                If IsNothing(_printRelationList) OrElse _printRelationList.Count = 0 Then
                    _printRelationList = New List(Of PrintRelation)
                End If
                isDataInitialized = True
            Catch ex As Exception
                LogManager.logError(ex, "Could not initialize PrintRelationList. ", True)
                Exit Sub
            End Try
        End Sub
        ''' <summary>
        ''' Returns every relation whose reportPath description equals the report name or the name
        ''' plus "Copy", ignoring case. For example, OfferPrint matches both "OfferPrint" and
        ''' "OfferPrintCopy". Any exception, including one caused by a list that is still Nothing,
        ''' gives an empty list.
        ''' </summary>
        Public Shared Function getPrintRelations(ByVal documentName As ReportName) As List(Of PrintRelation)
            Try
                InitializeData()
                Dim result As New List(Of PrintRelation)
                ' Each alternative checks reportPath for Nothing itself, so the non-short-circuit
                ' Or cannot dereference Nothing.
                result = _printRelationList.FindAll(Function(x) (Not IsNothing(x.reportPath) AndAlso String.Equals(x.reportPath.UNCDescription, documentName.ToString, StringComparison.CurrentCultureIgnoreCase)) Or
                    (Not IsNothing(x.reportPath) AndAlso String.Equals(x.reportPath.UNCDescription, documentName.ToString & "Copy", StringComparison.CurrentCultureIgnoreCase)))
                Return result
            Catch ex As Exception
                Return New List(Of PrintRelation)
            End Try
        End Function


        ''' <summary>
        ''' Matches only the exact report name, ignoring case. With one hit it returns that
        ''' relation; with several it returns the one with the highest ID; with none, or on any
        ''' exception, it returns Nothing.
        ''' </summary>
        Private Shared Function getPrintRelation(ByVal documentName As ReportName) As PrintRelation
            Try
                InitializeData()
                Dim result As PrintRelation = Nothing
                LogManager.logDebug("Searching printrelations for report: " & documentName.ToString)

                Dim print As List(Of PrintRelation) = _printRelationList.FindAll(Function(x) Not IsNothing(x.reportPath) AndAlso String.Equals(x.reportPath.UNCDescription, documentName.ToString, StringComparison.CurrentCultureIgnoreCase)).ToList
                If print.Count = 1 Then
                    result = print.First
                ElseIf print.Count > 1 Then
                    ' Sorting by ID descending and taking the first picks the most recently
                    ' created relation when IDs increase, for example ID 40 over ID 7.
                    result = (From x In print Order By x.ID Descending).First
                    LogManager.logDebug(print.Count & " printRelations found for " & documentName.ToString & " returning the newest, PrintRelationID " & result.ID)
                End If
                Return result
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Same matching rule as the ReportName overload, but takes a free-text name, so
        ''' PrintStatistics can look up reports that have no ReportName member.
        ''' </summary>
        Private Shared Function getPrintRelation(ByVal documentName As String) As PrintRelation
            Try
                InitializeData()
                Dim result As PrintRelation = Nothing
                Dim print As List(Of PrintRelation) = _printRelationList.FindAll(Function(x) Not IsNothing(x.reportPath) AndAlso String.Equals(x.reportPath.UNCDescription, documentName.ToString, StringComparison.CurrentCultureIgnoreCase)).ToList
                If print.Count = 1 Then
                    result = print.First
                ElseIf print.Count > 1 Then
                    result = (From x In print Order By x.ID Descending).First
                    LogManager.logDebug(print.Count & " printRelations found for " & documentName.ToString & " returning the newest, PrintRelationID " & result.ID)
                End If
                Return result
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Prints a report selected by name and restricted by a Crystal record-selection formula
        ''' rather than by object IDs. Unlike the other entry points, it does not call setDataBase
        ''' or set any parameters. It returns True once it has previewed, exported or printed, and
        ''' False when no report is found, the file is missing, or an exception occurs.
        ''' </summary>
        Public Shared Function PrintStatistics(statisticName As String, filterString As String, statisticDescription As String, previewOnly As Boolean, printType As PrintType) As Boolean
            Dim printReport As New ReportDocument
            Try
                ' Uses the string overload, so the statistic name is compared directly against the
                ' relation descriptions.
                Dim printRel As PrintRelation = getPrintRelation(statisticName)
                Dim reportPath As String = String.Empty
                Dim printerName As String = String.Empty

                ' A relation is used only when it has both a report path and a printer path;
                ' otherwise the code falls through to the defaults.
                If Not IsNothing(printRel) AndAlso Not IsNothing(printRel.reportPath) AndAlso Not IsNothing(printRel.printerPath) Then
                    reportPath = printRel.reportPath.ro
                    printerName = printRel.printerPath.ro
                ElseIf Not IsNothing(SystemOptionsManager.GetDefaultReportByString(statisticName)) Then
                    reportPath = SystemOptionsManager.GetDefaultReportByString(statisticName)
                    printerName = SystemOptionsManager.DefaultPDFPrinter
                ElseIf Not IsNothing(SystemOptionsManager.GetDefaultReportByString(statisticName & "Print")) Then
                    reportPath = SystemOptionsManager.GetDefaultReportByString(statisticName & "Print")
                    printerName = SystemOptionsManager.DefaultPDFPrinter
                ElseIf Not IsNothing(SystemOptionsManager.GetDefaultReportByString(statisticName & "PDF")) Then
                    reportPath = SystemOptionsManager.GetDefaultReportByString(statisticName & "PDF")
                    printerName = SystemOptionsManager.DefaultPDFPrinter
                Else
                    LogManager.logDebug("No printrelation/Report for Statistic '" & statisticName & "' found. ")
                    Return False
                End If

                ' An empty reportPath makes File.Exists False, so this also covers a relation or
                ' default that yielded no path.
                If File.Exists(reportPath) Then
                    printReport.Load(reportPath)
                    Dim reportName As String = System.IO.Path.GetFileNameWithoutExtension(reportPath)
                    ' The filter replaces the report's own selection formula, so it must be valid
                    ' Crystal formula syntax.
                    printReport.RecordSelectionFormula = filterString
                    printReport.SummaryInfo.ReportTitle = statisticDescription & "_" & Date.Now.ToString("yyyy-MM-dd_HHmm_ss_fff")

                    ' A PrintDocument is used only to read the default paper source of the named
                    ' printer, so Crystal feeds paper from the same tray.
                    If Not String.IsNullOrEmpty(printerName) Then
                        Using tempprintDocument As New PrintDocument
                            Try
                                printReport.PrintOptions.PrinterName = printerName
                                tempprintDocument.PrinterSettings.PrinterName = printerName
                                printReport.PrintOptions.CustomPaperSource = tempprintDocument.DefaultPageSettings.PaperSource
                                LogManager.logDebug("Setting papersource of printer '" & printerName & "' to defaultpagesettings.papersource: " & tempprintDocument.DefaultPageSettings.PaperSource.SourceName)
                            Catch ex As Exception
                                ' On failure, logs the installed printers once and reassigns the
                                ' name when an installed printer matches it case-insensitively. If
                                ' PrinterSettings still has no printer name afterwards, it throws,
                                ' which the outer Catch turns into False.
                                LogManager.logError(ex, "Could not set printer name to :" & printerName)
                                Try
                                    If Not displayedPrinterNames Then
                                        LogManager.logDebug("The following printers should be available: ")
                                        LogManager.logDebug(String.Join(", ", PrinterSettings.InstalledPrinters))
                                        displayedPrinterNames = True
                                    End If
                                    For Each p As String In PrinterSettings.InstalledPrinters
                                        If p.ToUpper.Equals(printerName.ToUpper) Then
                                            LogManager.logDebug("Trying to set printer to " & p)
                                            tempprintDocument.PrinterSettings.PrinterName = printerName
                                            printReport.PrintOptions.PrinterName = printerName
                                        End If
                                    Next
                                Catch e As SystemException
                                    LogManager.logError(ex, "Failed to do printer exception handling")
                                End Try
                                If String.IsNullOrEmpty(tempprintDocument.PrinterSettings.PrinterName) Then
                                    Throw New Exception("Could not set printer.")
                                End If
                            End Try
                        End Using
                    End If
                    ' Without a relation, the report is always previewed, even when previewOnly is
                    ' False; defaults alone never reach the printer.
                    If previewOnly OrElse IsNothing(printRel) Then
                        LogManager.logDebug("Calling Crystal Reports to open preview.." & If(IsNothing(printRel), " because no PrintRelation found.", ""))
                        showReportWindow(printReport, statisticDescription)

                    ElseIf printType = PrintType.PDF OrElse (String.IsNullOrEmpty(SystemOptionsManager.DefaultPDFPrinter) And String.IsNullOrEmpty(printerName)) Then
                        ' Also taken when neither a default PDF printer nor a relation printer is
                        ' configured. The file name is the report file's base name with ":"
                        ' removed and slashes turned into spaces, plus a millisecond timestamp and
                        ' ".pdf"; for example, Stats.rpt gives "Stats_yyyy-MM-dd_HHmm_ss_fff.pdf"
                        ' in the default PDF folder. The file is then opened through the shell.
                        Dim fileName As String = DefaultPDFFolder & reportName.ToString.Replace(":", "").Replace("/", " ").Replace("\", " ") & "_" & DateTime.Now.ToString("yyyy-MM-dd_HHmm_ss_fff") & ".pdf"
                        LogManager.logDebug("Exporting PDF to " & fileName)
                        printReport.ExportToDisk(ExportFormatType.PortableDocFormat, fileName)
                        LogManager.logInfo("Dokument" & If(Not IsNothing(reportName), "(" & reportName & ")", "") & " wurde gespeichert: " & fileName, True, True)
                        System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(fileName) With {.UseShellExecute = True})
                    Else
                        LogManager.logDebug("Sending print to printer..")
                        ' printRel cannot be Nothing here, because that case went to the preview
                        ' branch. Page range 0 to 0 asks Crystal for all pages, uncollated.
                        printReport.PrintToPrinter(printRel.numberOfCopies, False, 0, 0)
                        printReport.Close()
                        LogManager.logInfo("Dokument" & If(Not IsNothing(reportName), "(" & reportName & ")", "") & " wurde an Drucker '" & printerName & "' gesendet.", True, True)
                    End If
                    ' The preview branch leaves the report open, because the window still uses it.
                    Return True
                Else
                    LogManager.logError(Nothing, "Report " & statisticName & If(Not IsNothing(reportPath), " unter " & reportPath, "") & " nicht gefunden. Dokument kann nicht gedruckt werden.")
                End If
            Catch ex As Exception
                ' Any exception, including the "Could not set printer." thrown above, closes the
                ' report and ends in False.
                LogManager.logError(ex, "Could not print document " & If(Not String.IsNullOrEmpty(statisticName), statisticName & ".", ""))
                If Not IsNothing(printReport) Then
                    printReport.Close()
                End If
            End Try
            Return False
        End Function

        ''' <summary>
        ''' The preview window of PrintStatistics, kept out of it so that printing and exporting
        ''' never load the window's types.
        ''' </summary>
        Private Shared Sub showReportWindow(printReport As ReportDocument, title As String)
            ' The window receives the open ReportDocument and takes over its use; the report is
            ' not closed here.
            Dim ReportWindow As New windowReport
            ReportWindow.printReport = printReport
            ReportWindow.Title = title
            ReportWindow.Show()
        End Sub

        ''' <summary>
        ''' Prints the given objects with the report and printer of printRel, falling back to the
        ''' default report. It optionally prints a second copy using the matching "PrintCopy"
        ''' report. It returns True after sending the job to the printer, and False on missing
        ''' input, a missing report file or an exception.
        ''' </summary>
        Private Shared Function ActualPrintDocument(printRel As PrintRelation, documentName As ReportName, dataToPrint As Object, Optional parArray() As Object = Nothing, Optional printCopy As Boolean = False) As Boolean
            Dim printReport As New ReportDocument
            Try
                ' A relation is required even though later code can fall back to the default
                ' report; without one, nothing is printed.
                If IsNothing(printRel) Or IsNothing(dataToPrint) Then Return False
                ' Anything other than one BaseClassData or a generic list of them gives an empty
                ' list and stops here.
                Dim objectsToPrint As List(Of BaseClassData) = getObjectListFromParameter(dataToPrint)
                If objectsToPrint.Count = 0 Then
                    LogManager.logError(Nothing, "Cannot print object(s). Object type is neither derived from BaseClassData nor a list of BaseClassdata objects.")
                    Return False
                End If
                Dim reportPath As String = String.Empty
                Dim printerName As String = String.Empty
                ' As in the other paths, the relation counts only if it has both a report path and
                ' a printer path.
                If Not IsNothing(printRel) AndAlso (Not IsNothing(printRel.reportPath) And Not IsNothing(printRel.printerPath)) Then
                    reportPath = printRel.reportPath.ro
                    printerName = printRel.printerPath.ro
                ElseIf Not IsNothing(SystemOptionsManager.GetDefaultReport(documentName)) Then
                    reportPath = SystemOptionsManager.GetDefaultReport(documentName)
                    printerName = String.Empty
                End If

                ' If neither source gave a path, reportPath is empty and the else branch logs the
                ' report as not found.
                If File.Exists(reportPath) Then
                    printReport.Load(reportPath)
                    ' The database namespace is taken from the first object only, so every object
                    ' is expected to live in the same namespace.
                    setDataBase(printReport, DataBaseManager.DataBaseType.Standard, objectsToPrint.First.RootNameSpace)

                    Dim reportName As String = System.IO.Path.GetFileNameWithoutExtension(reportPath)
                    If String.IsNullOrEmpty(reportName) Then
                        reportName = objectsToPrint.First.tableName
                    End If
                    If IsNothing(parArray) Then
                        ' Without parArray, parameter 0 holds the joined IDs and parameter 1 holds
                        ' the token for the report name. If the name has no token suffix, "O" is
                        ' used.
                        printReport.SetParameterValue(0, String.Join(arraySeparationChar, (From x In objectsToPrint Select x.ID)))
                        Dim resultstring As String = findReportType(documentName)
                        If Not resultstring = "" Then
                            printReport.SetParameterValue(1, resultstring)
                        Else
                            printReport.SetParameterValue(1, ReportTypeToken.Item(PrintType.Print))
                        End If
                        ' The title is the report name, the token and the first object's ID; for
                        ' example, "Offer", token "O" and ID 42 give "OfferO_42".
                        printReport.SummaryInfo.ReportTitle = reportName & resultstring & "_" & objectsToPrint.First.ID
                    Else
                        ' With parArray, its values fill parameters 0 to n-1 in order, and counter
                        ' ends equal to the number of values.
                        Dim counter As Integer = 0
                        For count As Integer = 0 To parArray.Count - 1
                            printReport.SetParameterValue(count, parArray(count))
                            counter = counter + 1
                        Next
                        ' For a two-value parArray, the token goes into parameter 2 when
                        ' findReportType returns one.
                        Dim resultstring As String = findReportType(documentName)
                        If Not resultstring = "" Then
                            printReport.SetParameterValue(counter, resultstring)
                        Else
                            printReport.SetParameterValue(counter + 1, ReportTypeToken.Item(PrintType.Print))
                        End If
                        ' With two or more values, the title shows the first two; for example, "A"
                        ' and "B" give "<report><token>_A - B". A single value gives
                        ' "_RangePrint".
                        If parArray.Count > 1 Then
                            printReport.SummaryInfo.ReportTitle = reportName & resultstring & "_" & parArray(0) & " - " & parArray(1)
                        Else
                            printReport.SummaryInfo.ReportTitle = reportName & resultstring & "_RangePrint"
                        End If

                    End If
                    ' Same printer setup as PrintStatistics: set the name, copy the printer's
                    ' default paper source, and on failure retry with a case-insensitive match,
                    ' throwing when no printer name remains.
                    If Not String.IsNullOrEmpty(printerName) Then
                        Using tempprintDocument As New PrintDocument
                            Try
                                printReport.PrintOptions.PrinterName = printerName
                                tempprintDocument.PrinterSettings.PrinterName = printerName
                                printReport.PrintOptions.CustomPaperSource = tempprintDocument.DefaultPageSettings.PaperSource
                                LogManager.logDebug("Setting papersource of printer '" & printerName & "' to defaultpagesettings.papersource: " & tempprintDocument.DefaultPageSettings.PaperSource.SourceName)
                            Catch ex As Exception
                                LogManager.logError(ex, "Could not set printer  Name to :" & printerName)
                                Try
                                    ''Try to set printername if input contains error
                                    LogManager.logDebug("The following printers should be available: ")
                                    For Each p As String In PrinterSettings.InstalledPrinters
                                        LogManager.logDebug("- " & p)
                                        If p.ToUpper.Equals(printerName.ToUpper) Then
                                            LogManager.logDebug("Try setting printer to " & p)
                                            tempprintDocument.PrinterSettings.PrinterName = printerName
                                            printReport.PrintOptions.PrinterName = printerName
                                        End If
                                    Next
                                Catch e As SystemException
                                    LogManager.logError(ex, "Failed to do printer exception handling")
                                End Try
                                If String.IsNullOrEmpty(tempprintDocument.PrinterSettings.PrinterName) Then
                                    Throw New Exception("Could not set printer.")
                                End If
                            End Try
                        End Using
                    End If
                    '' Druckt wirklich !!!
                    printReport.PrintToPrinter(printRel.numberOfCopies, False, 0, 0)
                    ' The job has gone to the printer with printRel.numberOfCopies copies just
                    ' above. The report is closed before the optional copy run, which loads its
                    ' own report.
                    printReport.Close()
                    LogManager.logInfo("Dokument" & If(Not IsNothing(reportName), " (" & reportName & ")", "") & " wurde an Drucker '" & printerName & "' gesendet.", True, True)
                    ' The copy is printed only after the main job succeeded. Its failure is logged
                    ' as info and does not change the True result.
                    If printCopy Then
                        Try
                            ' The copy run works on a clone set to one copy, so the original
                            ' relation's copy count is not changed.
                            Dim rel As PrintRelation = printRel.Clone
                            rel.numberOfCopies = 1
                            Dim reportType As ReportName
                            ' The copy report name comes from swapping "Print" for "PrintCopy" in
                            ' the enum name; for example, OfferPrint becomes OfferPrintCopy. If no
                            ' such member exists, no copy is printed.
                            If [Enum].TryParse(documentName.ToString.Replace("Print", "PrintCopy"), reportType) Then
                                rel.reportPath = New UNCPath With {.ro = SystemOptionsManager.GetDefaultReport(reportType)}
                                ' The recursive call passes no printCopy flag, so it cannot start
                                ' another copy. Its report path always comes from the default
                                ' report of the copy name.
                                ActualPrintDocument(rel, reportType, objectsToPrint)
                            End If
                        Catch ex As Exception
                            LogManager.logInfo("Fehler beim Druck der Kopie. Eventuell sind nicht genügend Informationen vorhanden." & ex.Message)
                        End Try
                    End If
                    Return True
                Else
                    ' Reached when the path is empty or the file does not exist; the method then
                    ' returns False.
                    LogManager.logError(Nothing, "Report " & documentName.ToString & If(Not IsNothing(reportPath), " unter " & reportPath, "") & " nicht gefunden. Dokument kann nicht gedruckt werden.")
                End If
            Catch ex As Exception
                ' The outer Catch closes the report so Crystal releases it before returning False.
                LogManager.logError(ex, "Could not print document " & If(Not IsNothing(documentName), documentName.ToString & ".", ""))
                If Not IsNothing(printReport) Then
                    printReport.Close()
                End If
            End Try
            Return False

        End Function

        ''' <summary>
        ''' Returns the token of the first ReportTypeToken key whose name ends the report name, in
        ''' the dictionary's enumeration order, or "" if none does. For example, OfferPDF gives "P"
        ''' and OfferPrintCopy gives "C".
        ''' </summary>
        Private Shared Function findReportType(documentName As ReportName) As String
            For Each parameter In ReportTypeToken.Keys
                ' The test is on the whole enum member name, so any name ending in "Print", "PDF",
                ' "Copy", "Fax", "EMail" or "Special" gets a token.
                If documentName.ToString.EndsWith(parameter.ToString) Then
                    Return ReportTypeToken.Item(parameter)
                End If
            Next
            Return ""
        End Function
        ''' <summary>
        ''' Opens a preview window for saved BaseClassData objects. The report is found through the
        ''' relation, then the default report, and finally, with user consent, the matching PDF
        ''' report. It returns True when the window is shown, and False when input is invalid, an
        ''' object is unsaved, the user cancels, the report is missing, or an exception occurs.
        ''' </summary>
        Public Shared Function PreviewDocument(documentName As ReportName, dataToPrint As Object, Optional filterText As String = "") As Boolean
            ' Checked first, because getObjectListFromParameter calls GetType on the argument.
            If IsNothing(dataToPrint) Then Return False
            Dim objectsToPrint As List(Of BaseClassData) = Nothing
            Try
                objectsToPrint = getObjectListFromParameter(dataToPrint)
                If objectsToPrint.Count = 0 Then
                    LogManager.logError(Nothing, "Cannot preview object(s). Object type is neither derived from BaseClassData, not a list of BaseClassdata objects, or an empty list.")
                    Return False
                End If
                '' Checks if objects have an error
                For Each object_Renamed In objectsToPrint
                    ' A non-empty Error text only asks for confirmation; choosing Cancel stops the
                    ' whole preview, and OK continues with the next object.
                    Dim errortext As String = object_Renamed.Error
                    If Not errortext = "" Then
                        LogManager.logDebug("[Prompt: Trotzdem anzeigen?] Druckvorschau kann nicht erstellt werden. Beseitigen Sie zuerst die Fehler im Dokument: " & object_Renamed.translatedDocumentName & Environment.NewLine & errortext)
                        If MessageBoxResult.Cancel = System.Windows.MessageBox.Show(object_Renamed.translatedDocumentName & " enthält Fehler, Vorschau trotzdem anzeigen?" & Environment.NewLine & errortext, "Dokument enthält Fehler", MessageBoxButton.OKCancel) Then
                            Return False
                        End If
                    End If
                    ' An object without an ID has never been saved, so it cannot match the
                    ' report's ID parameter, and the preview is refused.
                    If Not object_Renamed.ID.HasValue Then
                        LogManager.logInfoMessageBox("Druckvorschau kann nicht erstellt werden. " & object_Renamed.translatedDocumentName & " muss zuerst gespeichert werden.", "Info", True, True)
                        Return False
                    End If
                Next
                '' Gets printrelation
                Dim printRel As PrintRelation = getPrintRelation(documentName)
                ' Report and printer start empty so the PDF fallback below can tell that nothing
                ' was found.
                Dim reportPath As String = String.Empty
                Dim printerName As String = String.Empty
                ' The relation is used only with both paths present; the default report comes
                ' without a printer.
                If Not IsNothing(printRel) AndAlso (Not IsNothing(printRel.reportPath) And Not IsNothing(printRel.printerPath)) Then
                    reportPath = printRel.reportPath.ro
                    printerName = printRel.printerPath.ro
                ElseIf Not IsNothing(SystemOptionsManager.GetDefaultReport(documentName)) Then
                    reportPath = SystemOptionsManager.GetDefaultReport(documentName)
                    printerName = String.Empty
                End If
                ' Runs only when neither the relation nor the default gave a path.
                If String.IsNullOrEmpty(reportPath) Then
                    ' The initial value only satisfies TryParse's ByRef argument and is replaced
                    ' when parsing succeeds.
                    Dim pdfReportPath As ReportName = ReportName.TransportPrint
                    ' "Print" is replaced by "PDF" in the enum name; for example, OfferPrint
                    ' becomes OfferPDF. The PDF report is then looked up through its relation,
                    ' taking a printer if one is set, or through its default report.
                    If [Enum].TryParse(documentName.ToString.Replace("Print", "PDF").Replace("PrintCopy", "PDF"), pdfReportPath) Then
                        Dim pdfReportRel As PrintRelation = getPrintRelation(pdfReportPath)
                        If Not IsNothing(pdfReportRel) AndAlso Not IsNothing(pdfReportRel.reportPath) Then
                            reportPath = pdfReportRel.reportPath.ro
                            If Not IsNothing(pdfReportRel.printerPath) Then
                                printerName = pdfReportRel.printerPath.ro
                            End If
                        ElseIf Not IsNothing(SystemOptionsManager.GetDefaultReport(pdfReportPath)) Then
                            reportPath = SystemOptionsManager.GetDefaultReport(pdfReportPath)
                            printerName = String.Empty
                        End If
                        ' The user must confirm the switch to the PDF report; Cancel ends the
                        ' preview with False.
                        If Not String.IsNullOrEmpty(reportPath) Then
                            If MessageBoxResult.Cancel = System.Windows.MessageBox.Show("Es existiert kein Print Report für " & documentName.ToString & " soll stattdessen die Vorschau für den PDF Report erstellt werden?", "Report nicht gefunden", MessageBoxButton.OKCancel) Then
                                Return False
                            End If

                        End If
                    End If
                End If

                ' The file must exist as well as the path being non-empty; otherwise the else
                ' branch logs which of the two checks failed.
                If Not String.IsNullOrEmpty(reportPath) AndAlso File.Exists(reportPath) Then
                    Dim printReport As New ReportDocument
                    printReport.Load(reportPath)
                    setDataBase(printReport, DataBaseManager.DataBaseType.Standard, objectsToPrint.First.RootNameSpace)
                    ' Parameter 0 takes the joined IDs and parameter 1 the token, defaulting to
                    ' "O", as in ActualPrintDocument without parArray.
                    printReport.SetParameterValue(0, String.Join(arraySeparationChar, (From x In objectsToPrint Select x.ID)))
                    Dim reportName As String = System.IO.Path.GetFileNameWithoutExtension(reportPath)
                    If String.IsNullOrEmpty(reportName) Then
                        reportName = objectsToPrint.First.tableName
                    End If
                    ' The preview title carries no token, unlike the printed report's title.
                    Dim resultstring As String = findReportType(documentName)
                    If Not resultstring = "" Then
                        printReport.SetParameterValue(1, resultstring)
                    Else
                        printReport.SetParameterValue(1, ReportTypeToken.Item(PrintType.Print))
                    End If

                    printReport.SummaryInfo.ReportTitle = reportName & "_" & objectsToPrint.First.ID
                    ' A preview with no printer of its own uses DefaultPDFPrinter and its paper
                    ' source, when that option is set.
                    If String.IsNullOrEmpty(printerName) Then
                        If Not String.IsNullOrEmpty(SystemOptionsManager.DefaultPDFPrinter) Then
                            printReport.PrintOptions.PrinterName = SystemOptionsManager.DefaultPDFPrinter
                            Using tempprintDocument As New PrintDocument
                                tempprintDocument.PrinterSettings.PrinterName = SystemOptionsManager.DefaultPDFPrinter
                                printReport.PrintOptions.CustomPaperSource = tempprintDocument.DefaultPageSettings.PaperSource
                            End Using
                        End If
                    Else
                        ' For a relation printer, the installed printers are logged even on
                        ' success, to show what was available.
                        Using tempPrintDocument As New PrintDocument
                            Try
                                printReport.PrintOptions.PrinterName = printerName
                                tempPrintDocument.PrinterSettings.PrinterName = printerName
                                printReport.PrintOptions.CustomPaperSource = tempPrintDocument.DefaultPageSettings.PaperSource
                                LogManager.logDebug("The following printers should be available: ")
                                For Each p As String In PrinterSettings.InstalledPrinters
                                    LogManager.logDebug(" - " & p)
                                Next
                                ' Logs the paper source only when it is set, so the debug line
                                ' cannot throw.
                                If Not IsNothing(tempPrintDocument.DefaultPageSettings.PaperSource) Then
                                    LogManager.logDebug("PreviewDocument - Setting papersource to defaultpagesettings.papersource: " & tempPrintDocument.DefaultPageSettings.PaperSource.SourceName)
                                End If
                            Catch ex As Exception
                                LogManager.logError(ex, "Could not set printer Name to :" & printerName)
                                Try
                                    ''Try to set printername if input contains error

                                    LogManager.logDebug("The following printers should be available: ")
                                    For Each p As String In PrinterSettings.InstalledPrinters
                                        LogManager.logDebug(" - " & p)
                                        If p.ToUpper.Equals(printerName.ToUpper) Then
                                            LogManager.logDebug("Try setting printer to " & p)
                                            tempPrintDocument.PrinterSettings.PrinterName = printerName
                                            printReport.PrintOptions.PrinterName = printerName
                                        End If
                                    Next
                                Catch e As SystemException
                                    LogManager.logError(ex, "Failed to do printer exception handling")
                                End Try
                                ' If no printer name could be kept, the preview falls back to
                                ' DefaultPDFPrinter instead of failing.
                                If String.IsNullOrEmpty(tempPrintDocument.PrinterSettings.PrinterName) Then
                                    '' preview should be shown to default printername
                                    printReport.PrintOptions.PrinterName = SystemOptionsManager.DefaultPDFPrinter
                                    LogManager.logError(Nothing, "Could not set printer, showing to default printer instead.")
                                End If
                            End Try

                        End Using
                    End If
                    ' The report stays open for the window; this path never closes it.
                    Dim ReportWindow As New windowReport
                    ReportWindow.printReport = printReport
                    ReportWindow.Title = reportName & " " & objectsToPrint.First.ID
                    ReportWindow.Show()
                    Return True
                Else
                    If Not String.IsNullOrEmpty(reportPath) Then
                        LogManager.logInfo("Der Report für " & documentName.ToString & " ist nicht vorhanden: " & reportPath & ".")
                    Else
                        LogManager.logInfo("Der Report '" & documentName.ToString & "' wurde nicht gefunden (UNC-Path fehlt).")
                    End If
                End If
            Catch ex As Exception
                ' The message includes the object count and the first object's type when the list
                ' is already known.
                LogManager.logError(ex, "Vorschaudruck " & If(Not IsNothing(objectsToPrint) AndAlso objectsToPrint.Count > 0, " für " & objectsToPrint.Count & " Dokumente vom Typ " & objectsToPrint.First.GetType.Name, "") & " konnte nicht erstellt werden.", True, True)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Writes the current time into one column for every object, both in the database and in
        ''' memory, and notifies listeners of the change. It returns False when the list is empty,
        ''' the property does not exist, or an exception occurs.
        ''' </summary>
        Private Shared Function SetPrintedDateByCommand(objectsToPrint As List(Of BaseClassData), fieldNameToSet As String) As Boolean
            Try
                Dim printedDate As Date = Date.Now
                ' Date.Now is read once above, so all objects get the same timestamp.
                If IsNothing(objectsToPrint) OrElse objectsToPrint.Count = 0 Then Return False

                ' The property is looked up on the first object's type only and applied to every
                ' object, so all of them are expected to share that type.
                Dim PI As PropertyInfo = objectsToPrint(0).GetType().GetProperty(fieldNameToSet, BindingFlags.Public Or BindingFlags.Instance)
                For Each b In objectsToPrint
                    If Not IsNothing(PI) Then
                        ' The table and key column are both derived from tableName; for example,
                        ' tableName Offer, field documentPrinted and ID 42 update OfferID 42 in
                        ' [dbo].Offer. The timestamp uses an ISO-style format with milliseconds.
                        DBs.DataBaseManager.ExecuteSQLCommand("UPDATE [dbo]." & b.tableName & " SET " & fieldNameToSet & " = '" & printedDate.ToString("yyyy-MM-ddTHH:mm:ss.fff") & "' WHERE " & b.tableName & "ID = " & b.ID, b.RootNameSpace, True)
                        ' Keeps the in-memory object equal to the row just written.
                        PI.SetValue(b, printedDate)
                        ' Notifies ObjectCreationManager so that other users of the object see the
                        ' new value.
                        ObjectCreationManager.invokeObjectAddedOrChanged(b, b.RootNameSpace)
                    Else
                        ' PI is the same for every object, so this return happens on the first
                        ' pass, before any update runs.
                        Return False
                    End If
                Next
                Return True
            Catch ex As Exception
                LogManager.logError(ex, "Could not set printedDate to field " & fieldNameToSet & " of objects in table " & objectsToPrint(0).tableName)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Turns the print argument into a list of BaseClassData. An empty list means that it is
        ''' neither a BaseClassData nor a generic list. The argument must not be Nothing, because
        ''' its GetType is called.
        ''' </summary>
        Private Shared Function getObjectListFromParameter(objParam As Object) As List(Of BaseClassData)
            Dim objectsToPrint As New List(Of BaseClassData)
            ' A single object becomes a one-element list.
            If GetType(BaseClassData).IsAssignableFrom(objParam.GetType) Then
                objectsToPrint.Add(objParam)
            ElseIf objParam.GetType.IsGenericType AndAlso Not IsNothing(TryCast(objParam, IList)) Then
                objectsToPrint = (From x As BaseClassData In CType(objParam, IList) Select x).ToList
            End If
            ' Ensures callers always get a list and can test Count directly.
            If IsNothing(objectsToPrint) Then objectsToPrint = New List(Of BaseClassData)
            Return objectsToPrint
        End Function

        ''' <summary>
        ''' Builds a PDF for the given objects and returns its full path, or Nothing on any failure.
        ''' The file is made either by Crystal's own export or by sending the report to a PDF
        ''' printer. What follows depends on exportType: mail creation, sending, or only saving and
        ''' optionally opening.
        ''' </summary>
        Private Shared Function CreatePDF(documentName As ReportName, dataToPrint As Object, exportType As PDFExportType, Optional parArray() As Object = Nothing, Optional showFile As Boolean = False, Optional addParArrToBaseObjectParam As Boolean = False) As String
            Try

                ' The relation is looked up before the objects are checked, so the lookup runs
                ' even for invalid input.
                Dim printRel As PrintRelation = getPrintRelation(documentName)

                Dim objectsToPrint As List(Of BaseClassData) = getObjectListFromParameter(dataToPrint)
                If objectsToPrint.Count = 0 Then
                    LogManager.logError(Nothing, "Cannot print object(s). Object type is neither derived from BaseClassData, not a list of BaseClassdata objects, or an empty list.")
                    Return Nothing
                End If

                Dim reportPath As String = String.Empty
                Dim printerName As String = String.Empty
                ' Same rule as the print and preview paths: a relation needs both paths, and the
                ' default report has no printer.
                If Not IsNothing(printRel) AndAlso (Not IsNothing(printRel.reportPath) And Not IsNothing(printRel.printerPath)) Then
                    reportPath = printRel.reportPath.ro
                    printerName = printRel.printerPath.ro
                    LogManager.logDebug(documentName.ToString & ": using printrelation " & printRel.translatedDocumentName)
                ElseIf Not IsNothing(SystemOptionsManager.GetDefaultReport(documentName)) Then
                    reportPath = SystemOptionsManager.GetDefaultReport(documentName)
                    printerName = String.Empty
                End If
                ' A missing path and a missing file both lead to the "nicht gefunden" error below.
                If Not String.IsNullOrEmpty(reportPath) AndAlso File.Exists(reportPath) Then
                    Dim printReport As New ReportDocument
                    LogManager.logDebug("Loading report " & reportPath)
                    printReport.Load(reportPath)
                    LogManager.logDebug("Report loaded. Setting database.")
                    setDataBase(printReport, DataBaseManager.DataBaseType.Standard, objectsToPrint.First.RootNameSpace)
                    ' One object passes its ID itself as parameter 0; several objects pass a
                    ' joined string, such as "12|15".
                    Dim parameter1 As Object = If(objectsToPrint.Count <> 1, String.Join(arraySeparationChar, (From x In objectsToPrint Select x.ID)), objectsToPrint.First.ID)

                    Dim reportName As String = System.IO.Path.GetFileNameWithoutExtension(reportPath)

                    If String.IsNullOrEmpty(reportName) Then reportName = objectsToPrint.First.tableName
                    LogManager.logDebug("Database set. Setting Parameters.")
                    ' Zeitraum Pdf, nicht verändern !!!
                    Dim pdfName As String = ""

                    ' Without parArray, parameters 0 and 1 are the IDs and "P", and the file is
                    ' named after the report, the first ID and a timestamp.
                    If IsNothing(parArray) OrElse parArray.Count = 0 Then
                        printReport.SetParameterValue(0, parameter1)
                        printReport.SetParameterValue(1, ReportTypeToken.Item(PrintType.PDF))
                        pdfName = SystemOptionsManager.DefaultPDFFolder & reportName & "_" & objectsToPrint.First.ID & "_" & DateTime.Now.ToString("yyyy-MM-dd_HHmm_ss_fff") & ".pdf"
                    Else
                        Dim counter As Integer = 0
                        ' With addParArrToBaseObjectParam and a saved first object, the IDs and
                        ' "P" take parameters 0 and 1, and parArray starts at parameter 2.
                        ' Otherwise parArray starts at 0.
                        If addParArrToBaseObjectParam Then
                            If objectsToPrint.First.ID.HasValue Then
                                printReport.SetParameterValue(0, parameter1)
                                printReport.SetParameterValue(1, ReportTypeToken.Item(PrintType.PDF))
                                pdfName = SystemOptionsManager.DefaultPDFFolder & reportName & "_" & objectsToPrint.First.ID & "_" & DateTime.Now.ToString("yyyy-MM-dd_HHmm_ss_fff") & ".pdf"
                                counter = 2
                            End If
                        End If
                        ' For example, a saved object with parArray {x, y} and the flag set gives
                        ' parameters 0 to 5: IDs, "P", x, y, "P".
                        For count As Integer = 0 To parArray.Count - 1
                            printReport.SetParameterValue(counter, parArray(count))
                            counter = counter + 1
                        Next
                        printReport.SetParameterValue(counter, ReportTypeToken.Item(PrintType.PDF))
                        ' This name replaces any set in the branch above. With two or more values,
                        ' the first value is cleaned of ":" and slashes; for example, "A/B" gives
                        ' "<report>_A B_<timestamp>.pdf". With one value the name gets
                        ' "_RangePrint_".
                        If parArray.Count > 1 Then
                            pdfName = SystemOptionsManager.DefaultPDFFolder & reportName & "_" & parArray(0).ToString.Replace(":", "").Replace("/", " ").Replace("\", " ") & "_" & DateTime.Now.ToString("yyyy-MM-dd_HHmm_ss_fff") & ".pdf"
                        Else
                            pdfName = SystemOptionsManager.DefaultPDFFolder & reportName & "_RangePrint_" & DateTime.Now.ToString("yyyy-MM-dd_HHmm_ss_fff") & ".pdf"
                        End If
                    End If

                    ' Crystal exports straight to pdfName only when neither DefaultPDFPrinter nor
                    ' a relation printer is configured.
                    If String.IsNullOrEmpty(SystemOptionsManager.DefaultPDFPrinter) And String.IsNullOrEmpty(printerName) Then
                        LogManager.logDebug("Exporting PDF to " & pdfName)
                        printReport.ExportToDisk(ExportFormatType.PortableDocFormat, pdfName)
                    Else
                        ' On the printer path, Crystal does not write pdfName itself; the file
                        ' exists afterwards only if the printer driver saves it at exactly that
                        ' path.
                        LogManager.logDebug("Custom PDF printer will be used. It is important that the PDF printer is set up to save the file using the job name as file name in the default PDF folder automatically, otherwise it cannot be found ")
                        Dim options As New CrystalDecisions.ReportAppServer.Controllers.PrintReportOptions()
                        Dim controller As New CrystalDecisions.ReportAppServer.Controllers.PrintOutputController()

                        ' The newly created controller is replaced by the one belonging to this
                        ' report, which does the printing through options.
                        controller = printReport.ReportClientDocument.PrintOutputController
                        options.JobTitle = reportName & "_" & objectsToPrint.First.ID & "_" & DateTime.Now.ToString("yyyy-MM-dd_HHmm_ss_fff") & ".pdf"

                        ' With no relation printer, DefaultPDFPrinter is set on both the report
                        ' and the print options.
                        If String.IsNullOrEmpty(printerName) Then
                            printReport.PrintOptions.PrinterName = SystemOptionsManager.DefaultPDFPrinter
                            Using tempPrintDocument As New PrintDocument
                                options.PrinterName = SystemOptionsManager.DefaultPDFPrinter
                                LogManager.logDebug("Creating PDF using custom PDF printer: " & SystemOptionsManager.DefaultPDFPrinter)
                                printReport.PrintOptions.CustomPaperSource = tempPrintDocument.DefaultPageSettings.PaperSource
                            End Using
                        Else
                            printReport.PrintOptions.PrinterName = printerName
                            Using tempPrintDocument As New PrintDocument
                                tempPrintDocument.PrinterSettings.PrinterName = printerName
                                options.PrinterName = printerName
                                LogManager.logDebug("Creating PDF using custom PDF printer: " & printerName)
                                printReport.PrintOptions.CustomPaperSource = tempPrintDocument.DefaultPageSettings.PaperSource
                            End Using
                        End If

                        ' The job is sent only if the report provides a controller; otherwise no
                        ' file is produced and the File.Exists check fails.
                        If Not IsNothing(controller) Then
                            controller.PrintReport(options)
                        End If
                    End If

                    ' Closed before the file check, because the export or print job has already
                    ' been issued by this point.
                    printReport.Close()
                    ' Every outcome depends on a file at pdfName; a missing file leads to Nothing.
                    If File.Exists(pdfName) Then
                        ' Both mail cases pass the relation and the first object to
                        ' MailAndFaxHelper. A False result from the helper falls through to Return
                        ' Nothing.
                        Select Case exportType
                            Case PDFExportType.CreateMail
                                If MailAndFaxHelper.CreateMail(pdfName, printRel, objectsToPrint.First, "", "", "", True, False) Then
                                    Return pdfName
                                End If
                            ' Differs from CreateMail only in the last flag passed to CreateMail.
                            Case PDFExportType.CreateAndSendSMTPMail
                                If MailAndFaxHelper.CreateMail(pdfName, printRel, objectsToPrint.First, "", "", "", True, True) Then
                                    Return pdfName
                                End If
                            ' Reached for SaveOnly and CreateFaxMail: the PDF is logged as saved,
                            ' opened only when showFile is set, and its path returned.
                            Case Else
                                LogManager.logInfo("Dokument wurde als PDF gespeichert.", True)
                                If showFile Then
                                    System.Diagnostics.Process.Start(pdfName, 3)
                                End If
                                Return pdfName
                        End Select
                    Else
                        ' The note is logged only for the CreateMail and CreateFaxMail export
                        ' types.
                        If exportType = PDFExportType.CreateMail Or exportType = PDFExportType.CreateFaxMail Then
                            LogManager.logDebug("Cannot create Mail, PDF file not found: " & pdfName)
                        End If
                    End If
                Else
                    ' Also reached with an empty reportPath, in which case the message ends after
                    ' the colon.
                    LogManager.logError(Nothing, "Report " & documentName.ToString & " nicht gefunden: " & reportPath & ". PDF kann nicht erstellt werden.")
                End If

            Catch ex As CrystalReportsException
                ' Crystal errors are logged with their message, stack trace and inner message,
                ' instead of the exception object.
                LogManager.logError(Nothing, "CrystalReports hat einen Fehler beim Erzeugen der PDF geworfen: " & ex.Message & Environment.NewLine & ex.StackTrace & Environment.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ""), True, True)
            Catch ex As Exception
                LogManager.logError(ex, "PDF konnte nicht erzeugt werden. ", True, True)
            End Try
            Return Nothing

        End Function

        ''' <summary>
        ''' Points every data connection of the report, and of each of its subreports, at the server
        ''' and database of the chosen connection string. It returns False when an exception occurs;
        ''' the callers in this class do not check the result.
        ''' </summary>
        Private Shared Function setDataBase(ByVal printReport As ReportDocument, database As DataBaseManager.DataBaseType, RootNameSpace As String)
            Try
                ' The builder parses the connection string, so DataSource, InitialCatalog and the
                ' credentials can be read out separately.
                Dim builder As New System.Data.SqlClient.SqlConnectionStringBuilder()
                Select Case database
                    Case DataBaseManager.DataBaseType.Standard
                        ' Standard falls back to the WiWa connection string of the same config;
                        ' any still empty result then falls back to the global
                        ' BrisaTecConfig.WiWaConnectionString.
                        builder.ConnectionString = ConfigManager.getConfig(RootNameSpace).IConnectionString
                        If builder.ConnectionString = "" Then builder.ConnectionString = ConfigManager.getConfig(RootNameSpace).IWiWaConnectionString
                    Case DataBaseManager.DataBaseType.WiWa
                        builder.ConnectionString = ConfigManager.getConfig(RootNameSpace).IWiWaConnectionString

                End Select
                If builder.ConnectionString = "" Then builder.ConnectionString = BrisaTecConfig.WiWaConnectionString

                ' Integrated Security in the connection string decides whether Windows
                ' authentication or the stored user name and password are passed on.
                If builder.IntegratedSecurity Then
                    For Each c As CrystalDecisions.Shared.IConnectionInfo In printReport.DataSourceConnections
                        ' Subreports have their own connection lists, so they are set separately;
                        ' without that they would keep the server stored in the report file.
                        c.SetConnection(builder.DataSource, builder.InitialCatalog, True)
                    Next
                    For Each s As ReportDocument In printReport.Subreports
                        For Each c As CrystalDecisions.Shared.IConnectionInfo In s.DataSourceConnections
                            c.SetConnection(builder.DataSource, builder.InitialCatalog, True)
                        Next
                    Next
                Else
                    ' SQL authentication reuses the user ID and password from the same connection
                    ' string.
                    For Each c As CrystalDecisions.Shared.IConnectionInfo In printReport.DataSourceConnections
                        c.SetConnection(builder.DataSource, builder.InitialCatalog, builder.UserID, builder.Password)
                    Next
                    For Each s As ReportDocument In printReport.Subreports
                        For Each c As CrystalDecisions.Shared.IConnectionInfo In s.DataSourceConnections
                            c.SetConnection(builder.DataSource, builder.InitialCatalog, builder.UserID, builder.Password)
                        Next
                    Next
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Die Datenbankverbindung im Report konnte nicht gesetzt werden.", True, True)
                ' Crystal or connection string errors are logged and reported as False.
                Return False
            End Try
            Return True
        End Function
    End Class
End Namespace
