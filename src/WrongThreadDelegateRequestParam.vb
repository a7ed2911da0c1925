''' <summary>
''' Lets a handler that receives a list of requests on a worker thread call itself again on the UI
''' thread through Dispatcher.BeginInvoke (frmMain.notifyIncomingRequest).
''' </summary>
Public Delegate Sub WrongThreadDelegateRequestParam(requests As List(Of Request))
