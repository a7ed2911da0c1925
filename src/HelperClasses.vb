' Groups the program's static helper routines as nested classes. They cover a generic comparable
' range that converts to and from a "min:max|step" string, opening Outlook mails, counts in
' expander headers, AES encryption of passwords with a machine-bound or shared key, string cleanup
' and parsing, rounding up, tracking links, folder and file checks, and CSV and spreadsheet import
' and export for WPF DataGrids and DataTables. Most helpers keep no state. The exception is the
' shared list of unreachable hosts: checkFolderExists fills it after a failed ping and checks it
' on later calls. Failures are mostly caught and logged through LogManager, and a neutral value
' (Nothing, False, "" or an empty list) is returned.
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Office.Interop

''' <summary>
''' Outer container for the nested helpers; the unreachable-host list below is the only state it
''' holds itself.
''' </summary>
Public Class HelperClasses

    ''' <summary>
    ''' Host names taken from UNC folder paths that did not answer a ping after a folder check
    ''' failed. Entries are only ever added, so once a host is listed, every later check of a path
    ''' on it returns False until the process restarts.
    ''' </summary>
    Private Shared unreachableHosts As New List(Of String)

    'Generic range class to hold minimum, maximum and converting to and from string
    Partial Public Class Range(Of T As IComparable(Of T))

        Public Property Minimum() As T
            Get
                Return _Minimum
            End Get
            Set(ByVal value As T)
                _Minimum = value
            End Set
        End Property
        Private _Minimum As T

        Public Property Maximum() As T
            Get
                Return _Maximum
            End Get
            Set(ByVal value As T)
                _Maximum = value
            End Set
        End Property
        Private _Maximum As T

        ''' <summary>
        ''' Writes the exact "min:max|step" layout that TryConvertToIntegerFromString reads back;
        ''' Minimum 1, Maximum 10, RangeStep 2 gives "1:10|2".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0}:{1}|{2}", Minimum, Maximum, RangeStep)
        End Function

        Function IsValid() As Boolean
            ' Minimum equal to Maximum still counts as valid, so a single-point range such as 5:5
            ' passes.
            Return Minimum.CompareTo(Maximum) <= 0
        End Function

        Function IsInsideRange(ByVal range As Range(Of T)) As Boolean
            ' True when this range lies completely within the argument. Both ranges must be valid
            ' and bounds are inclusive, so 2:8 is inside 0:8.
            Return IsValid() AndAlso
                    range.IsValid() AndAlso
                    range.ContainsValue(Minimum) AndAlso
                    range.ContainsValue(Maximum)
        End Function

        Function ContainsRange(ByVal range As Range(Of T)) As Boolean
            ' Mirror of IsInsideRange: true when the argument lies completely within this range,
            ' under the same validity and inclusive-bound rules.
            Return IsValid() AndAlso
                    range.IsValid() AndAlso
                    ContainsValue(range.Minimum) AndAlso
                    ContainsValue(range.Maximum)
        End Function

        ''' <summary>
        ''' Both bounds belong to the range.
        ''' </summary>
        Function ContainsValue(ByVal value As T) As Boolean
            ' For 1:10, the values 1 and 10 return True and 11 returns False.
            Return Minimum.CompareTo(value) <= 0 AndAlso value.CompareTo(Maximum) <= 0
        End Function

        ''' <summary>
        ''' Splits on "|" first and then splits the left part on ":". For example, "3:12|3" gives
        ''' Minimum 3, Maximum 12 and RangeStep 3. Input with no "|" or no ":" falls through and
        ''' returns Nothing. A non-numeric part makes CInt throw, which is logged and also returns
        ''' Nothing. Fields after the first two of each split are ignored.
        ''' </summary>
        Public Shared Function TryConvertToIntegerFromString(RangeString As String) As Range(Of Int32)
            Try
                If Not IsNothing(RangeString) Then
                    Dim rangeParts() As String
                    Dim range_fields() As String
                    rangeParts = RangeString.Split("|"c)
                    If Not IsNothing(rangeParts) AndAlso rangeParts.Count > 1 Then
                        range_fields = rangeParts(0).Split(":"c)
                        If Not IsNothing(range_fields) AndAlso range_fields.Count > 1 Then
                            ' The initializer assigns in order, and Maximum must be set before
                            ' RangeStep because the step setter compares against it. With
                            ' "1:10|20" the step is dropped and stays 0.
                            Return New Range(Of Int32) With {.Minimum = CInt(range_fields(0)),
                                .Maximum = CInt(range_fields(1)),
                                .RangeStep = CInt(rangeParts(1))}
                        End If
                    End If
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new range from string:" + RangeString)
            End Try
            Return Nothing
        End Function

        Public Property RangeStep As T
            Get
                Return _RangeStep
            End Get
            Set(ByVal value As T)
                ' A step larger than Maximum is silently ignored and the previous value is kept,
                ' which is the default of T on a new range. For this reason callers must assign
                ' Maximum before RangeStep.
                If value.CompareTo(Maximum) <= 0 Then  'Maximum should not be less than step to avoid running into infinite loops
                    _RangeStep = value
                End If
            End Set
        End Property
        Private _RangeStep As T

    End Class

    Public NotInheritable Class MailAndFaxHelper

        ''' <summary>
        ''' Maps each wildcard member to its placeholder text in templates. Every enum member has
        ''' one entry, so a new member without a matching entry here would make an indexer lookup
        ''' throw KeyNotFoundException.
        ''' </summary>
        Public Shared WILDCARDS As New Dictionary(Of wildcard, String) From   {
            {wildcard.DOC_NAME, "$DOCNAME$"},
            {wildcard.REF_OBJECT, "$REFERENCEDOBJECT$"},
            {wildcard.SUBJECT, "$SUBJECT$"},
            {wildcard.DETAILS, "$DETAILS$"},
            {wildcard.CUSTOMER_ID, "$CUSTOMERID$"},
            {wildcard.CUSTOMER_NAME, "$CUSTOMERNAME$"},
            {wildcard.POSITION_NAME, "$POSITIONNAME$"},
            {wildcard.POSITION_SUBJECT, "$POSITIONSUBJECT$"},
            {wildcard.POSITION_DETAILS, "$POSITIONDETAILS$"},
            {wildcard.POSITION_START, "$POSITIONSTART$"},
            {wildcard.POSITION_STOP, "$POSITIONSTOP$"}
        }
        Public Enum wildcard
            DOC_NAME
            REF_OBJECT
            SUBJECT
            DETAILS
            CUSTOMER_ID
            CUSTOMER_NAME
            POSITION_NAME
            POSITION_SUBJECT
            POSITION_DETAILS
            POSITION_START
            POSITION_STOP
        End Enum
        Const arraySeparationChar As Char = "|"c

        Private Shared _currentUser As Users

        Private Shared ReadOnly Property currentUser As Users
            Get
                ' Fetched on first access and then cached for the life of the process. If the
                ' lookup returns Nothing, it is tried again on the next access.
                If IsNothing(_currentUser) Then _currentUser = ACLManager.getCurrentUser(Configs.BrisaTecConfig.RootNameSpace)
                Return _currentUser
            End Get
        End Property

        ''' <summary>
        ''' Builds a mail item through Outlook COM interop and shows it for editing rather than
        ''' sending it. With no subject passed, the subject comes from printRel's eMailSubject with
        ''' the ID placeholder replaced by the object's ID. That needs a non-null printRel and an ID
        ''' with a value; otherwise the subject stays empty. Returns True once the window is shown,
        ''' and False when any interop step throws, for example if Outlook cannot be started.
        ''' </summary>
        Public Shared Function CreateMail(attachmentPath As String, printRel As Object, objectToPrint As BaseClassData, Optional ByVal subject As String = "", Optional ByVal mailTo As String = "", Optional ByVal content As String = "", Optional ByVal addSignature As Boolean = True, Optional ByVal sendUnattendedSMTPMail As Boolean = False) As Boolean
            Try
                If String.IsNullOrEmpty(subject) AndAlso Not IsNothing(objectToPrint) Then
                    If objectToPrint.ID.HasValue AndAlso Not IsNothing(printRel) Then
                        ' printRel is typed Object, so eMailSubject is resolved by late binding at
                        ' run time. A missing member throws and ends up in the catch below.
                        subject = printRel.eMailSubject.Replace(TemplatePlaceHolder.ID, objectToPrint.ID)
                    End If
                End If
                Dim tmp As Users
                tmp = ACLManager.getCurrentUser(Configs.BrisaTecConfig.RootNameSpace)
                Dim defaultSendername As String = Nothing
                Dim msg As Outlook.MailItem = CType((New Outlook.Application()).CreateItem(Outlook.OlItemType.olMailItem), Outlook.MailItem)
                ' The recipient is only filled when the new item has none yet and a mailTo value
                ' was passed.
                If String.IsNullOrEmpty(msg.To) AndAlso Not String.IsNullOrEmpty(mailTo) Then
                    msg.To = mailTo
                End If
                msg.BCC = defaultSendername
                msg.Subject = subject
                ' The content goes into the HTML body, so callers pass HTML; plain-text line
                ' breaks would collapse when rendered.
                msg.HTMLBody = content
                ' A missing or empty attachment path is skipped silently and the mail is still
                ' shown.
                If Not String.IsNullOrEmpty(attachmentPath) AndAlso My.Computer.FileSystem.FileExists(attachmentPath) Then
                    msg.Attachments.Add(attachmentPath)
                End If
                ' Calling Display without an argument opens the editor window without blocking, so
                ' the user decides whether to send.
                CType(msg, Outlook._MailItem).Display()
                LogManager.logInfo("Outlook Mail wurde erstellt.")
                LogManager.logDebug(attachmentPath & " wurde per Mail versandt.")
                Return True
            Catch ex As Exception
                LogManager.logError(ex, "eMail was not created successfully. ", True, False)
            End Try
            Return False
        End Function

    End Class

    Public NotInheritable Class ExpanderHelper

        'Adapt header of expander with a Tag to info about elements contained in the expander
        Public Shared Sub adaptHeader(ByVal exp As Controls.Expander)
            ' Only string headers are adapted, because the original text is kept in Tag and the
            ' count is appended as text.
            If Not IsNothing(exp) AndAlso Not IsNothing(exp.Header) AndAlso TypeOf exp.Header Is String Then
                Try
                    ' A collapsed expander shows its item count in the header; expanding it
                    ' restores the plain text from Tag in the ElseIf branch.
                    If Not exp.IsExpanded Then
                        ' Stays Nothing when the content type is not recognised, and the header is
                        ' then left untouched.
                        Dim amount_content As Integer? = Nothing
                        If Not IsNothing(exp.Content) Then
                            If TypeOf exp.Content Is DataGrid Then
                                amount_content = CType(exp.Content, DataGrid).Items.Count
                            ElseIf TypeOf exp.Content Is ScrollViewer Then
                                Dim sv As ScrollViewer = CType(exp.Content, ScrollViewer)
                                If TypeOf sv.Content Is DataGrid Then
                                    amount_content = CType(sv.Content, DataGrid).Items.Count
                                ElseIf GetType(Panel).IsAssignableFrom(sv.Content.GetType) Then
                                    ' A panel holding a single Label is taken to be an
                                    ' empty-content notice, so the count shown is 0 rather than 1.
                                    If CType(sv.Content, Panel).Children.Count = 1 AndAlso TypeOf CType(sv.Content, Panel).Children(0) Is Label Then
                                        LogManager.logDebug("ExpanderHelper: Expander contains only one element that is assumed to be empty content info, not setting '(1)' in header.")
                                        amount_content = 0
                                    Else
                                        amount_content = CType(sv.Content, Panel).Children.Count
                                    End If
                                End If
                            End If
                        End If
                        If amount_content.HasValue Then
                            ' The original header is saved in Tag only on the first adaptation,
                            ' and later calls build on it. For example, "Orders" becomes "Orders
                            ' (3)" and then "Orders (5)", never "Orders (3) (5)".
                            If String.IsNullOrEmpty(CStr(exp.Tag)) Then
                                exp.Tag = exp.Header
                            End If
                            exp.Header = exp.Tag & " (" & amount_content & ")"
                        End If
                    ElseIf Not String.IsNullOrEmpty(CStr(exp.Tag)) Then
                        exp.Header = exp.Tag
                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "Failed to adapt exp header to content")
                End Try
            End If
        End Sub

    End Class

    Public NotInheritable Class PasswordHelper

        'Systemwide Encryption Key to encrypt/decrypt configuration values
        Private CONST SYSTEMWIDE_ENCRYPTION_KEY As String = "<SYSTEMWIDE_ENCRYPTION_KEY>"

        ''' <summary>
        ''' Decrypts a Base64 value with an AES key derived from this computer's GUID, so it can
        ''' only be read back on the same machine. A value that is not Base64 is treated as a legacy
        ''' plain-text password and returned as is. Nothing or empty input returns "".
        ''' </summary>
        Public Shared Function decryptLocalPassword(ByVal encryptedPassword As Object) As String
            If Not String.IsNullOrEmpty(encryptedPassword) Then
                If RBLicense.Serialisation.IsBase64String(encryptedPassword) Then
                    Return RBLicense.AESEncryption.decryptString(Convert.FromBase64String(encryptedPassword), RBLicense.AESEncryption.GenerateKeys(DBs.DataBaseManager.compinfo.computerGUID))
                Else
                    'Non-encrypted password as saved before AES password functionality
                    Dim result As String = CStr(encryptedPassword)
                    encryptedPassword = Convert.ToBase64String(RBLicense.AESEncryption.encryptString(result, RBLicense.AESEncryption.GenerateKeys(DBs.DataBaseManager.compinfo.computerGUID)))
                    Return result
                End If
            Else
                Return ""
            End If

        End Function

        ''' <summary>
        ''' Inverse of decryptLocalPassword: encrypts with the computer-GUID key and Base64-encodes
        ''' the bytes. Empty input returns "", which decryption also maps back to "".
        ''' </summary>
        Public Shared Function encrytLocalPassword(ByVal clearPassword As String) As String
            If Not String.IsNullOrEmpty(clearPassword) Then
                Return Convert.ToBase64String(RBLicense.AESEncryption.encryptString(clearPassword, RBLicense.AESEncryption.GenerateKeys(DBs.DataBaseManager.compinfo.computerGUID)))
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Works like decryptLocalPassword but uses the class-wide constant key instead of the
        ''' machine GUID, so values written on one computer can be read on another.
        ''' </summary>
        Public Shared Function decryptSystemwidePassword(ByVal encryptedPassword As Object) As String
            If Not String.IsNullOrEmpty(encryptedPassword) Then
                If RBLicense.Serialisation.IsBase64String(encryptedPassword) Then
                    Return RBLicense.AESEncryption.decryptString(Convert.FromBase64String(encryptedPassword), RBLicense.AESEncryption.GenerateKeys(SYSTEMWIDE_ENCRYPTION_KEY))
                Else
                    'Non-encrypted password as saved before AES password functionality
                    Dim result As String = CStr(encryptedPassword)
                    encryptedPassword = Convert.ToBase64String(RBLicense.AESEncryption.encryptString(result, RBLicense.AESEncryption.GenerateKeys(SYSTEMWIDE_ENCRYPTION_KEY)))
                    Return result
                End If
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Inverse of decryptSystemwidePassword with the same constant key; empty input returns "".
        ''' </summary>
        Public Shared Function encrytSystemwidePassword(ByVal clearPassword As String) As String
            If Not String.IsNullOrEmpty(clearPassword) Then
                Return Convert.ToBase64String(RBLicense.AESEncryption.encryptString(clearPassword, RBLicense.AESEncryption.GenerateKeys(SYSTEMWIDE_ENCRYPTION_KEY)))
            Else
                Return ""
            End If
        End Function

    End Class

    Public NotInheritable Class StringHelper

        ''' <summary>
        ''' Colon plus non-breaking-space entity inserted after bold labels in HTML tables.
        ''' </summary>
        Const COLON_HTML As String = ":&nbsp;"

        ''' <summary>
        ''' Every key is a single non-ASCII character, and no key appears inside any entity text.
        ''' That means the order of replacement cannot change the result.
        ''' </summary>
        Private Shared specialSignsToHTML As New Dictionary(Of String, String) From {
            {"Ä", "&Auml;"},
            {"ä", "&auml;"},
            {"Ö", "&Ouml;"},
            {"ö", "&ouml;"},
            {"Ü", "&Uuml;"},
            {"ü", "&uuml;"},
            {"ß", "&szlig;"},
            {"©", "&copy;"},
            {"™", "&trade;"},
            {"®", "&reg;"},
            {"°", "&deg;"},
            {"¹", "&sup1;"},
            {"²", "&sup2;"},
            {"³", "&sup3;"},
            {"Ø", "&Oslash;"},
            {"ø", "&oslash;"},
            {"±", "&plusmn;"},
            {"è", "&egrave;"},
            {"é", "&eacute;"},
            {"ê", "&ecirc;"},
            {"´", "&acute;"}
        }
        ''' <summary>
        ''' Private constructor so the class is used only through its shared members.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Swaps every mapped character for its named entity; "Größe" becomes
        ''' "Gr&amp;ouml;&amp;szlig;e". Nothing or empty input returns "" rather than Nothing.
        ''' </summary>
        Public Shared Function convertSpecialSignsToHTML(ByVal text As String) As String
            For Each searchChar In specialSignsToHTML.Keys
                text = If(Not String.IsNullOrEmpty(text), text.Replace(searchChar, specialSignsToHTML.Item(searchChar)), "")
            Next
            Return text
        End Function

        ''' <summary>
        ''' Every closing strong tag becomes upper case with ":&amp;nbsp;" in front of it, and then
        ''' duplicates are merged. "&lt;strong&gt;Name&lt;/strong&gt;" becomes
        ''' "&lt;strong&gt;Name:&amp;nbsp;&lt;/STRONG&gt;", and "&lt;strong&gt;Name:&lt;/strong&gt;"
        ''' first becomes "Name::&amp;nbsp;" and then "Name:&amp;nbsp;".
        ''' </summary>
        Public Shared Function addColonsToHTMLColumns(ByVal text As String) As String
            'Add Colon behind each column of first table if column has no colon
            Dim result As String = text.Replace("</strong>", "</STRONG>").Replace("</STRONG>", ":&nbsp;</STRONG>")
            'Replace doublecolons with single colon
            result = result.Replace("::", ":").Replace(COLON_HTML & COLON_HTML, COLON_HTML)

            'Handle empty stronground tags as arrow table opener
            If result.Contains("</STRONG>") Then
                result = result.Replace("<strong>" & COLON_HTML & "</strong>", "<strong></strong>").Replace("<STRONG>" & COLON_HTML & "</STRONG>", "<STRONG></STRONG>")
            End If
            Return result
        End Function

        ''' <summary>
        ''' Normalises a value for comparison by trimming and lower-casing it. Nothing and "" both
        ''' return Nothing, so they compare alike.
        ''' </summary>
        Public Shared Function Sanitize(value As String) As String
            If String.IsNullOrEmpty(value) Then Return Nothing
            Return value.Trim.ToLower
        End Function

        ''' <summary>
        ''' Every character that is invalid in a file name, including the path separators, becomes
        ''' "_". On Windows, "a/b:c" turns into "a_b_c", and the result never contains folder parts.
        ''' </summary>
        Public Shared Function SanitizeFileName(pFileName As String) As String
            Dim InvalidChars As Char() = Path.GetInvalidFileNameChars()
            ' The per-character replacement runs only when at least one invalid character is
            ' present.
            If pFileName.IndexOfAny(InvalidChars) >= 0 Then
                pFileName = InvalidChars.Aggregate(pFileName, Function(current, invalidChar) current.Replace(invalidChar, Convert.ToChar("_")))
            End If
            Return pFileName
        End Function

        ''' <summary>
        ''' Removes single and double quotes entirely instead of escaping them, so "O'Brien" becomes
        ''' "OBrien"; Quote below doubles quotes instead.
        ''' </summary>
        Public Shared Function SanitizeForSQL(value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return value
            Else
                Return value.Replace("'", "").Replace("""", "")
            End If
        End Function

        ''' <summary>
        ''' Replaces ', &lt;, &gt; and / with replaceChar and then optionally cuts the result to
        ''' maxLength characters. "a&lt;b&gt;" becomes "a b ", or "a " with maxLength 2. A maxLength
        ''' of Nothing, zero or a negative number leaves the length unchanged.
        ''' </summary>
        Public Shared Function sanitizeForXML(value As String, Optional ByVal replaceChar As String = " ", Optional ByVal maxLength As Integer? = Nothing) As String
            If String.IsNullOrEmpty(value) Then
                Return value
            Else
                Dim result As String = value.Replace("'", replaceChar).Replace("<", replaceChar).Replace(">", replaceChar).Replace("/", replaceChar)
                'Length check
                If maxLength.HasValue AndAlso maxLength > 0 Then
                    ' Left returns the whole string when it is already shorter than maxLength.
                    Return Left(result, maxLength)
                Else
                    Return result
                End If
            End If
        End Function

        ''' <summary>
        ''' Tolerant equality for values coming from the UI or a database. Strings are compared
        ''' after pureString with all spaces removed, integers treat a missing side as 0, and dates
        ''' count as equal within about a minute. Any other type pair is logged and returns False.
        ''' </summary>
        Public Shared Function compareObjectsEqual(nullableObj1 As Object, nullableObj2 As Object) As Boolean
            If ((IsNothing(nullableObj1) AndAlso IsNothing(nullableObj2)) _
                    OrElse
                       (IsDBNull(nullableObj1) AndAlso IsDBNull(nullableObj2))) Then
                Return True

            ElseIf TypeOf nullableObj1 Is String OrElse TypeOf nullableObj2 Is String Then
                ' A side that is not a string, Nothing or DBNull included, counts as "". So ""
                ' equals Nothing, and " a b" equals "ab" because spaces are stripped before
                ' comparing.
                Dim str1 As String = If(Not IsNothing(nullableObj1) AndAlso Not IsDBNull(nullableObj1) AndAlso TypeOf nullableObj1 Is String, CType(nullableObj1, String), "")
                Dim str2 As String = If(Not IsNothing(nullableObj2) AndAlso Not IsDBNull(nullableObj2) AndAlso TypeOf nullableObj2 Is String, CType(nullableObj2, String), "")
                If Not String.IsNullOrEmpty(str1) OrElse Not String.IsNullOrEmpty(str2) Then
                    Dim pure_str1 As String = pureString(str1, True)
                    Dim pure_str2 As String = pureString(str2, True)
                    Return pure_str1.Equals(pure_str2)
                ElseIf Not String.IsNullOrEmpty(str1) OrElse Not String.IsNullOrEmpty(str2) Then
                    'Strings not empty but 0 returned, but already handled
                    Return False
                End If
                ' Reached when both sides come out as empty strings.
                Return True
            ElseIf TypeOf nullableObj1 Is Int32 OrElse TypeOf nullableObj2 Is Int32 Then
                'empty strings converted to 0 for int comparison
                If IsNothing(nullableObj1) OrElse IsDBNull(nullableObj1) Then nullableObj1 = 0
                If IsNothing(nullableObj2) OrElse IsDBNull(nullableObj2) Then nullableObj2 = 0
                ' The other side is converted with CType, so any value VB can turn into Integer is
                ' compared after that conversion.
                Dim int1 As Integer = CType(nullableObj1, Integer)
                Dim int2 As Integer = CType(nullableObj2, Integer)
                Return int1 = int2
            ElseIf TypeOf nullableObj1 Is DateTime OrElse TypeOf nullableObj2 Is DateTime Then
                Dim date1 As DateTime = If(Not IsNothing(nullableObj1) AndAlso Not IsDBNull(nullableObj1) AndAlso TypeOf nullableObj1 Is DateTime, CType(nullableObj1, DateTime), Nothing)
                Dim date2 As DateTime = If(Not IsNothing(nullableObj2) AndAlso Not IsDBNull(nullableObj2) AndAlso TypeOf nullableObj2 Is DateTime, CType(nullableObj2, DateTime), Nothing)
                ' A missing date becomes DateTime's default value. Two times 30 seconds apart
                ' count as equal, while times 3 minutes apart do not.
                If Not IsNothing(date1) AndAlso Math.Abs(DateDiff(DateInterval.Minute, date1, date2)) <= 1 Then
                    'If not more than 1 minute difference in time: return true
                    Return True
                Else
                    Return False
                End If
            Else
                ' Type pairs not handled above are logged and fall through to False.
                LogManager.logError(Nothing, "Compare functions for objects of " & nullableObj1 & " not implemented.")
            End If
            Return False
        End Function

        ''' <summary>
        ''' Line feeds, carriage returns and tabs become spaces, trailing spaces are trimmed, and
        ''' doubled spaces are halved once. "a" &amp; vbCrLf &amp; "b" first becomes "a" &amp; vbCr
        ''' &amp; " b" and then "a  b", which the next step reduces to "a b". Leading spaces stay.
        ''' With removeWhiteSpace every space is also removed.
        ''' </summary>
        Public Shared Function pureString(str As String, Optional ByVal removeWhiteSpace As Boolean = False) As String
            If Not String.IsNullOrEmpty(str) Then
                str = str.TrimEnd(" "c).Replace(vbLf, " ").Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbTab, " ").TrimEnd(" "c)
                ' A single pass only halves runs of spaces, so three spaces become two, not one.
                str = str.Replace("  ", " ")
                If removeWhiteSpace Then str = str.TrimEnd(" "c).Replace(vbLf, "").Replace(vbCrLf, "").Replace(vbCr, "").Replace(" ", "").TrimEnd(" "c)
            End If
            Return str
        End Function

        Public Shared Function Quote(value As String)
            ' Doubles single quotes for use inside a SQL string literal, so "O'Brien" becomes
            ' "O''Brien".
            Return value.Replace("'", "''")
        End Function

        Public Shared Function isNumericInteger(value As String) As Boolean
            ' IsNumeric alone also accepts decimals, so any dot or comma is rejected too: "12" and
            ' "-3" pass, while "1.5" and "1,000" fail.
            If Not String.IsNullOrEmpty(value) AndAlso IsNumeric(value) AndAlso Not value.Contains(".") AndAlso Not value.Contains(",") Then
                Return True
            End If
            Return False
        End Function

        Public Shared Function JoinAndTruncate(ByVal values As List(Of String), ByVal length As Integer, Optional ByVal trailingChars As String = "..") As String
            ' Joins with "," before truncating, so ["ab","cd"] with length 3 gives "ab,..".
            Return Truncate(String.Join(",", values), length, trailingChars)
        End Function

        ''' <summary>
        ''' Splits on commas without trimming and keeps empty entries, so "1,,2" gives "1", "" and
        ''' "2". Nothing or "" gives an empty list, and the ByRef argument is not changed.
        ''' </summary>
        Public Shared Function getListFromString(ByRef commaSepString As String) As List(Of String)
            If Not String.IsNullOrEmpty(commaSepString) Then
                Dim list() As String = commaSepString.Split(","c)
                If Not IsNothing(list) Then
                    Return list.ToList
                End If
            End If
            Return New List(Of String)
        End Function

        Public Shared Function getIntegerListFromString(ByRef commaSepString As String) As List(Of Integer)
            Try
                Dim list As List(Of String) = getListFromString(commaSepString)
                If Not IsNothing(list) AndAlso list.Count > 0 Then
                    ' Entries that IsNumeric rejects are dropped, and Integer.Parse allows
                    ' surrounding spaces, so "1, 2,x" gives 1 and 2. An entry like "1.5" passes
                    ' IsNumeric but fails Parse, and the resulting exception makes the whole call
                    ' return an empty list.
                    Return list.FindAll(Function(x) Not String.IsNullOrEmpty(x) AndAlso IsNumeric(x)).ToList.Select(Function(x) Integer.Parse(x)).ToList
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Failed to read Integer List from comma separated string in getIntegerListFromString from comma separated string '" & commaSepString & "'")
            End Try
            Return New List(Of Integer)
        End Function

        ''' <summary>
        ''' Cuts to the first length characters and appends trailingChars: "abcdef" with length 3
        ''' gives "abc..", while a length greater than the text returns it unchanged.
        ''' </summary>
        Public Shared Function Truncate(value As String, length As Integer, Optional ByVal trailingChars As String = "..") As String
            If length > value.Length Then Return value
            Return value.Substring(0, length) & trailingChars
        End Function

        ''' <summary>
        ''' Splits "a:1;b:2" into a → "1" and b → "2". Each pair is split at the first
        ''' keyValSeparator, so "url:x:y" gives key "url" and value "x:y". Pieces without the
        ''' separator are skipped, and any exception is logged and returns whatever was collected.
        ''' </summary>
        Public Shared Function getDictionaryFromString(value As String, Optional ByVal parameterSeparator As String = ";", Optional ByVal keyValSeparator As String = ":") As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            Try
                If value.Contains(parameterSeparator) Then
                    ' CChar keeps only the first character of parameterSeparator, so a
                    ' multi-character separator splits on its first character alone.
                    Dim keyValuePairs() As String = value.Split(CChar(parameterSeparator))
                    For Each kvp In keyValuePairs
                        If kvp.Contains(keyValSeparator) Then
                            Dim key As String = kvp.Substring(0, kvp.IndexOf(keyValSeparator))
                            Dim val As String = kvp.Substring(kvp.IndexOf(keyValSeparator) + 1, kvp.Length - kvp.IndexOf(keyValSeparator) - 1)
                            ' The first occurrence of a duplicate key wins and later ones are
                            ' ignored.
                            If Not result.ContainsKey(key) Then result.Add(key, val)
                        End If
                    Next
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Error in Stringhelper.getDictionaryFromString for value: " & value)
            End Try
            Return result
        End Function

        Public Shared Function getStringFromDictionary(dict As Dictionary(Of String, String), Optional ByVal parameterSeparator As String = ";", Optional ByVal keyValSeparator As String = ":") As String
            Dim result As String = ""
            Try
                ' Inverse of getDictionaryFromString: "a"→"1" and "b"→"2" become "a:1;b:2". Values
                ' with colons round-trip because keys are split at the first colon, but separators
                ' are not escaped, so a ";" inside a value would not.
                result = String.Join(parameterSeparator, dict.Select(Function(kvp) String.Format("{0}" & keyValSeparator & "{1}", kvp.Key, kvp.Value)).ToArray)
            Catch ex As Exception
                LogManager.logError(ex, "Error in Stringhelper.getDictionaryFromString for value: " & dict.ToString)
            End Try
            Return result
        End Function

    End Class

    Public NotInheritable Class MathHelper

        ''' <summary>
        ''' Round digit in a rounding step up to infinity
        ''' </summary>
        Public Shared Function roundUp(ByVal d As Double, ByVal digits As Integer) As Double
            ' Rounds half away from zero first and adds one step only when that went below d, so
            ' the result never goes below d. roundUp(2.341, 2) gives 2.34 + 0.01 = 2.35,
            ' roundUp(2.2, 0) gives 3, and roundUp(-2.6, 0) gives -2, which is toward positive
            ' infinity.
            Dim rounded_d As Double = Math.Round(d, digits, MidpointRounding.AwayFromZero)
            If rounded_d < d Then
                Dim step_val As Double
                If digits > 0 Then
                    ' One unit in the last kept digit, for example 0.01 for two digits.
                    step_val = 1 / Math.Pow(10.0, digits)
                Else
                    step_val = 1
                End If
                Return rounded_d + step_val
            Else
                Return rounded_d
            End If
        End Function

    End Class

    'Helper mehods to generate urls
    Public NotInheritable Class URLHelper

        ''' <summary>
        ''' Builds a carrier tracking link by appending the tracking number as is, without URL
        ''' encoding. The first carrier is matched by a case-insensitive substring test, so any name
        ''' containing it matches. The other two need the whole name, ignoring case. An unknown
        ''' carrier returns "".
        ''' </summary>
        Public Shared Function getTrackingURL(trackingNo As String, Optional ByVal carrier As String = "DHL") As String
            If carrier.ToLower.Contains("gls") Then
                Return "https://gls-group.eu/DE/de/paketverfolgung?match=" & trackingNo
            ElseIf carrier.ToLower = "trans-o-flex" Then
                Return "http://track.tof.de/trace/tracking.cgi?barcode=" & trackingNo
            ElseIf carrier.ToLower = "dhl" Then
                Return "https://www.dhl.de/de/privatkunden/pakete-empfangen/verfolgen.html?piececode=" & trackingNo
            Else
                Return ""
            End If
        End Function

    End Class

    Public NotInheritable Class FilesystemHelper

        ''' <summary>
        ''' Returns True when the folder exists or could be created. It returns False for a blank
        ''' path, for a path on a host already listed as unreachable, and for any failure. After a
        ''' failure the host is pinged and added to the shared list if it does not answer, so later
        ''' calls skip it without waiting on network timeouts.
        ''' </summary>
        Public Shared Function checkFolderExists(ByVal folderPath As String) As Boolean
            If Not String.IsNullOrWhiteSpace(folderPath) Then
                Dim remoteHost As String = ""
                Try
                    'Check if folderpath on (slow/offline) network device
                    If folderPath.Contains("\") Then
                        ' For "\\server\share\dir", searching from index 2 finds the backslash
                        ' after the server name, which gives "\\server"; removing "\\" leaves
                        ' "server".
                        remoteHost = folderPath.Substring(0, folderPath.IndexOf("\", 2)).Replace("\\", "")
                        If unreachableHosts.Contains(remoteHost) Then
                            LogManager.logDebug("checkFolderExists for folderPath " & folderPath & ": Host in List of notReachableHosts")
                            Return False
                        End If
                    End If

                    ' My.Computer.FileSystem.CreateDirectory also creates any missing parent
                    ' folders, so callers get True even for a path that did not exist before.
                    If Not My.Computer.FileSystem.DirectoryExists(folderPath) Then
                        My.Computer.FileSystem.CreateDirectory(folderPath)
                        LogManager.logDebug("Created path to folder: " & folderPath)
                    End If
                    Return True
                Catch ex As Exception
                    Try
                        LogManager.logError(ex, "Error when checking/creating folder " & folderPath, True, False)
                        ' The ping runs only after a failure and only for a host not already
                        ' listed. A ping that throws, for example on a name that cannot be
                        ' resolved, lands in the inner catch, and the host is then not listed.
                        If Not String.IsNullOrEmpty(remoteHost) AndAlso Not unreachableHosts.Contains(remoteHost) AndAlso (New Ping().Send(remoteHost).Status) <> IPStatus.Success Then
                            unreachableHosts.Add(remoteHost)
                            LogManager.logDebug("Angegebener Remotecomputer " & remoteHost & " existiert nicht.")
                        End If
                    Catch ex1 As Exception
                        LogManager.logDebug("error when checking host: " & ex1.Message)
                    End Try
                End Try
            End If
            Return False
        End Function

        ''' <summary>
        ''' Tries to open the file for reading with FileShare.None; an IOException means another
        ''' handle holds it. A missing file counts as not locked, and other exceptions, such as an
        ''' access denial, go up to the caller.
        ''' </summary>
        Public Shared Function IsFileLocked(ByVal filePath As String) As Boolean
            Dim fi As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(filePath)
            Dim stream As IO.FileStream = Nothing
            Try
                If fi.Exists Then
                    stream = fi.Open(FileMode.Open, FileAccess.Read, FileShare.None)
                End If
            Catch ioex As IO.IOException
                Return True
            Finally
                ' The probe stream is closed in Finally so that the check itself does not leave
                ' the file locked.
                If stream IsNot Nothing Then stream.Close()
            End Try
            Return False
        End Function

    End Class

    Public Class CSVHelper

        'Export Datagrid content to CSV file
        Public Shared Function exportDataToCSV(ByVal datagridOverview As DataGrid, ByVal fiName As String, Optional ByVal targetFolder As String = Nothing) As Boolean
            Dim csv As New List(Of String)
            ' Row count above which the user is asked whether to cap the export.
            Dim maxDirectExport As Integer = 5000
            ' The ".csv" test ignores case, so "Data.CSV" is left as it is.
            If Not fiName.ToLower.EndsWith(".csv") Then fiName &= ".csv"
            'Skip if no items in datagrid
            If datagridOverview.Items.Count = 0 Then
                LogManager.logInfo("Keine Datensätze vorhanden.")
                Return False
            End If
            'More than 5000 entries: ask user if limit should be set.
            If datagridOverview.Items.Count > maxDirectExport Then
                ' Yes keeps the cap, No raises it above the row count so every row is written, and
                ' Cancel stops before anything is written.
                Select Case MessageBox.Show("Es sind mehr als " & maxDirectExport & " Datensätze vorhanden. Möchten Sie die zu exportierende Datenmenge auf " & maxDirectExport & " beschränken?. " & Environment.NewLine _
                                            & "Klicken Sie auf Ja, um die Beschränkung zu aktivieren." & Environment.NewLine _
                                            & "Klicken Sie auf Nein, um alle " & datagridOverview.Items.Count & " Datensätze zu exportieren." & Environment.NewLine _
                                            & "Oder auf Abbrechen, um nichts zu exportieren.",
                                            "Beschränkung aktivieren?",
                                            MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                    Case MessageBoxResult.Yes
                        MessageBox.Show("Es werden " & If(datagridOverview.Items.Count < maxDirectExport, datagridOverview.Items.Count, maxDirectExport) & " Datensätze geschrieben, dies kann je nach Datenmenge bis zu mehreren Minuten dauern." & Environment.NewLine &
                                                        "Bitte nicht auf die Programmoberfläche klicken während das Programm nicht reagiert.", "Datensätze als CSV exportieren", MessageBoxButton.OK)
                    Case MessageBoxResult.No
                        maxDirectExport = datagridOverview.Items.Count + 1  'Avoid abort at end of loop
                        MessageBox.Show("Es werden " & If(datagridOverview.Items.Count < maxDirectExport, datagridOverview.Items.Count, maxDirectExport) & " Datensätze geschrieben, dies kann je nach Datenmenge bis zu mehreren Minuten dauern." & Environment.NewLine &
                                                        "Bitte nicht auf die Programmoberfläche klicken während das Programm nicht reagiert.", "Datensätze als CSV exportieren", MessageBoxButton.OK)

                        'set grid enabled to false to manually repaint grid
                    Case MessageBoxResult.Cancel
                        Return False
                End Select
            End If

            Try
                ' The grid is disabled during export because the loop drives its selection, and
                ' clicks would disturb that. Finally turns it back on in every case.
                datagridOverview.IsEnabled = False
                ' Template columns such as buttons are left out of the header, and the "Fav."
                ' column is removed by its text, matching the cells skipped in the row loop.
                Dim columnHeadersAsString As String = String.Join(";", datagridOverview.Columns.ToList().FindAll(Function(x) Not x.GetType = GetType(DataGridTemplateColumn)).ToList.Select(Function(x) x.Header))
                columnHeadersAsString = columnHeadersAsString.Replace("Fav.;", "")
                csv.Add(columnHeadersAsString)
                If datagridOverview.Items.Count > 1 Then
                    datagridOverview.SelectedIndex = 1
                End If
                datagridOverview.ScrollIntoView(datagridOverview.SelectedItem)

                ' Each row is selected and scrolled into view so that its cells are generated
                ' despite row virtualization. GetCellContent returns Nothing for rows that have
                ' not been realized, and the values are read from SelectedCells.
                For rowIndex = 0 To datagridOverview.Items.Count - 1

                    If rowIndex > maxDirectExport Then Exit For

                    datagridOverview.SelectedIndex = rowIndex
                    datagridOverview.ScrollIntoView(datagridOverview.SelectedItem)

                    Dim cellValues As New List(Of String)

                    For Each cellInfo As DataGridCellInfo In datagridOverview.SelectedCells

                        Dim cellContent As String = ""
                        If cellInfo.Column.Header = "Fav." Then Continue For
                        If Not IsNothing(cellInfo) Then
                            Try
                                Dim cellContentTmP As Object = cellInfo.Column.GetCellContent(cellInfo.Item)
                                If Not IsNothing(cellContentTmP) Then
                                    Dim type As Type = cellContentTmP.GetType
                                    ' Text columns give a TextBlock and checkbox columns are
                                    ' written as 1 or 0. Any other element type is logged and
                                    ' leaves an empty field. Template content (ContentPresenter)
                                    ' is skipped entirely, as in the header.
                                    If type = GetType(TextBlock) Then
                                        cellContent = CType(cellContentTmP, TextBlock).Text
                                    ElseIf type = GetType(CheckBox) Then
                                        cellContent = If(CType(cellContentTmP, CheckBox).IsChecked.GetValueOrDefault(), "1", "0")
                                    ElseIf type = GetType(ContentPresenter) Then
                                        'Button in Datagrid does not export any content
                                        Continue For
                                    Else
                                        LogManager.logDebug("Cellcontent for column " & cellInfo.Column.Header & " type is " & cellContentTmP.GetType.ToString & " and cannot be added to csv")
                                    End If
                                End If
                                If Not String.IsNullOrEmpty(cellContent) Then
                                    ' ";" is the field separator, so semicolons inside a value
                                    ' become commas; values are never quoted.
                                    If cellContent.Contains(";") Then cellContent = cellContent.Replace(";", ",")
                                    ' A leading "+" gets an apostrophe in front so spreadsheets
                                    ' keep it as text, so "+1234" becomes "'+1234".
                                    If cellContent.StartsWith("+") Then cellContent = "'" & cellContent
                                    If cellContent.Contains(vbLf) OrElse cellContent.Contains(vbCr) Then
                                        ' CRLF is replaced before lone CR and LF so a Windows line
                                        ' break turns into one " / " rather than two, which keeps
                                        ' each record on one line.
                                        cellContent = cellContent.Replace(vbCrLf, " / ").Replace(vbCr, " / ").Replace(vbLf, " / ")
                                    End If
                                End If
                            Catch ex As Exception
                                LogManager.logDebug("Exception during export to CSV:" & ex.Message)
                            End Try
                            ' Added even when empty or after an error so the fields stay lined up
                            ' with the header columns.
                            cellValues.Add(cellContent)
                        End If
                    Next
                    csv.Add(String.Join(";", cellValues))
                Next

                ' Without a target folder, or when the given one does not exist, the file goes to
                ' the user's desktop.
                If String.IsNullOrEmpty(targetFolder) Then
                    'Try writing to desktop if no local path is supplied
                    targetFolder = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                ElseIf Not My.Computer.FileSystem.DirectoryExists(targetFolder) Then
                    LogManager.logError(Nothing, "Pfad nicht vorhanden, verwende Desktop stattdessen: " & targetFolder)
                    targetFolder = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                End If
                If Not targetFolder.EndsWith("\") Then targetFolder &= "\"
                Dim target_path As String = targetFolder & fiName
                If String.IsNullOrEmpty(targetFolder) Then Throw New Exception("Desktop-Dateipfad nicht gesetzt.")

                LogManager.logDebug("trying writing to file " & target_path)
                If My.Computer.FileSystem.FileExists(target_path) Then
                    ' An existing file is deleted only after the user confirms; Cancel returns
                    ' False without writing.
                    If MessageBox.Show("Datei existiert bereits, überschreiben?", "Datei existiert bereits", MessageBoxButton.OKCancel) = MessageBoxResult.OK Then
                        My.Computer.FileSystem.DeleteFile(target_path)
                    Else
                        Return False
                    End If
                End If
                Dim apppend As Boolean = False
                ' Append is False, so the file is written fresh. Encoding.UTF8 writes a byte-order
                ' mark, which lets spreadsheet programs detect UTF-8 and show umlauts correctly.
                Dim writer As IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(target_path, apppend, System.Text.Encoding.UTF8)
                writer.Write(String.Join(System.Environment.NewLine, csv))
                writer.Close()

                ' One is subtracted for the header line.
                LogManager.logDebug("Written " & csv.Count - 1 & " lines  to file " & target_path)
                If MessageBox.Show("Es wurden " & datagridOverview.Items.Count & "(max." & maxDirectExport & ") erstellt:  " & Environment.NewLine & target_path & Environment.NewLine & "Jetzt öffnen?", "Datei erstellt", MessageBoxButton.OKCancel) = MessageBoxResult.OK Then
                    'Start file in microsoft excel
                    Dim myProcess As New ProcessStartInfo() With {.FileName = target_path, .UseShellExecute = True, .Arguments = "/SILENT"}
                    ' UseShellExecute opens the file with whatever program is registered for .csv
                    ' files.
                    System.Diagnostics.Process.Start(myProcess)
                End If
                Return True
            Catch ex As Exception
                LogManager.logError(ex, " Datensätze in Datei " & fiName & " speichern fehlgeschlagen.")
            Finally
                datagridOverview.IsEnabled = True
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Builds comma-separated text with a header row from the column names. Values go through
        ''' Delimit, and the column named ignoreColumnName is left out, matching case-insensitively.
        ''' This uses "," while exportDataToCSV uses ";".
        ''' </summary>
        Public Shared Function ConvertTableToCsv(table As DataTable, ignoreColumnName As String) As String
            Dim builder = New System.Text.StringBuilder()

            For i = 0 To table.Columns.Count - 1
                Dim column = table.Columns(i)
                If String.Compare(ignoreColumnName, column.ColumnName, StringComparison.InvariantCultureIgnoreCase) = 0 Then Continue For
                builder.Append(column.ColumnName)
                If i < table.Columns.Count - 1 Then
                    builder.Append(",")
                End If
            Next
            builder.AppendLine()

            For i = 0 To table.Rows.Count - 1
                Dim row = table.Rows(i)
                For j = 0 To table.Columns.Count - 1
                    Dim column = table.Columns(j)
                    If String.Compare(ignoreColumnName, column.ColumnName, StringComparison.InvariantCultureIgnoreCase) = 0 Then Continue For

                    builder.Append(Delimit(GetValue(row, column.ColumnName)))
                    If j < table.Columns.Count - 1 Then
                        builder.Append(",")
                    End If
                Next
                builder.AppendLine()
            Next
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Double quotes become single quotes, and a value that then contains a comma is wrapped in
        ''' double quotes. So say "hi", bye becomes "say 'hi', bye" with outer quotes, and Nothing
        ''' or "" becomes "".
        ''' </summary>
        Private Shared Function Delimit(value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return String.Empty
            End If

            If value.Contains("""") Then
                value = value.Replace("""", "'")
            End If

            If value.Contains(",") Then
                value = String.Format("""{0}""", value)
            End If

            Return value
        End Function

        Private Shared Function GetValue(row As DataRow, name As String) As String
            Dim objectValue As Object = row(name)
            ' DBNull is returned as Nothing, which Delimit writes as an empty field. Any
            ' non-string value makes DirectCast throw InvalidCastException, so the table's columns
            ' must hold strings.
            If IsDBNull(objectValue) Then
                Return Nothing
            Else
                Return DirectCast(objectValue, String)
            End If
        End Function

        ''' <summary>
        ''' Reads a semicolon-separated file completely into memory and treats the first line as the
        ''' header. Rows longer than the header get extra unnamed columns. Any error is logged and
        ''' returns Nothing.
        ''' </summary>
        Public Shared Function importDataFromCSV(path As String) As DataTable
            Try
                Dim sr2 As New IO.StreamReader(path)
                Dim all As String = sr2.ReadToEnd
                Dim counter As Integer = 1
                sr2.Close()
                sr2.Dispose()

                'split by linebreaks
                Dim lines As String() = all.Split(vbLf)

                Dim result As New DataTable
                Dim headerCols As String() = lines(0).Split(";"c)
                Dim colCaptions As New List(Of String)
                Dim rownew As DataRow

                For Each col In headerCols
                    Dim colCaption As New DataColumn With {.Caption = col}
                    ' Empty or repeated header names get no ColumnName, and the DataTable then
                    ' gives them default names. The original text is still kept as the Caption.
                    If Not String.IsNullOrEmpty(col) AndAlso Not colCaptions.Contains(col) Then
                        colCaption.ColumnName = col
                        colCaptions.Add(col)
                    End If
                    result.Columns.Add(colCaption)
                Next

                ' The header line is part of the loop too; the counter check below stops it from
                ' being added as a data row.
                For Each line In lines
                    rownew = result.NewRow()
                    ' Carriage returns are removed so files with CRLF line endings split the same
                    ' way as LF-only files.
                    Dim splitted = line.Replace(Convert.ToString(ControlChars.Cr), "").Split(";"c)
                    'Add columns if row is longer than headers to avoid exceptions
                    While splitted.Count > result.Columns.Count
                        result.Columns.Add(New DataColumn())
                    End While

                    ' A row shorter than the column list leaves its remaining fields at their
                    ' defaults.
                    rownew.ItemArray = splitted
                    ' Rows whose first field is empty are dropped, including the blank last line a
                    ' trailing line break produces.
                    If ((counter > 1) And Not (rownew.Item(0) = Nothing)) Then
                        result.Rows.Add(rownew)
                    End If
                    counter += 1
                Next
                Return result
            Catch ex As Exception
                LogManager.logError(ex, "Failed to import CSV data to datable.")
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Reads one worksheet through the ACE OLE DB provider, which must be installed. HDR=YES
        ''' turns the first row into column names, and the sheet defaults to "Sheet1". The result is
        ''' a DataSet whose table is named after the sheet. Failures are logged and return Nothing.
        ''' </summary>
        Public Shared Function importDataFromExcel(pathToFile As String, Optional ByVal sheetName1 As String = "") As DataSet
            Dim objConn As System.Data.OleDb.OleDbConnection = Nothing
            Dim resultset As New DataSet

            If String.IsNullOrEmpty(sheetName1) Then
                sheetName1 = "Sheet1"
            End If

            Try

                If Not My.Computer.FileSystem.FileExists(pathToFile) Then
                    Throw New Exception("Cannot read Excel data, file not found: " & pathToFile)
                End If

                objConn = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & pathToFile & ";Extended Properties='Excel 12.0 XML;HDR=YES;';")

                objConn.Open()

                ' "]" is removed from the sheet name so it cannot end the bracketed table name
                ' early; the "$" suffix refers to the whole worksheet.
                Dim objAdp1 As System.Data.OleDb.OleDbDataAdapter = New System.Data.OleDb.OleDbDataAdapter("SELECT * FROM [" & sheetName1.Replace("]", "") & "$]", objConn)
                objAdp1.Fill(resultset, sheetName1)

                Return resultset
            Catch ex As Exception
                LogManager.logError(ex, "Failed to read Excel file.")
                ' Matches the provider's German "not registered" error text and, in that case
                ' only, shows the user an install hint.
                If ex.Message.Contains("Provider ist nicht auf dem lokalen Computer registriert") Then
                    MsgBox("Der 'Microsoft.ACE.OLEDB.12.0'-Provider ist nicht auf dem lokalen Computer registriert (Treiber Y:AccessDatabaseEngine.exe auf dem PC installieren).")
                End If
            Finally
                ' Runs after both the Return and the Catch, so the connection is always closed.
                If Not IsNothing(objConn) Then
                    objConn.Close()
                End If
            End Try
            Return Nothing
        End Function

    End Class

    Public Class ContextMenuHelper

        ''' <summary>
        ''' Finds the data item a context menu acted on. It expects a MenuItem whose
        ''' CommandParameter is the ContextMenu and whose PlacementTarget is a DataGrid, and then
        ''' returns the grid's selected item. Any other sender or setup gives Nothing. A selected
        ''' item that is not a BaseClassData makes CType throw, which is logged and also returns
        ''' Nothing.
        ''' </summary>
        Public Shared Function getDataGridItemFromContextMenu(sender As Object) As BaseClassData
            Try
                If TypeOf sender Is System.Windows.Controls.MenuItem Then
                    Dim baseMenuitem As MenuItem = CType(sender, MenuItem)
                    If Not IsNothing(baseMenuitem.CommandParameter) AndAlso TypeOf (baseMenuitem.CommandParameter) Is ContextMenu Then
                        Dim ctxMenu As ContextMenu = CType(baseMenuitem.CommandParameter, ContextMenu)
                        If Not IsNothing(ctxMenu.PlacementTarget) AndAlso TypeOf (ctxMenu.PlacementTarget) Is DataGrid Then
                            Dim dg As DataGrid = CType(ctxMenu.PlacementTarget, DataGrid)
                            Return CType(dg.SelectedItem, BaseClassData)
                        End If
                    End If
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Failed to get Datagrid from Contextmenu")
            End Try
            Return Nothing
        End Function

    End Class

End Class
