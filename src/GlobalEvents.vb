Public Class GlobalEvents

    ''' <summary>
    ''' Exception to identify if an edit was made while the record is edited by someone else
    ''' </summary>
    Public Class RowEditedBySomeoneElseException
        Inherits Exception

        Private _message As String

        ''' <summary>
        ''' If no text or an empty text was given, this falls back to the default Exception message.
        ''' </summary>
        Public Overrides ReadOnly Property Message As String
            Get
                If String.IsNullOrEmpty(_message) Then
                    Return MyBase.Message
                Else
                    Return _message
                End If
            End Get
        End Property


        Public Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' The text is kept in its own field; the Message override returns it.
        ''' </summary>
        Public Sub New(ByVal exceptionMessage As String)
            MyBase.New
            _message = exceptionMessage
        End Sub

    End Class

End Class
