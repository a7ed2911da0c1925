<Serializable>
Public Class OperandToken
    Inherits Token
End Class

<Serializable>
Public Class OrToken
    Inherits OperandToken

End Class

<Serializable>
Public Class AndToken
    Inherits OperandToken
End Class

<Serializable>
Public Class ValueToken
    Inherits Token

    Public Property operandValue As String
    Public Property operandNumber As Integer

End Class

<Serializable>
Public Class FieldToken
    Inherits Token

    Public Property fieldName As String
End Class

<Serializable>
Public Class NothingToken
    Inherits ValueToken

End Class


<Serializable>
Public Class BooleanValueToken
    Inherits ValueToken
End Class

<Serializable>
Public Class FalseToken
    Inherits BooleanValueToken

End Class

<Serializable>
Public Class TrueToken
    Inherits BooleanValueToken

End Class


<Serializable>
Public Class ParenthesisToken
    Inherits Token
End Class

<Serializable>
Public Class ClosedParenthesisToken
    Inherits ParenthesisToken

End Class

<Serializable>
Public Class OpenParenthesisToken
    Inherits ParenthesisToken

End Class


<Serializable>
Public Class NegationToken
    Inherits Token

End Class

<Serializable>
Public Class CompareToken
    Inherits Token

End Class

<Serializable>
Public Class EqualsToken
    Inherits CompareToken

End Class

<Serializable>
Public Class ContainsToken
    Inherits CompareToken
End Class


<Serializable>
Public Class BiggerToken
    Inherits CompareToken

End Class


<Serializable>
Public Class SmallerToken
    Inherits CompareToken

End Class

<Serializable>
Public MustInherit Class Token

End Class
