Imports System.Data
Imports BrisaTec.Configs
Imports BrisaTec.DBs
Imports Xunit

''' <summary>
''' Statistics tab. The tab is a UserControl and cannot be built here, so these tests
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

    ''' <summary>getTableTranslationAndTooltip's caption query for one view or procedure.</summary>
    Private Shared Function objectCaption(propertyName As String, name As String) As String
        Dim captions As New DataSet()
        DataBaseManager.DBtoDataSet("SELECT [major_id],[value] as [COL_TRANSLATION] ,t.name as [TABLE_NAME] " +
            "FROM [" + DataBaseManager.DBName(BrisaTecConfig.ConnectionString) + "].[sys].[extended_properties] As ext " +
            " LEFT JOIN sysobjects t On t.id = ext.major_id " +
            " WHERE ext.name ='" + propertyName + "' " +
            " AND t.name in ('" + name + "')", "TB_DESCRIPTION", RNS, BrisaTecConfig.ConnectionString, captions, True, IsolationLevel.ReadCommitted)
        Return captions.Tables("TB_DESCRIPTION").Select("TABLE_NAME = '" + name + "'").First()("COL_TRANSLATION").ToString()
    End Function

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
        executeSql("CREATE PROCEDURE exe." & proc & "(IN Amount INT, IN Users_Name VARCHAR(50), IN Locked BOOLEAN, IN Datum DATETIME) COMMENT 'Verdoppeln' SELECT Amount * 2 AS Doubled, Users_Name AS Name, Locked, Datum")
        Try
            ' readAndFilterDatabaseExecutableProcedures: the procedures of [exe] and their captions
            ' (getTableTranslationAndTooltip, MS_Description)
            Dim procedures As DataRow() = DataBaseManager.getProcedureList(cs).Select("ROUTINE_TYPE = 'PROCEDURE' AND ROUTINE_SCHEMA = '" + exe + "'")
            Assert.Contains(proc, procedures.Select(Function(r) r("ROUTINE_NAME").ToString()))
            Assert.Equal("Verdoppeln", objectCaption("MS_Description", proc))

            ' createParameterFilters: one input per parameter, tagged from PARAMETER_NAME and DATA_TYPE
            ' (a check box for bit)
            Dim parameters As DataRow() = DataBaseManager.getParameterList(cs).Select("ROUTINE_TYPE = 'PROCEDURE' AND ROUTINE_SCHEMA = '" + exe + "' AND ROUTINE_NAME = '" + proc + "'")
            Assert.Equal({"@Amount int", "@Users_Name varchar", "@Locked bit", "@Datum datetime"}, parameters.Select(Function(r) r("PARAMETER_NAME").ToString() & " " & r("DATA_TYPE").ToString().ToLower()))

            ' executeSelectedProcedure: the inputs' "name = value, " pairs in screen order, last comma cut
            ' (the check box's 'true', a date typed into its text box)
            Dim result As DataTable = DataBaseManager.ExecuteCommandAndReturnSingleTable("EXEC [" + exe + "]." + proc + " @Users_Name = 'O''Brien', @Amount = 21, @Locked = 'true', @Datum = '15.03.2024'", RNS)
            Assert.Equal(1, result.Rows.Count)
            Assert.Equal(42, CInt(result.Rows(0)("Doubled")))
            Assert.Equal("O'Brien", result.Rows(0)("Name").ToString())
            Assert.True(CBool(result.Rows(0)("Locked")))
            Assert.Equal(New Date(2024, 3, 15), CDate(result.Rows(0)("Datum")))
        Finally
            executeSql("DROP PROCEDURE exe." & proc)
        End Try
    End Sub

    <Fact>
    Public Sub SchemaStatViewAndExeProcedure_HaveTheirSeededCaptions()
        ' db/schema.sql's view as the tree lists and captions it, and a parameter of its procedure as
        ' createParameterFilters captions it
        Dim cs As String = BrisaTecConfig.ConnectionString
        Dim view As String = DataBaseManager.getTableList(cs).Select("TABLE_TYPE = 'View' AND TABLE_SCHEMA = 'stat' AND TABLE_NAME = 'StockPerLocation'").Single()("TABLE_NAME")
        Assert.Equal("Lagerbestand je Lagerplatz", objectCaption("MS_Description", view))
        Assert.Equal("Bestand jedes Lagerplatzes mit Artikel und Charge", objectCaption("MS_Tooltip", view))

        Dim parameters As New DataSet()
        DataBaseManager.DBtoDataSet("   SELECT      t.name AS [table_Name], u.name as [table_scheme], td.value AS [table_desc], c.name AS [param_name], cd.value AS [param_desc] " +
            "FROM        sysobjects t INNER JOIN  sys.schemas u On      u.schema_id = t.uid " +
            "LEFT OUTER JOIN sys.extended_properties td On      td.major_id = t.id And     td.minor_id = 0 And     td.name = 'MS_Description' " +
            "INNER JOIN  sys.parameters c On      c.object_id = t.id " +
            "LEFT OUTER JOIN sys.extended_properties cd On      cd.major_id = c.object_id And     cd.minor_id = c.parameter_id And     cd.name = 'MS_Description' " +
            "WHERE  Not cd.value Is null ", "parameterTrans", RNS, cs, parameters, True, IsolationLevel.ReadCommitted)
        Assert.Equal("Von", parameters.Tables(0).Select("TABLE_NAME = 'StockMovements' AND PARAM_NAME = '@DateFrom'").Single()("PARAM_DESC").ToString())
    End Sub

    <Fact>
    Public Sub PrintFilter_BecomesTheReportsSelectionFormula()
        ' printOrPreviewStatistic: loadDatabaseView's AND-joined filters, token by token
        Dim printDescription As String = ""
        For Each token As Token In New Tokenizer("Users_Name = 'O''Brien' AND ArticleGroup like '%A%' AND Year >= 2024").Tokenize()
            If TypeOf (token) Is FieldToken Then
                printDescription += "{v." & token.ToString() & "}"
            ElseIf TypeOf (token) Is CompareToken Then
                printDescription += " " + token.ToString() + " "
            ElseIf TypeOf (token) Is ValueToken Then
                printDescription += token.ToString.Replace("%", "*")
            ElseIf TypeOf (token) Is AndToken Or TypeOf (token) Is OrToken Then
                printDescription += " " + token.ToString() + " "
            End If
        Next
        Assert.Equal("{v.Users_Name} = 'O''Brien' AND {v.ArticleGroup} LIKE '*A*' AND {v.Year} >= 2024", printDescription)
    End Sub

    <Fact>
    Public Sub PrintFilter_WithUnknownCharacter_GivesNoTokens()
        Assert.Empty(New Tokenizer("Year > 2023; DELETE").Tokenize())
    End Sub

End Class
