' Converts between dates and text for bindings. Display uses "dd.MM.yyyy HH:mm" and shows "" for
' empty or early dates. Parsing accepts any date string the culture understands, or six or eight
' digits. It signals failure with Date.MinValue, which the display side turns back into "".
Imports System.Globalization
Imports System.Windows.Data

Public Class DateToStringConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return convertDateToString(value)
    End Function

    Public Shared Function convertDateToString(value As Object) As String
        Try
            If Not IsNothing(value) AndAlso value.GetType().Equals(GetType(Date)) Then
                Dim dateTime As Date = value
                ' Date.MinValue, and any other year up to 2000, shows as an empty string.
                If dateTime.Year > 2000 Then
                    Return dateTime.ToString("dd.MM.yyyy HH:mm")
                End If
            End If
        Catch ex As Exception
            LogManager.logFatalError(ex, "Es ist ein Fehler beim Umwandeln des Datums in einen lesbaren Wert aufgetreteten: ", True)
        End Try

        Return ""
    End Function

    Public Shared Function convertStringToDate(value As Object) As DateTime
        Try
            If Not IsNothing(value) AndAlso TypeOf value Is String Then
                Dim valueString As String = value.ToString()

                'if the string is in the dd.MM.yyyy HH:mm format
                Dim bufferDate As Date
                ' TryParse uses the current culture's date formats; strings it accepts never reach
                ' the digit rules below.
                If Date.TryParse(value, bufferDate) Then
                    Return bufferDate
                End If

                'if the string is in the pattern ddMMyyyy or MMyyyy format
                If IsNumeric(valueString) AndAlso valueString.Length <= 8 AndAlso Not valueString.Contains(".") AndAlso Not valueString.Contains(",") Then

                    Dim newDate As Date = Date.MinValue
                    ' "032024" gives 1 March 2024 and "15032024" gives 15 March 2024; a
                    ' seven-digit string is read as ddMMyyyy, so "1503202" throws in Substring and
                    ' ends in the catch.
                    If (valueString.Length = 6) Then
                        ' MMyyyy format
                        newDate = New Date(Integer.Parse(valueString.Substring(2, 4)), valueString.Substring(0, 2), 1)
                    Else
                        'ddMMyyyy format
                        newDate = New Date(Integer.Parse(valueString.Substring(4, 4)), valueString.Substring(2, 2), valueString.Substring(0, 2))
                    End If

                    ' Only years 2011 through 2999 are accepted.
                    If Not IsNothing(newDate) AndAlso newDate.Year > 2010 And newDate.Year < 3000 Then
                        Return newDate
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        ' Date.MinValue is the result for every rejected or unparsable input.
        Return Date.MinValue
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return convertStringToDate(value)
    End Function
End Class
