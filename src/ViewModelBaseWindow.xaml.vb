Partial Public Class ViewModelBaseWindow
End Class
