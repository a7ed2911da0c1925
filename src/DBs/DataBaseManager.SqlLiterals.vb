Imports System.Data.SqlClient.SqlException
Imports System.Globalization
Imports System.Windows
Imports RBLicense

Namespace DBs
Partial Public Class DataBaseManager

    ''' <summary>
    ''' Decides whether the product may keep running and returns True if so. The whole body runs
    ''' under LicenseLock, so concurrent callers read and update the shared flags and
    ''' DBStateDictionary one at a time. Several paths end the process with Environment.Exit instead
    ''' of returning. Once doNotCheckLicenseAgain is set, every call returns False at once, before
    ''' forceOfflineMode is looked at.
    ''' </summary>
    Private Shared Function CheckLicense(RootNameSpace As String) As Boolean
        SyncLock LicenseLock
            If doNotCheckLicenseAgain Then
                Return False
            End If

            ' Offline mode returns True before any reflection, database or license lookup.
            If forceOfflineMode Then
                Return True
            End If

            Try
                Dim info = New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())

                ' Compares the user's domain, ignoring case, with the first five characters of the
                ' assembly's CompanyName after its dots are removed. If fewer than five characters
                ' remain, Substring throws, and the Catch below turns that into False.
                If Environment.UserDomainName.Equals(info.CompanyName.Replace(".", "").Substring(0, 5), StringComparison.CurrentCultureIgnoreCase) Then
                    'running on development computer. No check necessary
                    Return True
                End If

                ' Reachability is tested with the WiWa connection string from the shared config,
                ' whatever RootNameSpace is.
                Dim isDBOnline As Boolean = IsDataBaseOnline(Configs.BrisaTecConfig.WiWaConnectionString)

                If Not isDBOnline Then
                    'no other computer should run this program
                    If String.IsNullOrEmpty(Configs.BrisaTecConfig.WiWaConnectionString) Then
                        'problem for microsoft store build: no connectionString on forms
                        'library prepared as singular dll maybe
                        LogManager.logDebug("Licence-Check not possible, WiwaConnectionString not set.", True, Nothing)
                    End If
                    ' After this warning, Environment.Exit(0) ends the process, so nothing below
                    ' runs without a reachable database.
                    MessageBox.Show("Es ist keine Datenbankverbindung verfügbar. Das Programm wird beendet.", "Datenbank nicht erreichbar.", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Environment.Exit(0)
                End If

                ' Looks up a public static property named UsedLicenseCount on the config's runtime
                ' type, which gives Nothing if there is none. It is read later with GetValue on
                ' that config.
                Dim usedLicenseCount As Reflection.PropertyInfo = DBDictionary.Item(RootNameSpace).config.GetType.GetProperty("UsedLicenseCount", Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public)
                ' Returns True without fetching the license while the last successful check is
                ' under ten minutes old. Example: success at 10:00 and a call at 10:09 compares
                ' 10:00 with 09:59, which is greater, so it returns True. At 10:11 it compares
                ' 10:00 with 10:01, so the check runs again. A config without UsedLicenseCount
                ' also returns True here.
                If ((Not IsNothing(DBStateDictionary)) AndAlso DBStateDictionary.ContainsKey(RootNameSpace) AndAlso (DBStateDictionary.Item(RootNameSpace).isLicenseFree And DateTime.Compare(DBStateDictionary(RootNameSpace).lastLicenseCheck, DateTime.Now.AddMinutes(-10)) > 0)) Or IsNothing(usedLicenseCount) Then
                    Return True
                End If

                ' If no license info comes back, control falls to the end, which clears
                ' isLicenseFree and returns False.
                Dim licInfo As LicenseInfo = GetLicense()
                If Not IsNothing(licInfo) Then
                    ' Takes the first module whose Description equals RootNameSpace, ignoring
                    ' case.
                    Dim licenseCount As LicenseModule = licInfo.moduleList.Find(Function(m) m.Description.Equals(RootNameSpace, StringComparison.CurrentCultureIgnoreCase))

                    If Not IsNothing(licenseCount) AndAlso Not IsNothing(usedLicenseCount) Then

                        ' lastLicenseCheck is updated even if the check below fails. isLicenseFree
                        ' is set True only on success, so a failure does not start the ten-minute
                        ' cache.
                        Dim numberOfUsedLicenses As Integer = CInt(usedLicenseCount.GetValue(DBDictionary.Item(RootNameSpace).config))
                        If Not IsNothing(DBStateDictionary) AndAlso DBStateDictionary.ContainsKey(RootNameSpace) Then
                            DBStateDictionary.Item(RootNameSpace).lastLicenseCheck = DateTime.Now
                        End If
                        ' All four tests must hold: used count from 0 up to LicenseCount
                        ' inclusive, an expiry after now, and a matching domain. Example:
                        ' LicenseCount 5 with 5 in use passes, and 6 in use fails.
                        If numberOfUsedLicenses >= 0 And numberOfUsedLicenses <= licenseCount.LicenseCount And DateTime.Compare(licenseCount.expirationDate, DateTime.Now) > 0 And Environment.UserDomainName.Equals(licInfo.domainName, StringComparison.CurrentCultureIgnoreCase) Then
                            If Not IsNothing(DBStateDictionary) AndAlso DBStateDictionary.ContainsKey(RootNameSpace) Then
                                DBStateDictionary.Item(RootNameSpace).isLicenseFree = True
                            End If
                            Return True
                        Else
                            ' A count of -1 is only logged. The expiry and domain checks below
                            ' still run, and the call then returns False.
                            If numberOfUsedLicenses = -1 Then
                                'no connectionString to Database
                                'or connectionstring pointing not to the  correct domain
                                'this shold happen only at the Microsoft store approval test
                                LogManager.logDebug("No connection to " & RootNameSpace & " database. Cannot check for license.", True, Nothing)
                            ElseIf Not (numberOfUsedLicenses >= 0 And numberOfUsedLicenses <= licenseCount.LicenseCount) Then
                                ' Shown when the used count is above LicenseCount or below -1. OK
                                ' reads the count again. Cancel exits only for the main config's
                                ' RootNameSpace, and for any other namespace the call goes on and
                                ' returns False.
                                Select Case MessageBox.Show("Es ist keine Lizenz (" & numberOfUsedLicenses & " verwendet von " & licenseCount.LicenseCount & ") mehr für das Produkt " & RootNameSpace & " frei. Bitte geben Sie eine weitere Lizenz frei, um weiter arbeiten zu können." & Environment.NewLine & "Drücken Sie OK, um die verwendeten Lizenzen nochmals zu prüfen oder Abbrechen, um das Programm zu beenden.", "Es sind alle Lizenzen In Verwendung", MessageBoxButton.OKCancel, MessageBoxImage.Information)
                                    Case MessageBoxResult.OK
                                        numberOfUsedLicenses = CInt(usedLicenseCount.GetValue(DBDictionary.Item(RootNameSpace).config))
                                        ' Repeats while the count stays above LicenseCount. Cancel
                                        ' for another namespace leaves the count unchanged, so the
                                        ' dialog appears again. Even when a license is freed here,
                                        ' this call still returns False, and a later call checks
                                        ' again.
                                        While numberOfUsedLicenses >= 0 And numberOfUsedLicenses > licenseCount.LicenseCount
                                            Select Case MessageBox.Show("Es ist keine Lizenz (" & numberOfUsedLicenses & " verwendet von " & licenseCount.LicenseCount & ") mehr für das Produkt " & RootNameSpace & " frei. Bitte geben Sie eine weitere Lizenz frei, um weiter arbeiten zu können." & Environment.NewLine & "Drücken Sie OK, um die verwendeten Lizenzen nochmals zu prüfen oder Abbrechen, um das Programm zu beenden.", "Es sind alle Lizenzen In Verwendung", MessageBoxButton.OKCancel, MessageBoxImage.Information)
                                                Case MessageBoxResult.OK
                                                    numberOfUsedLicenses = CInt(usedLicenseCount.GetValue(DBDictionary.Item(RootNameSpace).config))
                                                Case MessageBoxResult.Cancel
                                                    If RootNameSpace = Configs.BrisaTecConfig.RootNameSpace Then
                                                        Environment.Exit(0)
                                                    End If
                                            End Select
                                        End While
                                    Case MessageBoxResult.Cancel
                                        If RootNameSpace = Configs.BrisaTecConfig.RootNameSpace Then
                                            Environment.Exit(0)
                                        End If
                                End Select
                            End If
                        End If
                        ' Expiry is reported apart from the count, and the process exits only for
                        ' the main RootNameSpace.
                        If DateTime.Compare(licenseCount.expirationDate, DateTime.Now) <= 0 Then
                            MessageBox.Show("Die Lizenz ist für das Produkt " & RootNameSpace & " nicht mehr gültig (" & licenseCount.expirationDate & ")", "Lizenz nicht mehr gültig", MessageBoxButton.OK, MessageBoxImage.Information)
                            If RootNameSpace = Configs.BrisaTecConfig.RootNameSpace Then
                                Environment.Exit(0)
                            End If
                        End If
                        ' A domain mismatch exits the process for every namespace.
                        If Not Environment.UserDomainName.Equals(licInfo.domainName, StringComparison.CurrentCultureIgnoreCase) Then
                            MessageBox.Show("Die Lizenz ist nicht für " & Environment.UserDomainName & " ausgestellt", "Falscher Lizenznehmer", MessageBoxButton.OK, MessageBoxImage.Information)
                            Environment.Exit(0)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any exception is logged and the call counts as unlicensed.
                LogManager.logError(ex, "Licensecount Not found For RootNameSpace:" & RootNameSpace & Environment.NewLine, True, False)
            End Try
            ' Clearing isLicenseFree keeps the ten-minute shortcut from applying on the next call.
            If (Not IsNothing(DBStateDictionary)) AndAlso DBStateDictionary.ContainsKey(RootNameSpace) Then
                DBStateDictionary.Item(RootNameSpace).isLicenseFree = False
            End If
            Return False
        End SyncLock
    End Function


    ''' <summary>
    ''' goes through <paramref name="item"/> (toString-ed) and gives back command-string for MS-SQl
    ''' </summary>
    ''' <param name="item"></param>
    ''' <returns></returns>
    Friend Shared Function GetTextString(item As Object) As String
        If Not IsNothing(item) Then
            ' Doubles single quotes so the text can sit inside a T-SQL quoted literal. Each CR LF
            ' pair becomes a concatenated CHAR(13) + CHAR(10). Example: It's, CR LF, ok becomes
            ' It''s' + CHAR(13) + CHAR(10) + 'ok. The caller supplies the outer quotes. A lone CR
            ' or LF is left as it is.
            Return item.ToString().Replace("'", "''").Replace(Chr(13) & Chr(10), "' + CHAR(13) + CHAR(10) + '")
        Else
            Return ""
        End If
    End Function

    Friend Shared Function GetStringNoControlCharacters(item As Object) As String
        If Not IsNothing(item) Then
            ' The value is escaped before it is passed to pureString.
            Return HelperClasses.StringHelper.pureString(GetTextString(item), False)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' if <paramref name="item"/> is NULL or DBNULL returns "NULL", else returns toString of <paramref name="item"/>
    ''' </summary>
    ''' <param name="item"></param>
    ''' <returns></returns>
    Friend Shared Function GetNullString(item As Object) As String
        ' The value is returned unquoted, so callers add quotes for text columns.
        If IsNothing(item) OrElse IsDBNull(item) Then
            Return "NULL"
        Else
            Return item.ToString()
        End If
    End Function


    Public Shared Function GetIntegerNullString(item As Object) As String
        ' Non-numeric values and -1 both become NULL. Example: "12" gives 12, while "abc" and -1
        ' give NULL.
        If IsNothing(item) OrElse IsDBNull(item) OrElse Not IsNumeric(item) OrElse (IsNumeric(item) AndAlso item = -1) Then
            Return "NULL"
        Else
            Return item.ToString()
        End If
    End Function

    ''' <summary>
    ''' if <paramref name="item"/> is NULL returns "NULL", else, if it's a decimal, reformats it with decimal-point-seperator
    ''' </summary>
    ''' <param name="item"></param>
    ''' <returns></returns>
    Public Shared Function GetDecimalNullString(item As Object) As String
        If IsNothing(item) OrElse IsDBNull(item) Then
            Return "NULL"
        ElseIf item.GetType Is GetType(Decimal) Then
            Dim dec As Decimal = DirectCast(item, Decimal)
            ' A fresh NumberFormatInfo with "." as separator makes the output independent of the
            ' current culture. Example: 1,5 entered under a comma culture is written as 1.5.
            ' Non-Decimal values still use their own ToString.
            Dim numberformat As New NumberFormatInfo
            numberformat.NumberDecimalSeparator = "."
            Return dec.ToString(numberformat)
        Else
            Return item.ToString
        End If
    End Function

    Public Shared Function GetDateNullString(item As Object) As String
        ' Nothing, DBNull, the default DateTime and any year before 1900 all give the 1900-01-01
        ' literal, never NULL.
        If IsNothing(item) OrElse IsDBNull(item) OrElse item.Equals(New DateTime) OrElse item.year < 1900 Then
            Return "1900-01-01T00:00:00.000"
        Else
            ' The invariant culture and a fixed pattern with milliseconds give the same text on
            ' every machine.
            Return CDate(item).ToString("yyyy-MM-dd'T'HH:mm:ss.fff", CultureInfo.InvariantCulture)
        End If
    End Function

    ''' <summary>
    ''' it gets all rows that reference the <paramref name="originatingRow"/>.
    ''' </summary>
    ''' <param name="tabname"></param>
    ''' <param name="originatingRow"></param>
    ''' <param name="RootNameSpace"></param>
    ''' <returns></returns>
    Friend Shared Function GetReferenceRows(tabname As String, originatingRow As DataRow, RootNameSpace As String) As DataSet
        ' Holds a schema copy of ConstraintList. It is filled with each constraint row whose
        ' PK_TABLE_NAME equals tabname and is added to the result only if it is not empty.
        Dim referencingRows As New DataTable
        referencingRows = DBDictionary.Item(RootNameSpace).getTable("ConstraintList").Clone
        Dim rows As New DataSet
        For Each Row As DataRow In DBDictionary.Item(RootNameSpace).dsData.Tables("ConstraintList").Rows
            Dim sourceTable As New DataTable
            sourceTable = DBDictionary.Item(RootNameSpace).dsData.Tables(Row.Item("FK_TABLE_NAME")).Clone
            ' Only constraints whose primary-key side is tabname contribute rows.
            If Row("PK_TABLE_NAME") = tabname Then
                referencingRows.ImportRow(Row)
                ' Builds an unquoted equality filter from the first primary-key column of
                ' originatingRow. Example: FK_COLUMN_NAME ArticleID and key 42 give "ArticleID =
                ' 42", which suits numeric keys.
                Dim rowstoAdd() As DataRow = DBDictionary.Item(RootNameSpace).dsData.Tables(Row.Item("FK_TABLE_NAME")).Select(Row.Item("FK_COLUMN_NAME") & " = " & originatingRow(originatingRow.Table.PrimaryKey(0).ToString))
                For Each rowToAdd As DataRow In rowstoAdd
                    sourceTable.ImportRow(rowToAdd)
                Next
                If sourceTable.Rows.Count > 0 Then
                    ' Several constraints can come from the same FK table. Their rows are merged
                    ' into the existing table, because adding a second table with the same name
                    ' would throw.
                    If rows.Tables.Contains(sourceTable.TableName) Then
                        rows.Tables(sourceTable.TableName).Merge(sourceTable)
                    Else
                        rows.Tables.Add(sourceTable)
                    End If
                End If
            End If
        Next
        If referencingRows.Rows.Count > 0 Then
            rows.Tables.Add(referencingRows)
        End If
        Return rows
    End Function

End Class
End Namespace
