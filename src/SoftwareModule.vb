''' <summary>
''' Lists software areas such as stock, stock-taking, production and statistics.
''' </summary>
Public Enum SoftwareModule
    IncomingStock
    Stock
    StockTaking
    Production
    InventoryList
    GoodsArrival
    GoodsRelease
    Statistics
End Enum
