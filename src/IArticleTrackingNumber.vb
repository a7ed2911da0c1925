''' <summary>
''' Exposes a new tracking number, the existing ones as a list, as an observable collection and as a
''' count, and a way to save the current one.
''' </summary>
Public Interface IArticleTrackingNumber
    Function saveCurrentTrackingNumber() As Boolean
    ReadOnly Property newArticleTrackingNumber As ArticleTrackingNumber
    ReadOnly Property articleTrackingNumberList As List(Of ArticleTrackingNumber)
    ReadOnly Property articleTrackingNumberObservableCol As ObjectModel.ObservableCollection(Of ArticleTrackingNumber)
    ReadOnly Property articleTrackingNumberAmount As Integer
End Interface
