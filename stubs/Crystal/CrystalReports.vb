' Stand-in for the Crystal Reports runtime (CrystalDecisions.CrystalReports.Engine,
' CrystalDecisions.Shared, CrystalDecisions.ReportAppServer), with the members PrintManager calls.
' It is not a renderer: Load takes an existing .rpt file by path (a missing file throws
' CrystalReportsException) and the outputs are plain text files naming the report, its title
' (SummaryInfo.ReportTitle), selection formula, parameters, printer name and number of copies:
' - ExportToDisk writes that text to the file name given. As on Windows, "\" counts as a folder
'   separator in that name.
' - PrintToPrinter and PrintOutputController.PrintReport write it as
'   "<report>_<yyyy-MM-dd_HHmm_ss_fff>.txt" into the folder named by the environment variable
'   BRISATEC_PRINT_FOLDER, or the temp folder when that is not set.
' The report has no database connections or subreports of its own here.
Imports System.IO
Imports System.Text

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class CrystalReportsException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class SummaryInfo
        Public Property ReportTitle As String
    End Class

    Public Class PrintOptions
        Public Property PrinterName As String = ""
        ''' <summary>
        ''' Holds the System.Drawing.Printing.PaperSource it is given.
        ''' </summary>
        Public Property CustomPaperSource As Object
    End Class

    Public Class ReportDocument
        Private _reportPath As String
        Private ReadOnly _parameters As New SortedDictionary(Of Integer, Object)

        Public Property RecordSelectionFormula As String = ""
        Public ReadOnly Property SummaryInfo As New SummaryInfo
        Public ReadOnly Property PrintOptions As New PrintOptions
        Public ReadOnly Property DataSourceConnections As New List(Of CrystalDecisions.Shared.IConnectionInfo)
        Public ReadOnly Property Subreports As New List(Of ReportDocument)
        Public ReadOnly Property ReportClientDocument As CrystalDecisions.ReportAppServer.ClientDoc.ReportClientDocument

        Public Sub New()
            ReportClientDocument = New CrystalDecisions.ReportAppServer.ClientDoc.ReportClientDocument(Me)
        End Sub

        Public Sub Load(filename As String)
            If String.IsNullOrEmpty(filename) OrElse Not File.Exists(filename) Then
                Throw New CrystalReportsException("Load report failed. The report file '" & filename & "' does not exist.")
            End If
            _reportPath = filename
        End Sub

        Public Sub SetParameterValue(index As Integer, value As Object)
            _parameters(index) = value
        End Sub

        Public Sub ExportToDisk(formatType As CrystalDecisions.Shared.ExportFormatType, fileName As String)
            File.WriteAllText(fileName.Replace("\"c, Path.DirectorySeparatorChar), Describe(PrintOptions.PrinterName, 1, "Export format: " & formatType.ToString))
        End Sub

        Public Sub PrintToPrinter(nCopies As Integer, collated As Boolean, startPageN As Integer, endPageN As Integer)
            WritePrintFile(PrintOptions.PrinterName, nCopies, "Collated: " & collated & ", pages: " & If(startPageN = 0 AndAlso endPageN = 0, "all", startPageN & "-" & endPageN))
        End Sub

        Public Sub Close()
            _reportPath = Nothing
        End Sub

        Friend Sub WritePrintFile(printerName As String, copies As Integer, detail As String)
            Dim folder As String = Environment.GetEnvironmentVariable("BRISATEC_PRINT_FOLDER")
            If String.IsNullOrEmpty(folder) Then folder = Path.GetTempPath()
            Dim text As String = Describe(printerName, copies, detail)
            File.WriteAllText(Path.Combine(folder, Path.GetFileNameWithoutExtension(_reportPath) & "_" & DateTime.Now.ToString("yyyy-MM-dd_HHmm_ss_fff") & ".txt"), text)
        End Sub

        ''' <summary>
        ''' The plain text that stands for the report's output.
        ''' </summary>
        Friend Function Describe(printerName As String, copies As Integer, detail As String) As String
            If String.IsNullOrEmpty(_reportPath) Then Throw New CrystalReportsException("The report is not loaded.")
            Dim sb As New StringBuilder
            sb.AppendLine("Report: " & Path.GetFileNameWithoutExtension(_reportPath) & " (" & _reportPath & ")")
            sb.AppendLine("Title: " & SummaryInfo.ReportTitle)
            sb.AppendLine("Selection formula: " & RecordSelectionFormula)
            For Each p In _parameters
                sb.AppendLine("Parameter " & p.Key & ": " & Convert.ToString(p.Value))
            Next
            sb.AppendLine("Printer: " & printerName)
            sb.AppendLine("Copies: " & copies)
            sb.AppendLine(detail)
            Return sb.ToString()
        End Function
    End Class

End Namespace

Namespace CrystalDecisions.Shared

    Public Enum ExportFormatType
        PortableDocFormat = 5
    End Enum

    ''' <summary>
    ''' A report's database connection. The stand-in's reports have none.
    ''' </summary>
    Public Interface IConnectionInfo
        Sub SetConnection(server As String, database As String, integratedSecurity As Boolean)
        Sub SetConnection(server As String, database As String, user As String, password As String)
    End Interface

End Namespace

Namespace CrystalDecisions.ReportAppServer.ClientDoc

    Public Class ReportClientDocument
        Public ReadOnly Property PrintOutputController As CrystalDecisions.ReportAppServer.Controllers.PrintOutputController

        Friend Sub New(report As CrystalDecisions.CrystalReports.Engine.ReportDocument)
            PrintOutputController = New CrystalDecisions.ReportAppServer.Controllers.PrintOutputController With {.Report = report}
        End Sub
    End Class

End Namespace

Namespace CrystalDecisions.ReportAppServer.Controllers

    Public Class PrintReportOptions
        Public Property PrinterName As String = ""
        Public Property JobTitle As String = ""
    End Class

    Public Class PrintOutputController
        Friend Property Report As CrystalDecisions.CrystalReports.Engine.ReportDocument

        ''' <summary>
        ''' Prints one copy of the report it belongs to on options.PrinterName.
        ''' </summary>
        Public Sub PrintReport(options As PrintReportOptions)
            If IsNothing(Report) Then Throw New CrystalDecisions.CrystalReports.Engine.CrystalReportsException("The print controller belongs to no report.")
            Report.WritePrintFile(options.PrinterName, 1, "Job title: " & options.JobTitle)
        End Sub
    End Class

End Namespace
