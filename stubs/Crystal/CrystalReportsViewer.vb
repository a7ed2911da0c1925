' Stand-in for SAP's WPF report viewer (SAPBusinessObjects.WPF.Viewer.CrystalReportsViewer), with
' the members windowReport uses. A plain WPF control, not a renderer: it shows the text that
' stands for the report set as ViewerCore.ReportSource (see CrystalReports.vb).
Imports System.Windows
Imports System.Windows.Controls

Namespace SAPBusinessObjects.WPF.Viewer

    Public Class CrystalReportsViewer
        Inherits ContentControl

        Public Property Owner As Window
        Public ReadOnly Property ViewerCore As ViewerCore

        Public Sub New()
            ViewerCore = New ViewerCore(Me)
        End Sub
    End Class

    Public Class ViewerCore
        Private ReadOnly _viewer As CrystalReportsViewer
        Private _reportSource As Object

        Friend Sub New(viewer As CrystalReportsViewer)
            _viewer = viewer
        End Sub

        Public Property ReportSource As Object
            Get
                Return _reportSource
            End Get
            Set(value As Object)
                _reportSource = value
                Dim report = TryCast(value, CrystalDecisions.CrystalReports.Engine.ReportDocument)
                _viewer.Content = If(IsNothing(report), Nothing, New TextBlock With {.Text = report.Describe(report.PrintOptions.PrinterName, 1, "Preview"), .Margin = New Thickness(10)})
            End Set
        End Property
    End Class

End Namespace
