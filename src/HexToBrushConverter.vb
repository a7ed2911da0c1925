' Turns color text such as "#FF0000" or a named color into a brush for bindings, passes solid
' brushes through unchanged and falls back to black.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Public Class HexToBrushConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If Not IsNothing(value) Then
                ' Other brush types are not passed through and end as black.
                If value.GetType().Equals(GetType(SolidColorBrush)) Then
                    Return DirectCast(value, SolidColorBrush)
                ElseIf value.GetType().Equals(GetType(String)) Then
                    ' BrushConverter throws on text it cannot read; the catch logs it, and
                    ' execution falls through to the black default.
                    Dim brush As Brush = New BrushConverter().ConvertFrom(value.ToString())
                    Return brush
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Es ist ein Fehler beim Umwandeln von Appointment.type in Brush aufgetreteten: ", True, False)
        End Try

        Return Brushes.Black
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
