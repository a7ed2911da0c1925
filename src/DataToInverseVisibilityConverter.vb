Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' WPF binding converter that shows an element only when the bound value counts as absent under the
''' rules in DataToVisibilityCollapsedConverter.convertToVisibility.
''' </summary>
Public Class DataToInverseVisibilityConverter
    Implements IValueConverter


    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Flips the shared result. Passing "invert" here cancels out and gives the plain rule.
        If DataToVisibilityCollapsedConverter.convertToVisibility(value, targetType, parameter, culture) = System.Windows.Visibility.Visible Then
            Return System.Windows.Visibility.Collapsed
        Else
            Return System.Windows.Visibility.Visible
        End If
    End Function

    ''' <summary>
    ''' The converter works one way only, so a binding that writes back to its source would hit this
    ''' exception.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
