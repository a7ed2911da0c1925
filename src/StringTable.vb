''' <summary>
''' Texts that the module screens read through x:Static (UCTabGoodsRelease.xaml).
''' </summary>
Public Class StringTable

    Public Const ArticleNoFilterLabel As String = "Artikelnummer:"
    Public Const ArticleNoFilterTTip As String = "Artikelnummer eingeben (ab 4 Zeichen; mit * werden alle Artikelnummern gefunden, die so beginnen)"
    Public Const SearchClearTTip As String = "Filter leeren"
    Public Const LongTimeInStockLabel As String = "Lange im Lager:"

End Class
