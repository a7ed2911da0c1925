''' <summary>
''' Sorts objects by their properties, given like an ORDER BY clause: "surName ASC" or
''' "surName ASC, name DESC". Nothing sorts before any value.
''' </summary>
Public Class GenericSorter(Of T)
    Implements IComparer(Of T)

    ''' <summary>
    ''' One entry per ORDER BY part, in clause order: the property and whether it sorts descending;
    ''' Compare tries them in this order, so an earlier entry decides first.
    ''' </summary>
    Private ReadOnly sortProperties As New List(Of Tuple(Of Reflection.PropertyInfo, Boolean))

    Public Sub New(sortExpression As String)
        ' Empty parts, such as after a trailing comma in "name ASC,", are skipped. Tokens after
        ' the second are ignored, and any second token other than DESC sorts ascending.
        For Each part As String In sortExpression.Split(","c)
            Dim tokens As String() = part.Trim.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If tokens.Length = 0 Then Continue For
            ' The lookup ignores case, so "SURNAME" finds surName. An unknown name throws here,
            ' when the sorter is built, not while it sorts.
            Dim sortProperty As Reflection.PropertyInfo = GetType(T).GetProperty(tokens(0), Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
            If IsNothing(sortProperty) Then Throw New ArgumentException(GetType(T).Name & " has no property " & tokens(0) & ".")
            Dim descending As Boolean = tokens.Length > 1 AndAlso tokens(1).Equals("DESC", StringComparison.OrdinalIgnoreCase)
            sortProperties.Add(Tuple.Create(sortProperty, descending))
        Next
    End Sub

    Public Function Compare(x As T, y As T) As Integer Implements IComparer(Of T).Compare
        For Each sortProperty In sortProperties
            ' Worked example: with "surName ASC, name DESC", comparing Meyer/Anna with Meyer/Bob
            ' gives 0 on surName and -1 on name. The name result is negated to 1, so Bob sorts
            ' first.
            Dim result As Integer = Comparer.Default.Compare(sortProperty.Item1.GetValue(x), sortProperty.Item1.GetValue(y))
            If result <> 0 Then Return If(sortProperty.Item2, -result, result)
        Next
        ' This is reached when every property is equal, or when the expression named no property.
        Return 0
    End Function

End Class
