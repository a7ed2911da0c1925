Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

''' <summary>
''' WPF binding converter that maps a bound Boolean state to one of three shared framework brushes.
''' </summary>
Public Class StateToColorConverterRed
    Implements IValueConverter

    ''' <summary>
    ''' True gives green. False or Nothing gives orange. Any other type gives gray.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If IsNothing(value) Then
                Return Brushes.Orange
            End If

            If TypeOf value Is Boolean Then
                If value = True Then
                    Return Brushes.Green
                Else
                    Return Brushes.Orange
                End If
            End If
        Catch ex As Exception
            ' Value cannot be Nothing here, since that case returned earlier. After logging, the
            ' method falls through to gray.
            LogManager.logError(ex, "Failed to convert object of type " & value.GetType().ToString() & "to Brush.", True, False)
        End Try

        ' Reached for any non-Boolean value, such as the string "True", and after a caught error.
        Return Brushes.Gray
    End Function


    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            ' The exception is caught and logged at once, so ConvertBack always returns Nothing
            ' instead of throwing.
            Throw New NotImplementedException()
        Catch ex As Exception
            LogManager.logError(ex, "ConvertBack-StateColorConverter", True, False)
            Return Nothing
        End Try

    End Function
End Class
