Imports System.Data
Imports System.Reflection
Imports BrisaTec.Configs
Imports BrisaTec.DBs
Imports Xunit

''' <summary>
''' Statistics tab (jobs 36-39). The tab is a UserControl, so these tests send the SQL texts that
''' UCTabStatistics builds through the same DataBaseManager calls it makes, and run its filter and
''' print-filter helpers (fillPlaceholder, Tokenizer).
''' </summary>
<Collection("Database")>
Public Class StatisticsTests

    Private Const RNS As String = "BrisaTec"

    Private Shared Function uniqueName(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>UCTabStatistics.fillPlaceholder, which puts a filter value into a control's tag.</summary>
    Private Shared Function fillPlaceholder(tag As String, value As String) As String
        Dim method As MethodInfo = GetType(UCTabStatistics).GetMethod("fillPlaceholder", BindingFlags.NonPublic Or BindingFlags.Static)
        Try
            Return method.Invoke(Nothing, {tag, value})
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>The caption query of UCTabStatistics.getTableTranslationAndTooltip (MS_Description).</summary>
    Private Shared Function captionQuery(names As String) As String
        Return "SELECT [major_id],[value] as [COL_TRANSLATION] ,t.name as [TABLE_NAME] " +
            "FROM [" + DataBaseManager.DBName(BrisaTecConfig.ConnectionString) + "].[sys].[extended_properties] As ext " +
            " LEFT JOIN sysobjects t On t.id = ext.major_id " +
            " WHERE ext.name ='MS_Description' " +
            " AND t.name in (" + names + ")"
    End Function

    <Fact>
    Public Sub StatView_IsListed_Counted_AndLoadedWithFilterTopAndOrder()
        Dim view As String = uniqueName("h6view")
        Dim cs As String = BrisaTecConfig.ConnectionString
        Assert.True(DataBaseManager.ExecuteSQLCommands(New List(Of String) From {
            "CREATE VIEW stat." & view & " AS SELECT 'Anna' AS Users_Name, 2023 AS Year UNION ALL SELECT 'O''Brien', 2024 UNION ALL SELECT 'Bert', 2024"}, RNS))
        Try
            ' readAndFilterDatabaseStatistics: the [stat] views, then their captions
            Dim views As DataRow() = DataBaseManager.getTableList(cs).Select("TABLE_TYPE = 'View' AND TABLE_SCHEMA = '" + DataBaseManager.DBScheme.stat.ToString() + "'")
            Assert.Contains(view, views.Select(Function(r) r("TABLE_NAME").ToString()))
            Dim captions As New DataSet()
            DataBaseManager.DBtoDataSet(captionQuery("'" & view & "'"), "TB_DESCRIPTION", RNS, cs, captions, True, IsolationLevel.ReadCommitted)
            Assert.True(captions.Tables.Contains("TB_DESCRIPTION"))
            Assert.True(captions.Tables("TB_DESCRIPTION").Columns.Contains("COL_TRANSLATION") AndAlso captions.Tables("TB_DESCRIPTION").Columns.Contains("TABLE_NAME"))

            ' loadDatabaseView: row count, then TOP, the AND-joined filters and the default order
            Assert.Equal({3}, ObjectCreationManager.ExecuteCommandAndReturnIDs("SELECT COUNT (*) FROM [stat]." + view, RNS, IsolationLevel.ReadCommitted))
            Dim filters As New List(Of String) From {fillPlaceholder("Users_Name = '{TEXT}'", "O'Brien"), fillPlaceholder("Year >= {TEXT}", " 2024 ")}
            Dim ds As New DataSet()
            DataBaseManager.DBtoDataSet("SELECT TOP (10) * FROM [stat]." + view + " WHERE " + String.Join(" AND ", filters) + " ORDER BY 1 DESC, 2 DESC", view, RNS, cs, ds, False, IsolationLevel.ReadCommitted)
            Assert.Equal({"O'Brien"}, ds.Tables(view).Rows.Cast(Of DataRow).Select(Function(r) r("Users_Name").ToString()))

            Dim top As New DataSet()
            DataBaseManager.DBtoDataSet("SELECT TOP (2) * FROM [stat]." + view + " ORDER BY 1 DESC, 2 DESC", view, RNS, cs, top, False, IsolationLevel.ReadCommitted)
            Assert.Equal({"O'Brien", "Bert"}, top.Tables(view).Rows.Cast(Of DataRow).Select(Function(r) r("Users_Name").ToString()))
        Finally
            DataBaseManager.ExecuteSQLCommands(New List(Of String) From {"DROP VIEW stat." & view}, RNS)
        End Try
    End Sub

    <Fact>
    Public Sub FilterValue_OutsideQuotes_MustBeANumber()
        Assert.Equal("Year >= 7", fillPlaceholder("Year >= {TEXT}", "007"))
        Assert.Throws(Of FormatException)(Function() fillPlaceholder("Year >= {TEXT}", "1; DELETE FROM Users"))
    End Sub

    <Fact>
    Public Sub ExeProcedure_IsListedWithParameters_AndRunsWithNamedArguments()
        Dim proc As String = uniqueName("h6proc")
        Dim cs As String = BrisaTecConfig.ConnectionString
        Dim exe As String = DataBaseManager.DBScheme.exe.ToString()
        Assert.True(DataBaseManager.ExecuteSQLCommands(New List(Of String) From {
            "CREATE PROCEDURE exe." & proc & "(IN Amount INT, IN Users_Name VARCHAR(50)) SELECT Amount * 2 AS Doubled, Users_Name AS Name"}, RNS))
        Try
            ' readAndFilterDatabaseExecutableProcedures
            Dim procedures As DataRow() = DataBaseManager.getProcedureList(cs).Select("ROUTINE_TYPE = 'PROCEDURE' AND ROUTINE_SCHEMA = '" + exe + "'")
            Assert.Contains(proc, procedures.Select(Function(r) r("ROUTINE_NAME").ToString()))

            ' createParameterFilters: one input per parameter, tagged from PARAMETER_NAME and DATA_TYPE
            Dim parameters As DataRow() = DataBaseManager.getParameterList(cs).Select("ROUTINE_TYPE = 'PROCEDURE' AND ROUTINE_SCHEMA = '" + exe + "' AND ROUTINE_NAME = '" + proc + "'")
            Assert.Equal({"@Amount int", "@Users_Name varchar"}, parameters.Select(Function(r) r("PARAMETER_NAME").ToString() & " " & r("DATA_TYPE").ToString().ToLower()))

            ' executeSelectedProcedure: EXEC with the inputs' "name = value, " pairs, last comma cut
            Dim sqlCommand As String = "EXEC [" + exe + "]." + proc + " " + fillPlaceholder("@Users_Name = '{TEXT}'", "O'Brien") + ", " + fillPlaceholder("@Amount = {TEXT}", "21") + ", "
            sqlCommand = sqlCommand.Substring(0, sqlCommand.LastIndexOf(","))
            Dim result As DataTable = DataBaseManager.ExecuteCommandAndReturnSingleTable(sqlCommand, RNS)
            Assert.Equal(1, result.Rows.Count)
            Assert.Equal(42, CInt(result.Rows(0)("Doubled")))
            Assert.Equal("O'Brien", result.Rows(0)("Name"))
        Finally
            DataBaseManager.ExecuteSQLCommands(New List(Of String) From {"DROP PROCEDURE exe." & proc}, RNS)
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
