''' <summary>
''' Equality of data objects by row: the same class and the same ID. Objects without an ID are
''' only equal to themselves.
''' </summary>
Public Class CompareBaseClassData(Of T As BaseClassData)
    Implements IEqualityComparer(Of T)

    Public Overloads Function Equals(x As T, y As T) As Boolean Implements IEqualityComparer(Of T).Equals
        If ReferenceEquals(x, y) Then Return True
        If IsNothing(x) OrElse IsNothing(y) Then Return False
        Return x.GetType Is y.GetType AndAlso x.ID.HasValue AndAlso y.ID.HasValue AndAlso x.ID.Value = y.ID.Value
    End Function

    Public Overloads Function GetHashCode(obj As T) As Integer Implements IEqualityComparer(Of T).GetHashCode
        If IsNothing(obj) Then Return 0
        If obj.ID.HasValue Then Return obj.GetType.GetHashCode Xor obj.ID.Value.GetHashCode
        Return Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
    End Function

End Class
