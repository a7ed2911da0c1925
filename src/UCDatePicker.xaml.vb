' A DatePicker that exposes its selected date and text through plain pass-through properties and
' opens the calendar on today when no usable date is set.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Public Class UCDatePicker
    Inherits DatePicker
#Region "Properties"
    Public Property DPSelectedDate As Nullable(Of DateTime)
        Get
            Return SelectedDate
        End Get
        Set (ByVal value As Nullable(Of DateTime))
            SelectedDate = value
        End Set
    End Property
    Public Property DPText As String
        Get
            Return Text
        End Get
        Set (ByVal value As String)
            Text = value
        End Set
    End Property
#End Region
    Public Sub New()
        ' Dieser Aufruf ist für den Designer.
        InitializeComponent()
    End Sub
    Private Sub Me_CalendarOpened(sender As Object, e As RoutedEventArgs) Handles Me.CalendarOpened
        ' An empty date, or a year of 1900 or earlier such as 01.01.1900, is replaced by today so
        ' the calendar opens on the current month.
        If Not (SelectedDate.HasValue) OrElse (SelectedDate.HasValue AndAlso SelectedDate.Value.Year <= 1900) Then SelectedDate = Today
    End Sub
    Private Sub Me_CalendarClosed(sender As Object, e As RoutedEventArgs) Handles Me.CalendarOpened

    End Sub

End Class
