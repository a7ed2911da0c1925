Imports System.Collections
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

''' <summary>
''' WPF binding converter whose only results are Visible and Collapsed, so a hidden element never
''' keeps its layout space.
''' </summary>
Public Class DataToVisibilityCollapsedConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Return convertToVisibility(value, targetType, parameter, culture)

    End Function

    ''' <summary>
    ''' Shared so DataToInverseVisibilityConverter uses exactly the same rules. Non-empty text,
    ''' positive numbers, True, non-empty lists, images and data objects count as present.
    ''' </summary>
    Public Shared Function convertToVisibility(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As System.Windows.Visibility

        ' Starts as False, so a value of any type not matched below, such as a Date, ends as
        ' Collapsed unless it is inverted.
        Dim internValue As Boolean = False

        If IsNothing(value) Then
            internValue = False

        ElseIf value.GetType().Equals(GetType(String)) Then
            ' A string of only spaces counts as absent, just like an empty one.
            If Not String.IsNullOrWhiteSpace(value) Then
                internValue = True
            Else
                internValue = False
            End If
        ElseIf value.GetType().IsNumericType() Then
            ' The comparison is late-bound on Object, so -3 and 0 give Collapsed while 0.5 gives
            ' Visible.
            If Not IsNothing(value) AndAlso Not value <= 0 Then
                internValue = True
            Else
                internValue = False
            End If

        ElseIf TypeOf value Is Decimal Then
            If Not IsNothing(value) AndAlso Not value <= 0 Then
                internValue = True
            Else
                internValue = False
            End If

        ElseIf value.GetType().Equals(GetType(Boolean)) Then
            If Not IsNothing(value) AndAlso CType(value, Boolean) Then
                internValue = True
            Else
                internValue = False
            End If

        ElseIf Not IsNothing(TryCast(value, IList)) AndAlso value.GetType().IsGenericType Then

            ' Count is read late-bound, so an empty generic list gives Collapsed.
            If Not IsNothing(value) AndAlso value.Count > 0 Then
                internValue = True
            Else
                internValue = False
            End If

        ElseIf value.GetType().Equals(GetType(BitmapImage)) Then
            If Not IsNothing(value) Then
                internValue = True
            Else
                internValue = False
            End If
        ElseIf GetType(BaseClassData).IsAssignableFrom(value.GetType()) Then
            internValue = True

        End If


        ' Applied after all type checks, so "invert" also flips the Collapsed result for unknown
        ' types.
        If Not IsNothing(parameter) AndAlso TypeOf parameter Is String Then
            ' ToLower lets "Invert" or "INVERT" match as well, and any other string parameter is
            ' ignored.
            If parameter.ToString().ToLower() = "invert" Then
                internValue = Not internValue
            End If
        End If

        'convert to Visibility
        If internValue = True Then
            Return System.Windows.Visibility.Visible
        Else
            Return System.Windows.Visibility.Collapsed
        End If
    End Function


    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
