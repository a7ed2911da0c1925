''' <summary>
''' Models the pieces of an SQL-like condition as a class tree under the abstract Token: fields,
''' values, comparisons, the AND and OR connectives, parentheses and negation. Each class that
''' overrides ToString prints its own piece of condition text, so tokens written one after another
''' spell out the condition. Related tokens share a base class, so a type check against a base such
''' as CompareToken or ValueToken matches all of its variants. Every class carries Serializable
''' itself because the attribute is not inherited, which lets token objects go through .NET binary
''' serialization.
''' </summary>
<Serializable>
Public Class OperandToken
    Inherits Token
End Class

<Serializable>
Public Class OrToken
    Inherits OperandToken

    Public Overrides Function ToString() As String
        Return "OR"
    End Function
End Class

<Serializable>
Public Class AndToken
    Inherits OperandToken

    Public Overrides Function ToString() As String
        Return "AND"
    End Function
End Class

<Serializable>
Public Class ValueToken
    Inherits Token

    ''' <summary>
    ''' When Nothing, the token counts as a number and ToString prints operandNumber instead; e.g.
    ''' operandNumber 7 gives 7, while operandValue abc gives 'abc'.
    ''' </summary>
    Public Property operandValue As String
    Public Property operandNumber As Integer

    ''' <summary>
    ''' The text in its quotes, or the number for an unquoted one. A doubled quote splits a text into
    ''' two tokens, which written one after the other give it back: 'O''Brien'.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return If(IsNothing(operandValue), operandNumber.ToString(), "'" & operandValue & "'")
    End Function
End Class

<Serializable>
Public Class FieldToken
    Inherits Token

    Public Property fieldName As String

    Public Overrides Function ToString() As String
        Return fieldName
    End Function
End Class

''' <summary>
''' Inherits both value properties but ignores them: ToString always gives NULL, whatever
''' operandValue or operandNumber hold.
''' </summary>
<Serializable>
Public Class NothingToken
    Inherits ValueToken

    Public Overrides Function ToString() As String
        Return "NULL"
    End Function
End Class


''' <summary>
''' Prints operandValue bare, without the quotes ValueToken adds, and never falls back to
''' operandNumber; TrueToken and FalseToken add no override, so their text is whatever operandValue
''' was set to.
''' </summary>
<Serializable>
Public Class BooleanValueToken
    Inherits ValueToken

    Public Overrides Function ToString() As String
        Return operandValue
    End Function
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

    Public Overrides Function ToString() As String
        Return "="
    End Function
End Class

<Serializable>
Public Class ContainsToken
    Inherits CompareToken

    Public Overrides Function ToString() As String
        Return "LIKE"
    End Function
End Class


<Serializable>
Public Class BiggerToken
    Inherits CompareToken

    Public Overrides Function ToString() As String
        Return ">"
    End Function
End Class


<Serializable>
Public Class SmallerToken
    Inherits CompareToken

    Public Overrides Function ToString() As String
        Return "<"
    End Function
End Class

''' <summary>
''' Derives from BiggerToken, so a TypeOf check for BiggerToken also matches &gt;=;
''' SmallerOrEqualToken relates to SmallerToken the same way.
''' </summary>
<Serializable>
Public Class BiggerOrEqualToken
    Inherits BiggerToken

    Public Overrides Function ToString() As String
        Return ">="
    End Function
End Class

<Serializable>
Public Class SmallerOrEqualToken
    Inherits SmallerToken

    Public Overrides Function ToString() As String
        Return "<="
    End Function
End Class

''' <summary>
''' Root of the tree, with no members; subclasses without their own ToString, such as the
''' parentheses and NegationToken, fall back to Object.ToString.
''' </summary>
<Serializable>
Public MustInherit Class Token

End Class
