' Multi-binding converter that passes every bound value on together as one object array;
' converting back is not supported.
Imports System.Globalization
Imports System.Windows.Data

Public Class ArrayConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Clone gives a new shallow copy of the array, so the elements themselves are shared.
        Return values.Clone
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException("ConcatenateFieldsMultiValueConverter cannot convert back (bug)!")
    End Function
End Class
