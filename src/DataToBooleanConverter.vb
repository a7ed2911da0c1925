' Binding converter that reduces strings, integers, booleans and data objects to a boolean,
' optionally inverted by the parameter "invert"; types it does not handle give False.
Imports System.Globalization
Imports System.Windows.Data

Public Class DataToBooleanConverter
    Implements IValueConverter


    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim internalValue As Boolean = False

        If IsNothing(value) Then
            internalValue = False

        ElseIf value.GetType().Equals(GetType(String)) Then
            internalValue = value = "ja"

        ElseIf value.GetType().Equals(GetType(Integer)) Then
            ' -1 returns True at once and skips the inversion below; other integers are True only
            ' when positive, so 0 with "invert" gives True.
            If value = -1 Then
                Return True
            Else
                internalValue = value > 0
            End If

        ElseIf value.GetType().Equals(GetType(Boolean)) Then
            internalValue = value

        ElseIf TypeOf value Is Article Then
            ' Article is tested before the general data-object case, so an Article maps to its
            ' stock flag rather than to True.
            internalValue = CType(value, Article).stockAvailable

        ElseIf GetType(BaseClassData).IsAssignableFrom(value.GetType()) Then
            internalValue = True

        End If

        If Not IsNothing(parameter) AndAlso TypeOf parameter Is String Then
            If parameter.ToString().ToLower() = "invert" Then
                internalValue = Not internalValue
            End If
        End If

        Return internalValue

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        ' A Nothing value throws here.
        If value.GetType().Equals(GetType(Boolean)) Then
            Return value
        Else
            Return False
        End If

    End Function
End Class
