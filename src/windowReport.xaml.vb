' Hosts a Crystal Reports viewer, created in code, that shows the report assigned to printReport.
' The viewer is built and added to MainGrid in the constructor, and the report is attached on
' Loaded, so printReport must be set before the window loads. The report source is closed when the
' window closes, and each step logs its errors rather than throwing them.
Imports System.Windows

Public Class windowReport

    Private Property crvPrintViewer As SAPBusinessObjects.WPF.Viewer.CrystalReportsViewer
    ''' <summary>
    ''' Report To Print
    ''' </summary>
    Public Property printReport As CrystalDecisions.CrystalReports.Engine.ReportDocument

    ''' <summary>
    ''' Report Handle Close Request
    ''' </summary>
    Private Sub me_Closing() Handles Me.Closing
        ' Closes the report source through ViewerCore. Any failure, such as a viewer that was
        ' never created, is logged and does not stop the window from closing.
        Try
            'Workaround because Close method is internal
            crvPrintViewer.ViewerCore.ReportSource.Close()
        Catch ex As Exception
            LogManager.logError(ex, "Could not close Report.", True, False)
        End Try
    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Try
            ' The viewer is stretched to fill MainGrid. If creating it fails, the error is logged
            ' and the window opens without a viewer.
            crvPrintViewer = New SAPBusinessObjects.WPF.Viewer.CrystalReportsViewer()
            If Not IsNothing(crvPrintViewer) Then
                Me.MainGrid.Children.Add(crvPrintViewer)
                crvPrintViewer.HorizontalAlignment = HorizontalAlignment.Stretch
                crvPrintViewer.VerticalAlignment = VerticalAlignment.Stretch
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Could not add Report to Window.", True, False)
        End Try
    End Sub

    Private Sub windowLoaded() Handles Me.Loaded
        Try
            ' Without a report nothing is attached and the viewer stays empty. Owner is set before
            ' the report source is assigned.
            If Not IsNothing(printReport) Then
                crvPrintViewer.Owner = Me

                crvPrintViewer.ViewerCore.ReportSource = printReport
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error setting report source", True, False)
        End Try
    End Sub

End Class
