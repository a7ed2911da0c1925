Imports System.Data
Imports BrisaTec.Configs
Imports BrisaTec.DBs
Imports Xunit

''' <summary>
''' Statistics tab (jobs 36-39). The tab is a UserControl and cannot be built here, so these tests
''' send the SQL texts that UCTabStatistics builds (its filter tags filled in as fillPlaceholder
''' does) through the DataBaseManager calls it makes, and run the Tokenizer of its print filter.
''' </summary>
<Collection("Database")>
Public Class StatisticsTests

    Private Const RNS As String = "BrisaTec"

    ''' <summary>A name for a test's own view or procedure: letters and digits only.</summary>
    Private Shared Function uniqueName(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>Creates or drops a test's own view or procedure through the SqlClient stand-in.</summary>
    Private Shared Sub executeSql(sql As String)
        Dim connection As New SqlClient.SqlConnection With {.ConnectionString = BrisaTecConfig.ConnectionString}
        connection.Open()
        Try
            Dim command As New SqlClient.SqlCommand With {.Connection = connection, .CommandText = sql}
            command.ExecuteNonQuery()
        Finally
            connection.Close()
        End Try
    End Sub

    <Fact>
    Public Sub StatView_IsListed_Counted_AndLoadedWithFilterTopAndOrder()
        Dim view As String = uniqueName("h6view")
        Dim cs As String = BrisaTecConfig.ConnectionString
        executeSql("CREATE VIEW stat." & view & " AS SELECT 'Anna' AS Users_Name, 2023 AS Year UNION ALL SELECT 'O''Brien', 2024 UNION ALL SELECT 'Bert', 2024")
        Try
            ' readAndFilterDatabaseStatistics: the views of [stat]
            Dim views As DataRow() = DataBaseManager.getTableList(cs).Select("TABLE_TYPE = 'View' AND TABLE_SCHEMA = '" + DataBaseManager.DBScheme.stat.ToString() + "'")
            Assert.Contains(view, views.Select(Function(r) r("TABLE_NAME").ToString()))

            ' loadDatabaseView: row count, then TOP, the tags "Users_Name = '{TEXT}'" and
            ' "Year >= {TEXT}" filled and AND-joined, and the default order
            Assert.Equal({3}, ObjectCreationManager.ExecuteCommandAndReturnIDs("SELECT COUNT (*) FROM [stat]." + view, RNS, IsolationLevel.ReadCommitted))
            Dim ds As New DataSet()
            DataBaseManager.DBtoDataSet("SELECT TOP (10) * FROM [stat]." + view + " WHERE Users_Name = 'O''Brien' AND Year >= 2024 ORDER BY 1 DESC, 2 DESC", view, RNS, cs, ds, False, IsolationLevel.ReadCommitted)
            Assert.Equal({"O'Brien"}, ds.Tables(view).Rows.Cast(Of DataRow).Select(Function(r) r("Users_Name").ToString()))

            Dim top As New DataSet()
            DataBaseManager.DBtoDataSet("SELECT TOP (2) * FROM [stat]." + view + " ORDER BY 1 DESC, 2 DESC", view, RNS, cs, top, False, IsolationLevel.ReadCommitted)
            Assert.Equal({"O'Brien", "Bert"}, top.Tables(view).Rows.Cast(Of DataRow).Select(Function(r) r("Users_Name").ToString()))
        Finally
            executeSql("DROP VIEW stat." & view)
        End Try
    End Sub

    <Fact>
    Public Sub ExeProcedure_IsListedWithCaptionAndParameters_AndRunsWithNamedArguments()
        Dim proc As String = uniqueName("h6proc")
        Dim cs As String = BrisaTecConfig.ConnectionString
        Dim exe As String = DataBaseManager.DBScheme.exe.ToString()
        executeSql("CREATE PROCEDURE exe." & proc & "(IN Amount INT, IN Users_Name VARCHAR(50)) COMMENT 'Verdoppeln' SELECT Amount * 2 AS Doubled, Users_Name AS Name")
        Try
            ' readAndFilterDatabaseExecutableProcedures: the procedures of [exe] and their captions
            ' (getTableTranslationAndTooltip, MS_Description)
            Dim procedures As DataRow() = DataBaseManager.getProcedureList(cs).Select("ROUTINE_TYPE = 'PROCEDURE' AND ROUTINE_SCHEMA = '" + exe + "'")
            Assert.Contains(proc, procedures.Select(Function(r) r("ROUTINE_NAME").ToString()))
            Dim captions As New DataSet()
            DataBaseManager.DBtoDataSet("SELECT [major_id],[value] as [COL_TRANSLATION] ,t.name as [TABLE_NAME] " +
                "FROM [" + DataBaseManager.DBName(cs) + "].[sys].[extended_properties] As ext " +
                " LEFT JOIN sysobjects t On t.id = ext.major_id " +
                " WHERE ext.name ='MS_Description' " +
                " AND t.name in ('" + proc + "')", "TB_DESCRIPTION", RNS, cs, captions, True, IsolationLevel.ReadCommitted)
            Assert.Equal("Verdoppeln", captions.Tables("TB_DESCRIPTION").Select("TABLE_NAME = '" + proc + "'").First()("COL_TRANSLATION").ToString())

            ' createParameterFilters: one input per parameter, tagged from PARAMETER_NAME and DATA_TYPE
            Dim parameters As DataRow() = DataBaseManager.getParameterList(cs).Select("ROUTINE_TYPE = 'PROCEDURE' AND ROUTINE_SCHEMA = '" + exe + "' AND ROUTINE_NAME = '" + proc + "'")
            Assert.Equal({"@Amount int", "@Users_Name varchar"}, parameters.Select(Function(r) r("PARAMETER_NAME").ToString() & " " & r("DATA_TYPE").ToString().ToLower()))

            ' executeSelectedProcedure: the inputs' "name = value, " pairs in screen order, last comma cut
            Dim result As DataTable = DataBaseManager.ExecuteCommandAndReturnSingleTable("EXEC [" + exe + "]." + proc + " @Users_Name = 'O''Brien', @Amount = 21", RNS)
            Assert.Equal(1, result.Rows.Count)
            Assert.Equal(42, CInt(result.Rows(0)("Doubled")))
            Assert.Equal("O'Brien", result.Rows(0)("Name").ToString())
        Finally
            executeSql("DROP PROCEDURE exe." & proc)
        End Try
    End Sub

    <Fact>
    Public Sub PrintFilter_IsSplitIntoFieldCompareValueAndOperandTokens()
        Dim tokens As List(Of Token) = New Tokenizer("Users_Name = 'O Brien' AND Year > 2023 OR ArticleGroup like '%A%'").Tokenize().ToList()

        Assert.Equal({GetType(FieldToken), GetType(EqualsToken), GetType(ValueToken), GetType(AndToken),
                      GetType(FieldToken), GetType(BiggerToken), GetType(ValueToken), GetType(OrToken),
                      GetType(FieldToken), GetType(ContainsToken), GetType(ValueToken)}, tokens.Select(Function(t) t.GetType()))
        Assert.Equal("Users_Name = O Brien AND Year > 2023 OR ArticleGroup LIKE %A%", String.Join(" ", tokens))
    End Sub

    <Fact>
    Public Sub PrintFilter_WithUnknownCharacter_GivesNoTokens()
        Assert.Empty(New Tokenizer("Year > 2023; DELETE").Tokenize())
    End Sub

End Class
