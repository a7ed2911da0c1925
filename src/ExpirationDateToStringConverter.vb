' Shows an expiration date as "dd.MM.yyyy" without a time and parses edited text back through the
' shared date parser.
Imports System.Globalization
Imports System.Windows.Data

Public Class ExpirationDateToStringConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If Not IsNothing(value) AndAlso value.GetType().Equals(GetType(Date)) Then
                Dim date_ As Date = value
                ' The 1950 cutoff hides Date.MinValue, which the parser returns on failure; unlike
                ' the timestamp converter, years 1951 to 2000 are still shown.
                If date_.Year > 1950 Then
                    Return date_.ToString("dd.MM.yyyy")
                End If
            End If
        Catch ex As Exception
            LogManager.logFatalError(ex, "Es ist ein Fehler beim Umwandeln des Datums in einen lesbaren Wert aufgetreteten: ", True)
        End Try

        Return ""
    End Function


    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return DateToStringConverter.convertStringToDate(value)
    End Function
End Class
