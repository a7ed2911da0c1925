' Extends every enum value with GetDescription, which uses reflection to return the text of its
' DescriptionAttribute, or else the member name.
Imports System.ComponentModel
Public Module EnumExtension

    <System.Runtime.CompilerServices.Extension()>
    Function GetDescription(ByVal value As [Enum]) As String

        Dim type As Type = value.GetType()
        Dim name As String = [Enum].GetName(type, value)

        If name IsNot Nothing Then

            Dim fieldInfo = type.GetField(name)

            If fieldInfo IsNot Nothing Then

                Dim descriptionAttr = TryCast(Attribute.GetCustomAttribute(fieldInfo, GetType(DescriptionAttribute)), DescriptionAttribute)

                If descriptionAttr IsNot Nothing Then
                    Return descriptionAttr.Description
                Else
                    Return value.ToString
                End If

            End If

        End If

        ' A value with no declared member, such as an out-of-range integer cast to the enum, has
        ' no name and yields an empty string.
        Return ""

    End Function
End Module
