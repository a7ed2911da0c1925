Imports System.Data
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports BrisaTec.Configs
Imports BrisaTec.DBs
Imports BrisaTec.SelsaRen
Imports Xunit

''' <summary>
''' Printing a statistic through the Crystal Reports stand-in, the Excel read of the article
''' import through the OLE DB stand-in, the CSV conversion of a table, and the licence check.
''' </summary>
<Collection("Database")>
Public Class PrintAndImportTests

    ''' <summary>
    ''' Tests statistic printing and PDF export, reading an Excel sheet into a DataSet, CSV
    ''' conversion and the licence check, each on files built in temporary folders. savedPath and
    ''' savedRelation store the UNC paths and the current user's print relation that PrintManager
    ''' finds by the report path's description. writeXlsx builds a minimal workbook for the import
    ''' test. The print test changes process-wide settings and restores its two environment
    ''' variables in Finally, and the licence test restores its keys and a private shared flag the
    ''' same way.
    ''' </summary>
    Private Shared Function savedPath(description As String, path As String) As UNCPath
        Dim uncPath As New UNCPath(True)
        uncPath.BeginEdit(uncPath)
        uncPath.UNCDescription = description
        uncPath.UNCPath = path
        ' The save is asserted here so that a failed save stops the test at this point, not later
        ' inside the print call.
        Assert.True(BaseClassData.SaveObjects(New List(Of BaseClassData) From {uncPath}))
        Return uncPath
    End Function

    Private Shared Function savedRelation(reportPath As UNCPath, printerPath As UNCPath, copies As Integer) As PrintRelation
        Dim relation As New PrintRelation(True)
        relation.BeginEdit(relation)
        ' The relation belongs to the current user, the same user whose relations the print call
        ' uses.
        relation.usersID = ACLManager.getCurrentUser(DatabaseFixture.RootNameSpace).usersID
        relation.reportPath = reportPath
        relation.printerPath = printerPath
        relation.numberOfCopies = copies
        Assert.True(BaseClassData.SaveObjects(New List(Of BaseClassData) From {relation}))
        Return relation
    End Function

    ''' <summary>
    ''' A workbook with one sheet of inline strings and numbers: the least an .xlsx needs.
    ''' </summary>
    Private Shared Sub writeXlsx(path As String, sheetName As String, rows As Object()())
        ' Common root of every namespace and relationship type below; each part appends its own
        ' path to it.
        Const ns As String = "http://schemas.openxmlformats.org/"
        ' Create mode makes a new archive and fails if the file already exists.
        Using zip As ZipArchive = ZipFile.Open(path, ZipArchiveMode.Create)
            ' The five parts are the content types, the package relationship to the workbook, the
            ' workbook naming the sheet, the workbook's relationship to sheet1, and the sheet
            ' itself. String values become inline-string cells and other values become plain value
            ' cells, so 4711 is stored as a number and A-17 as text. Values are inserted without
            ' XML escaping, so they must contain no markup characters.
            For Each part In New Dictionary(Of String, String) From {
                    {"[Content_Types].xml", "<Types xmlns=""" & ns & "package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>"},
                    {"_rels/.rels", "<Relationships xmlns=""" & ns & "package/2006/relationships""><Relationship Id=""r1"" Type=""" & ns & "officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
                    {"xl/workbook.xml", "<workbook xmlns=""" & ns & "spreadsheetml/2006/main"" xmlns:r=""" & ns & "officeDocument/2006/relationships""><sheets><sheet name=""" & sheetName & """ sheetId=""1"" r:id=""r1""/></sheets></workbook>"},
                    {"xl/_rels/workbook.xml.rels", "<Relationships xmlns=""" & ns & "package/2006/relationships""><Relationship Id=""r1"" Type=""" & ns & "officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"},
                    {"xl/worksheets/sheet1.xml", "<worksheet xmlns=""" & ns & "spreadsheetml/2006/main""><sheetData>" &
                        String.Concat(rows.Select(Function(r) "<row>" & String.Concat(r.Select(Function(v) If(TypeOf v Is String, "<c t=""inlineStr""><is><t>" & v & "</t></is></c>", "<c><v>" & v & "</v></c>"))) & "</row>")) &
                        "</sheetData></worksheet>"}}
                ' The Using closes each entry's stream before the next entry is created, which
                ' Create mode requires because only one entry may be open at a time.
                Using writer As New StreamWriter(zip.CreateEntry(part.Key).Open())
                    writer.Write(part.Value)
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub PrintStatistics_ExportsPrintsOrFails_ByTheUsersPrintRelation()
        ' A fresh temporary folder holds the report file, the exported PDFs and the printer output
        ' folder.
        Dim folder As String = Directory.CreateTempSubdirectory("brisatec-print").FullName
        Dim printFolder As String = Directory.CreateDirectory(Path.Combine(folder, "printer")).FullName
        Dim reportName As String = DatabaseFixture.UniqueName("Statistik")
        Dim reportFile As String = Path.Combine(folder, reportName & ".rpt")
        ' The report file only has to exist for the relations that point at it; the missing-report
        ' case later uses a path with no file.
        File.WriteAllText(reportFile, "report")
        ' The PDF folder of the system options; the program opens the PDF with the desktop's opener.
        Dim paths As List(Of UNCPath) = SystemOptionsManager.UNCPathList
        ' Any earlier DefaultPDFFolder entry is removed first, so that exactly one entry points at
        ' the temporary folder.
        paths.RemoveAll(Function(x) x.UNCDescription = "DefaultPDFFolder")
        paths.Add(New UNCPath With {.UNCDescription = "DefaultPDFFolder", .UNCPath = folder})
        SystemOptionsManager.UNCPathList = paths
        ' A script named xdg-open that only exits with 0 is placed first on PATH, so opening the
        ' exported PDF succeeds without a desktop.
        Dim opener As String = Path.Combine(Directory.CreateDirectory(Path.Combine(folder, "bin")).FullName, "xdg-open")
        File.WriteAllText(opener, "#!/bin/sh" & vbLf & "exit 0" & vbLf)
        ' Setting the execute bit is done only on Linux, because SetUnixFileMode is not supported
        ' on Windows.
        If OperatingSystem.IsLinux() Then File.SetUnixFileMode(opener, UnixFileMode.UserRead Or UnixFileMode.UserWrite Or UnixFileMode.UserExecute)
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        ' The colon separator follows the Unix PATH format.
        Environment.SetEnvironmentVariable("PATH", Path.GetDirectoryName(opener) & ":" & oldPath)
        ' The printed output is written into this folder, so a print can be checked as a file.
        Environment.SetEnvironmentVariable("BRISATEC_PRINT_FOLDER", printFolder)
        Try
            ' The relations are read once, at the first print, so all three are saved first.
            Dim printer As UNCPath = savedPath(DatabaseFixture.UniqueName("Drucker"), "\\druckserver\Lager-" & reportName)
            Dim pdfStatistic As String = DatabaseFixture.UniqueName("StatPDF")
            Dim printStatistic As String = DatabaseFixture.UniqueName("StatDruck")
            Dim missingStatistic As String = DatabaseFixture.UniqueName("StatFehlt")
            ' All three relations share one printer. They differ in report description, report
            ' file and number of copies: 1, 3 and 1.
            savedRelation(savedPath(pdfStatistic, reportFile), printer, 1)
            savedRelation(savedPath(printStatistic, reportFile), printer, 3)
            savedRelation(savedPath(missingStatistic, Path.Combine(folder, "fehlt.rpt")), printer, 1)

            ' The PDF type writes one file named after the report plus a suffix into the PDF
            ' folder; its text carries the title with a suffix and the selection formula, and
            ' nothing goes to the print folder.
            Assert.True(PrintManager.PrintStatistics(pdfStatistic, "{Artikel.ArticleNo} = '4711'", "Lagerbestand", False, PrintType.PDF))
            Dim pdf As String = Assert.Single(Directory.GetFiles(folder, reportName & "_*.pdf"))
            Dim exported As String = File.ReadAllText(pdf)
            Assert.Contains("Title: Lagerbestand_", exported)
            Assert.Contains("Selection formula: {Artikel.ArticleNo} = '4711'", exported)
            Assert.Empty(Directory.GetFiles(printFolder))

            ' The Print type instead writes one file into the print folder, naming the relation's
            ' printer path and its 3 copies.
            Assert.True(PrintManager.PrintStatistics(printStatistic, "{Artikel.ArticleNo} = '0815'", "Lagerbestand", False, PrintType.Print))
            Dim printed As String = File.ReadAllText(Assert.Single(Directory.GetFiles(printFolder)))
            Assert.Contains("Selection formula: {Artikel.ArticleNo} = '0815'", printed)
            Assert.Contains("Printer: " & printer.UNCPath, printed)
            Assert.Contains("Copies: 3", printed)

            ' A relation whose report file is missing and a description with no relation both
            ' return False and add no PDF, so only the first export remains.
            Assert.False(PrintManager.PrintStatistics(missingStatistic, "", "Lagerbestand", False, PrintType.PDF))
            Assert.False(PrintManager.PrintStatistics(DatabaseFixture.UniqueName("OhneReport"), "", "Lagerbestand", False, PrintType.PDF))
            Assert.Single(Directory.GetFiles(folder, "*.pdf"))
        Finally
            ' Restored in Finally so that a failed assertion does not leave PATH or the print
            ' folder changed for the tests that follow.
            Environment.SetEnvironmentVariable("PATH", oldPath)
            Environment.SetEnvironmentVariable("BRISATEC_PRINT_FOLDER", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ImportDataFromExcel_ReadsTheNamedSheet_FirstRowAsColumnNames()
        Dim folder As String = Directory.CreateTempSubdirectory("brisatec-import").FullName
        Dim workbook As String = Path.Combine(folder, "Artikelliste.xlsx")
        ' The first row supplies the column names; the second row mixes a number cell with text
        ' cells, and the third row is all text.
        writeXlsx(workbook, "Artikel", {New Object() {"Artikelnummer", "Bezeichnung", "Typ"}, New Object() {4711, "Schraube M4", "Teil"}, New Object() {"A-17", "Mutter", "Material"}})

        Dim result As DataSet = HelperClasses.CSVHelper.importDataFromExcel(workbook, "Artikel")

        Dim table As DataTable = result.Tables("Artikel")
        Assert.Equal({"Artikelnummer", "Bezeichnung", "Typ"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' The numeric cell must join as 4711, with no decimal part or formatting added.
        Assert.Equal({"4711|Schraube M4|Teil", "A-17|Mutter|Material"}, table.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
        ' A sheet the workbook lacks gives Nothing.
        Assert.Null(HelperClasses.CSVHelper.importDataFromExcel(workbook, "Lager"))
    End Sub

    <Fact>
    Public Sub ConvertTableToCsv_WritesTextAndEmptyCells_WithoutTheIgnoredColumn()
        ' Every column is a string column, so the DBNull cells are the only empty case.
        Dim table As New DataTable
        table.Columns.Add("ID", GetType(String))
        table.Columns.Add("Nr", GetType(String))
        table.Columns.Add("Text", GetType(String))
        table.Rows.Add("7", "1", "a, b")
        table.Rows.Add(DBNull.Value, DBNull.Value, "x")

        Dim nl As String = Environment.NewLine
        ' The ignore argument "id" drops the column ID despite the different case, and the header
        ' then lists only Nr and Text. The value a, b is quoted because it contains a comma,
        ' DBNull becomes an empty field, and every line, the header included, ends in
        ' Environment.NewLine.
        Assert.Equal("Nr,Text" & nl & "1,""a, b""" & nl & ",x" & nl, HelperClasses.CSVHelper.ConvertTableToCsv(table, "id"))
    End Sub

    <Fact>
    Public Sub GetLicense_WithALicenceKey_GivesNothing_AsActivationRefuses()
        ' Both keys are saved first and put back in Finally, because they are shared settings that
        ' later tests read.
        Dim licenseKey As String = SystemOptionsManager.LicenseKey
        Dim decryptionKey As String = BrisaTecConfig.LicenseDecryptionKey
        Try
            ' A random licence key is set, so that no stored licence can match it.
            SystemOptionsManager.LicenseKey = "LIZENZ-" & Guid.NewGuid.ToString("N")
            BrisaTecConfig.LicenseDecryptionKey = ""

            ' GetLicense returns Nothing for this key and leaves the decryption key exactly as it
            ' was set.
            Assert.Null(DataBaseManager.GetLicense())
            Assert.Equal("", BrisaTecConfig.LicenseDecryptionKey)
        Finally
            SystemOptionsManager.LicenseKey = licenseKey
            BrisaTecConfig.LicenseDecryptionKey = decryptionKey
            ' The refusal also stops every later licence check of this process, as in the program;
            ' the tests after this one need the database as before.
            GetType(DataBaseManager).GetField("doNotCheckLicenseAgain", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, False)
        End Try
    End Sub

End Class
