' Stands in for SQL Server's T-SQL dialect: rewrites the T-SQL the program sends into what MariaDB (in
' sql_mode=MSSQL, with one database per schema) runs with the same result. Square brackets, dbo.T,
' OFFSET/FETCH, @@IDENTITY, CURRENT_TIMESTAMP and COUNT (*) MariaDB takes as they are.
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace System.Data.SqlClient

    Friend Module TSqlRewriter

        ' The MariaDB databases that stand for the SQL Server schemas.
        Private Const SCHEMAS As String = "('dbo', 'stat', 'exe', 'med')"

        Private ReadOnly TopPattern As New Regex("\bSELECT(\s+DISTINCT)?\s+TOP\s*(?:\(\s*(\d+)\s*\)|(\d+))", RegexOptions.IgnoreCase)
        Private ReadOnly GermanDatePattern As New Regex("'(\d{1,2})\.(\d{1,2})\.(\d{4})(?:\s+(\d{1,2}):(\d{2})(?::(\d{2}))?)?'")
        Private ReadOnly ExecPattern As New Regex("^\s*EXEC(?:UTE)?\s+\[?(\w+)\]?\.\[?(\w+)\]?(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private ReadOnly ExtendedPropertiesPattern As New Regex("FROM\s+\[\w+\]\.\[sys\]\.\[extended_properties\].*ext\.name\s*=\s*'(\w+)'.*t\.name\s+in\s*\((.*)\)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        Public Function ToMariaDB(sql As String, command As MySqlCommand) As String
            ' The whole-text swaps: metadata that MariaDB keeps elsewhere.
            If sql.Contains("FROM INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS RC JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE KCU1") Then Return ForeignKeys()
            If sql.Contains("FROM [INFORMATION_SCHEMA].PARAMETERS") Then Return ProcedureParameters()
            If sql.Contains("INNER JOIN  syscolumns c") Then Return ColumnCaptions()
            If sql.Contains("INNER JOIN  sys.parameters c") Then Return ParameterCaptions()
            Dim captions As Match = ExtendedPropertiesPattern.Match(sql)
            If captions.Success Then Return ObjectCaptions(captions.Groups(1).Value, captions.Groups(2).Value, command)

            sql = LimitForTop(sql)
            sql = Regex.Replace(sql, "\bSCOPE_IDENTITY\s*\(\s*\)", "LAST_INSERT_ID()", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bGETDATE\s*\(\s*\)", "NOW(3)", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bDATEDIFF\s*\(\s*SECOND\s*,", "TIMESTAMPDIFF(SECOND,", RegexOptions.IgnoreCase)
            ' The line break that DataBaseManager.GetTextNullString splices between two literals: in
            ' MariaDB + adds numbers, so the break goes into the literal itself.
            sql = sql.Replace("' + CHAR(13) + CHAR(10) + '", vbCrLf)
            ' German dates as CStr(Date) writes them: '15.03.2024 08:05:00' -> '2024-03-15 08:05:00'.
            sql = GermanDatePattern.Replace(sql, Function(m) String.Format("'{0}-{1:00}-{2:00} {3:00}:{4}:{5}'",
                                                                    m.Groups(3).Value, CInt(m.Groups(2).Value), CInt(m.Groups(1).Value),
                                                                    If(m.Groups(4).Success, CInt(m.Groups(4).Value), 0),
                                                                    If(m.Groups(5).Success, m.Groups(5).Value, "00"),
                                                                    If(m.Groups(6).Success, m.Groups(6).Value, "00")))
            ' EXEC after the date swap, so that its arguments get it too.
            Dim execMatch As Match = ExecPattern.Match(sql)
            If execMatch.Success Then Return ProcedureCall(execMatch, command)
            Return sql
        End Function

        ''' <summary>SELECT TOP (n) … becomes SELECT … LIMIT n, the LIMIT going to the end of that
        ''' SELECT: the end of the text or statement, or the bracket closing its subquery.</summary>
        Private Function LimitForTop(sql As String) As String
            Dim m As Match = TopPattern.Match(sql)
            While m.Success
                Dim count As String = If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value)
                Dim endAt As Integer = EndOfSelect(sql, m.Index + m.Length)
                sql = sql.Substring(0, m.Index) & "SELECT" & m.Groups(1).Value & sql.Substring(m.Index + m.Length, endAt - m.Index - m.Length) &
                      " LIMIT " & count & sql.Substring(endAt)
                m = TopPattern.Match(sql)
            End While
            Return sql
        End Function

        Private Function EndOfSelect(sql As String, start As Integer) As Integer
            Dim depth As Integer = 0
            Dim i As Integer = start
            While i < sql.Length
                Select Case sql(i)
                    Case "'"c
                        i = sql.IndexOf("'"c, i + 1)
                        If i < 0 Then Return sql.Length
                    Case "["c
                        i = sql.IndexOf("]"c, i + 1)
                        If i < 0 Then Return sql.Length
                    Case "("c
                        depth += 1
                    Case ")"c
                        If depth = 0 Then Return i
                        depth -= 1
                    Case ";"c
                        If depth = 0 Then Return i
                End Select
                i += 1
            End While
            Return sql.TrimEnd().Length
        End Function

        ''' <summary>DataBaseManager.getConstraints: the foreign keys with the same columns. MariaDB
        ''' names every primary key PRIMARY, so the referenced column comes from KEY_COLUMN_USAGE.</summary>
        Private Function ForeignKeys() As String
            Return "SELECT KCU.CONSTRAINT_NAME AS FK_CONSTRAINT_NAME, KCU.TABLE_NAME AS FK_TABLE_NAME, KCU.COLUMN_NAME AS FK_COLUMN_NAME, " &
                   "KCU.REFERENCED_TABLE_NAME AS PK_TABLE_NAME, KCU.REFERENCED_COLUMN_NAME AS PK_COLUMN_NAME, RC.CONSTRAINT_NAME AS FK_NAME, " &
                   "RC.UNIQUE_CONSTRAINT_NAME AS REFERENCE FROM INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS RC " &
                   "JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE KCU ON KCU.CONSTRAINT_SCHEMA = RC.CONSTRAINT_SCHEMA " &
                   "AND KCU.TABLE_NAME = RC.TABLE_NAME AND KCU.CONSTRAINT_NAME = RC.CONSTRAINT_NAME " &
                   "WHERE RC.CONSTRAINT_SCHEMA IN " & SCHEMAS
        End Function

        ''' <summary>DataBaseManager.getParameterList: the procedure parameters with the same columns,
        ''' their names with SQL Server's @ and a BOOLEAN (tinyint(1)) as SQL Server's bit.</summary>
        Private Function ProcedureParameters() As String
            Return "SELECT R.ROUTINE_NAME, R.ROUTINE_TYPE, R.ROUTINE_SCHEMA, CONCAT('@', P.PARAMETER_NAME) AS PARAMETER_NAME, " &
                   "IF(P.DTD_IDENTIFIER = 'tinyint(1)', 'bit', P.DATA_TYPE) AS DATA_TYPE, " &
                   "P.CHARACTER_MAXIMUM_LENGTH, P.NUMERIC_PRECISION, IF(P.NUMERIC_PRECISION IS NULL, NULL, 10) AS NUMERIC_PRECISION_RADIX, " &
                   "P.NUMERIC_SCALE FROM INFORMATION_SCHEMA.PARAMETERS P JOIN INFORMATION_SCHEMA.ROUTINES R " &
                   "ON P.SPECIFIC_SCHEMA = R.ROUTINE_SCHEMA AND P.SPECIFIC_NAME = R.SPECIFIC_NAME WHERE P.PARAMETER_NAME IS NOT NULL"
        End Function

        ''' <summary>GermanDictionary's column captions (MS_Description of columns): the column
        ''' comments, then those kept in dbo.extended_properties (a view's columns have no comment).</summary>
        Private Function ColumnCaptions() As String
            Return "SELECT C.TABLE_NAME AS [table], C.TABLE_SCHEMA AS table_scheme, " &
                   "IF(T.TABLE_TYPE = 'VIEW' OR T.TABLE_COMMENT = '', NULL, T.TABLE_COMMENT) AS table_desc, " &
                   "C.COLUMN_NAME AS [column], C.COLUMN_COMMENT AS column_desc FROM INFORMATION_SCHEMA.COLUMNS C " &
                   "JOIN INFORMATION_SCHEMA.TABLES T ON T.TABLE_SCHEMA = C.TABLE_SCHEMA AND T.TABLE_NAME = C.TABLE_NAME " &
                   "WHERE C.TABLE_SCHEMA IN " & SCHEMAS & " AND C.COLUMN_COMMENT <> ''" &
                   " UNION ALL SELECT E.ObjectName, E.SchemaName, T.Value, E.MinorName, E.Value FROM dbo.extended_properties E " &
                   "LEFT JOIN dbo.extended_properties T ON T.SchemaName = E.SchemaName AND T.ObjectName = E.ObjectName " &
                   "AND T.MinorName = '' AND T.Name = 'MS_Description' WHERE E.Name = 'MS_Description' AND E.MinorName <> ''"
        End Function

        ''' <summary>UCTabStatistics' parameter captions: MariaDB keeps no comment for a parameter, so
        ''' they are the MS_Description rows of dbo.extended_properties named by the parameter.</summary>
        Private Function ParameterCaptions() As String
            Return "SELECT R.ROUTINE_NAME AS table_Name, R.ROUTINE_SCHEMA AS table_scheme, R.ROUTINE_COMMENT AS table_desc, " &
                   "CONCAT('@', P.PARAMETER_NAME) AS param_name, E.Value AS param_desc FROM INFORMATION_SCHEMA.PARAMETERS P " &
                   "JOIN INFORMATION_SCHEMA.ROUTINES R ON P.SPECIFIC_SCHEMA = R.ROUTINE_SCHEMA AND P.SPECIFIC_NAME = R.SPECIFIC_NAME " &
                   "JOIN dbo.extended_properties E ON E.SchemaName = R.ROUTINE_SCHEMA AND E.ObjectName = R.ROUTINE_NAME " &
                   "AND E.MinorName = CONCAT('@', P.PARAMETER_NAME) AND E.Name = 'MS_Description'"
        End Function

        ''' <summary>UCTabStatistics' captions of views and procedures: the object's own rows of
        ''' dbo.extended_properties with that property, then for MS_Description the table or routine
        ''' comment (MariaDB keeps none for a view); there is no second comment for MS_Tooltip.</summary>
        Private Function ObjectCaptions(propertyName As String, nameList As String, command As MySqlCommand) As String
            Dim none As String = If(propertyName.Equals("MS_Description", StringComparison.OrdinalIgnoreCase), "", " AND 1 = 0")
            command.Parameters.AddWithValue("@propertyName", propertyName)
            Return "SELECT 0 AS major_id, Value AS COL_TRANSLATION, ObjectName AS TABLE_NAME FROM dbo.extended_properties " &
                   "WHERE MinorName = '' AND Name = @propertyName AND ObjectName IN (" & nameList & ")" &
                   " UNION ALL SELECT 0, TABLE_COMMENT, TABLE_NAME FROM INFORMATION_SCHEMA.TABLES " &
                   "WHERE TABLE_SCHEMA IN " & SCHEMAS & " AND TABLE_TYPE <> 'VIEW' AND TABLE_COMMENT <> '' AND TABLE_NAME IN (" & nameList & ")" & none &
                   " UNION ALL SELECT 0, ROUTINE_COMMENT, ROUTINE_NAME FROM INFORMATION_SCHEMA.ROUTINES " &
                   "WHERE ROUTINE_SCHEMA IN " & SCHEMAS & " AND ROUTINE_COMMENT <> '' AND ROUTINE_NAME IN (" & nameList & ")" & none
        End Function

        ''' <summary>EXEC [exe].P @a = v, … becomes CALL exe.P(v, …): the values in the order of the
        ''' procedure's parameters, NULL for one not given, 'true'/'false' as 1/0 for a bit.</summary>
        Private Function ProcedureCall(execMatch As Match, command As MySqlCommand) As String
            Dim schema As String = execMatch.Groups(1).Value
            Dim procedure As String = execMatch.Groups(2).Value
            Dim given As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim position As Integer = 0
            For Each argument As String In SplitArguments(execMatch.Groups(3).Value)
                Dim named As Match = Regex.Match(argument, "^\s*@(\w+)\s*=\s*(.*?)\s*$", RegexOptions.Singleline)
                If named.Success Then
                    given(named.Groups(1).Value) = named.Groups(2).Value
                ElseIf argument.Trim() <> "" Then
                    given("#" & position) = argument.Trim()
                End If
                position += 1
            Next

            Dim values As New List(Of String)
            Using lookup As New MySqlCommand("SELECT PARAMETER_NAME, DATA_TYPE FROM INFORMATION_SCHEMA.PARAMETERS WHERE SPECIFIC_SCHEMA = @s AND SPECIFIC_NAME = @p AND PARAMETER_NAME IS NOT NULL ORDER BY ORDINAL_POSITION", command.Connection, command.Transaction)
                lookup.Parameters.AddWithValue("@s", schema)
                lookup.Parameters.AddWithValue("@p", procedure)
                Using reader As MySqlDataReader = lookup.ExecuteReader()
                    While reader.Read()
                        Dim value As String = Nothing
                        If Not given.TryGetValue(reader.GetString(0), value) AndAlso Not given.TryGetValue("#" & values.Count, value) Then value = "NULL"
                        If {"bit", "tinyint"}.Contains(reader.GetString(1).ToLowerInvariant()) Then
                            If value.Equals("'true'", StringComparison.OrdinalIgnoreCase) Then value = "1"
                            If value.Equals("'false'", StringComparison.OrdinalIgnoreCase) Then value = "0"
                        End If
                        values.Add(value)
                    End While
                End Using
            End Using
            Return "CALL " & schema & "." & procedure & "(" & String.Join(", ", values) & ")"
        End Function

        ''' <summary>The arguments split at the commas outside string literals.</summary>
        Private Function SplitArguments(text As String) As List(Of String)
            Dim parts As New List(Of String)
            Dim current As New StringBuilder
            Dim inString As Boolean = False
            For Each c As Char In text
                If c = "'"c Then inString = Not inString
                If c = ","c AndAlso Not inString Then
                    parts.Add(current.ToString())
                    current.Clear()
                Else
                    current.Append(c)
                End If
            Next
            parts.Add(current.ToString())
            Return parts
        End Function

    End Module

End Namespace
