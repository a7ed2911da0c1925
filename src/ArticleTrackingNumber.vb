Imports System.ComponentModel

''' <summary>
''' Base of the numbers that track single pieces or lots of an article (serial number, lot number):
''' the article, the stock movements that booked it in and out, and its dates.
''' </summary>
<Serializable>
Public MustInherit Class ArticleTrackingNumber
    Inherits BaseClassData

    Protected _articleID As Integer?
    Protected _incomingStockRotationID As Integer?
    Protected _outgoingStockRotationID As Integer?
    Protected _outgoingDate As Date?
    Protected _expirationDate As Date?

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    ''' <summary>
    ''' The number itself (serial number or lot number).
    ''' </summary>
    Public MustOverride Property trackingNumber As String

    Public Property articleID As Integer?
        Get
            Return _articleID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_articleID, value) Then
                _articleID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(articleID)))
            End If
        End Set
    End Property

End Class
