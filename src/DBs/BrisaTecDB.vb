Namespace DBs

    ''' <summary>
    ''' The BrisaTec database. DataBaseManager finds it by reflection (a class in BrisaTec.DBs whose
    ''' name ends in "DB") and registers it under RootNameSpace.
    ''' </summary>
    Public Class BrisaTecDB
        Inherits BaseDB

        ''' <summary>
        ''' The table names, also the prefix of each table's key column (TableID).
        ''' </summary>
        Public Class TAB
            Public Const Article As String = "Article"
            Public Const ArticleLotNumber As String = "ArticleLotNumber"
            Public Const ArticleSerialNumber As String = "ArticleSerialNumber"
            Public Const ObjectType As String = "ObjectType"
            Public Const PrintRelation As String = "PrintRelation"
            Public Const Request As String = "Request"
            Public Const State As String = "State"
            Public Const StockLocation As String = "StockLocation"
            Public Const StockRotation As String = "StockRotation"
            Public Const Sysopt As String = "Sysopt"
            Public Const UNCPath As String = "UNCPath"
            Public Const Users As String = "Users"
        End Class

        Public Shared ReadOnly Property RootNameSpace As String
            Get
                Return Configs.BrisaTecConfig.RootNameSpace
            End Get
        End Property

        ''' <summary>
        ''' Seconds between two refreshes of the tables marked RefreshTable.
        ''' </summary>
        Public Shared ReadOnly Property refreshInterval As Double
            Get
                Return Configs.BrisaTecConfig.DatabaseCheckInterval
            End Get
        End Property

        Private ReadOnly _config As New Configs.BrisaTecConfig

        Public Overrides ReadOnly Property Config As IConfig
            Get
                Return _config
            End Get
        End Property

        Public Overrides ReadOnly Property TableName As String
            Get
                Return "BrisaTec"
            End Get
        End Property

        ''' <summary>
        ''' Users, states, system options, paths, object types, articles and stock locations are
        ''' read at start; the other tables when first used. Requests and stock locations are
        ''' refreshed, because other stations change them.
        ''' </summary>
        Public Sub New()
            tableList = New List(Of DataBaseManager.queryStruct) From {
                table(TAB.Users, True, False),
                table(TAB.State, True, False),
                table(TAB.Sysopt, True, False),
                table(TAB.UNCPath, True, False),
                table(TAB.ObjectType, True, False),
                table(TAB.Article, True, False),
                table(TAB.StockLocation, True, True),
                table(TAB.ArticleLotNumber, False, False),
                table(TAB.StockRotation, False, False),
                table(TAB.Request, False, True),
                table(TAB.ArticleSerialNumber, False, False),
                table(TAB.PrintRelation, False, False)}
            specialQueries = New List(Of DataBaseManager.queryStruct) From {
                New DataBaseManager.queryStruct With {
                    .query = "SELECT TABLE_NAME, COLUMN_NAME, NUMERIC_PRECISION, NUMERIC_SCALE FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA = 'dbo'",
                    .tableName = "ColumnList", .dataSetTableName = "ColumnList",
                    .dataBaseType = DataBaseManager.DataBaseType.Standard, .loadDuringStartup = True}}
        End Sub

        Private Shared Function table(name As String, loadDuringStartup As Boolean, refreshTable As Boolean) As DataBaseManager.queryStruct
            Return New DataBaseManager.queryStruct With {.tableName = name, .dataSetTableName = name,
                .loadDuringStartup = loadDuringStartup, .RefreshTable = refreshTable}
        End Function

        ''' <summary>
        ''' Fills the German table names.
        ''' </summary>
        Public Overrides Sub InitializeMe()
            For Each name In New Dictionary(Of String, String) From {
                    {TAB.Article, "Artikel"}, {TAB.ArticleLotNumber, "Charge"}, {TAB.ArticleSerialNumber, "Seriennummer"},
                    {TAB.ObjectType, "Objekttyp"}, {TAB.PrintRelation, "Druckzuordnung"}, {TAB.Request, "Anforderung"},
                    {TAB.State, "Status"}, {TAB.StockLocation, "Lagerort"}, {TAB.StockRotation, "Lagerbewegung"},
                    {TAB.Sysopt, "Systemoption"}, {TAB.UNCPath, "Pfad"}, {TAB.Users, "Benutzer"}}
                If Not dictTABGermanNames.ContainsKey(name.Key) Then dictTABGermanNames.Add(name.Key, name.Value)
            Next
        End Sub

    End Class

End Namespace
