' Splits a filter expression into tokens for comparisons, logical operators, parentheses, quoted
' strings, integers, keywords and field names. Tokenize walks the text once through a reader
' created in the constructor, branching on the next character. It hands runs of letters, digits
' and underscores to ParseKeyword. The first call consumes the reader, so a second Tokenize on the
' same instance returns an empty list. An unrecognised character stops tokenizing, logs an error
' and returns an empty result.
Imports System.IO
Imports System.Text

Public Class Tokenizer

    Private ReadOnly _reader As StringReader

    ''' <summary>
    ''' Kept only to compute the character position reported for unknown input.
    ''' </summary>
    Private _text As String

    Public Sub New(ByVal text As String)
        _text = text
        _reader = New StringReader(text)
    End Sub

    Public Function Tokenize() As IEnumerable(Of Token)
        Dim tokens As List(Of Token) = New List(Of Token)()

        While _reader.Peek() <> -1

            While Char.IsWhiteSpace(ChrW(_reader.Peek))
                _reader.Read()
            End While

            ' Needed after skipping whitespace, because trailing blanks would otherwise reach the
            ' Select with nothing left to read.
            If _reader.Peek() = -1 Then
                Exit While
            End If

            Select Case ChrW(_reader.Peek())

                Case "!"c
                    tokens.Add(New NegationToken())
                    _reader.Read()

                Case "("c
                    tokens.Add(New OpenParenthesisToken())
                    _reader.Read()

                Case ")"c
                    tokens.Add(New ClosedParenthesisToken())
                    _reader.Read()

                Case "="c
                    tokens.Add(New EqualsToken())
                    _reader.Read()

                Case "<"c
                    tokens.Add(New SmallerToken())
                    _reader.Read()
                    ' Followed by = it is one operator: "<=".
                    If ChrW(_reader.Peek()) = "="c Then
                        ' The token just added is replaced, so "a<=5" yields field a,
                        ' SmallerOrEqual and value 5 instead of Smaller followed by Equals.
                        tokens(tokens.Count - 1) = New SmallerOrEqualToken()
                        _reader.Read()
                    End If

                Case ">"c
                    tokens.Add(New BiggerToken())
                    _reader.Read()
                    ' Followed by = it is one operator: ">=".
                    If ChrW(_reader.Peek()) = "="c Then
                        tokens(tokens.Count - 1) = New BiggerOrEqualToken()
                        _reader.Read()
                    End If

                Case "'"c
                    Dim stringValue As StringBuilder = New StringBuilder()
                    _reader.Read()
                    ' A quote cannot be escaped inside a string, and an unclosed string takes the
                    ' rest of the text as its value.
                    While _reader.Peek() <> -1 AndAlso ChrW(_reader.Peek()) <> "'"c
                        stringValue.Append(ChrW(_reader.Read()))
                    End While
                    ' Consumes the closing quote; at the end of the text Read only returns -1.
                    _reader.Read()
                    tokens.Add(New ValueToken() With {
                        .operandValue = stringValue.ToString()
                    })

                Case Else

                    If Char.IsLetter(ChrW(_reader.Peek)) Or Char.IsNumber(ChrW(_reader.Peek)) Or ChrW(_reader.Peek) = "_"c Then
                        Dim token As Token = ParseKeyword()
                        tokens.Add(token)
                    Else
                        Dim restText As String = If(_reader.ReadToEnd(), String.Empty)
                        ' The position is the count of characters already read: in "a # b" the
                        ' rest is "# b", so 5 minus 3 gives index 2. Characters such as "-", "."
                        ' and "," also end here, so negative and decimal numbers are rejected.
                        LogManager.logError(Nothing, String.Format("Unknown grammar found at position {0} : '{1}'", _text.Length - restText.Length, restText), True, False)
                        ' Tokens read so far are discarded, so callers get the same empty list as
                        ' for empty input.
                        Return New List(Of Token)()
                    End If

            End Select

        End While

        Return tokens
    End Function


    ''' <summary>
    ''' Reads a run of letters, digits and underscores (column names such as Users_Name). Keywords
    ''' match in any case, and anything else becomes a field name with its original casing.
    ''' </summary>
    Private Function ParseKeyword() As Token


        Dim keyword As StringBuilder = New StringBuilder()

        While Char.IsLetter(ChrW(_reader.Peek())) Or Char.IsNumber(ChrW(_reader.Peek())) Or ChrW(_reader.Peek()) = "_"c
            keyword.Append(ChrW(_reader.Read()))
        End While

        Dim buffer As String = keyword.ToString().ToLower()


        Dim bufferInt As Integer = 0
        ' "42" becomes a number value, while a digit run too large for Int32, or a mixed run such
        ' as "3a", becomes a field named as written.
        If Int32.TryParse(buffer, bufferInt) Then
            Return New ValueToken() With {
                .operandNumber = bufferInt
            }
        End If

        Select Case buffer

            Case "true"
                Return New TrueToken() With {
                    .operandValue = True,
                    .operandNumber = 0
                }

            Case "false"
                Return New FalseToken() With {
                    .operandValue = False,
                    .operandNumber = 0
                }

            Case "and"
                Return New AndToken()

            Case "or"
                Return New OrToken()

            Case "like"
                Return New ContainsToken()

            Case "nothing", "null"
                Return New NothingToken()

            Case Else
                Return New FieldToken() With {
                    .fieldName = keyword.ToString()
                }

        End Select

    End Function

End Class
