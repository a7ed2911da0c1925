''' <summary>
''' Static parsers turn a scanned barcode string into one field and return an empty string whenever
''' the barcode does not match. Article and stock-location codes are recognised by a prefix that is
''' cut off, and the rest is the value. Codes that start with "99" and are at least 20 characters
''' long carry an expiration date at indices 4 to 9. When indices 10 and 11 are "10", they also
''' carry a lot number from index 12 on. The functions share no state.
''' </summary>
Public Class BarcodeHelper


    'parsing a barcode with 'FS' prefix followed by the article number
    Public Const BARCODE_ARTICLENO_PREFIX As String = "FS"

    Public Shared Function parseArticleNoBarcode(barcode As String) As String
        ' A Nothing barcode throws here, because this function catches nothing; any casing of the
        ' prefix matches, so "fs4711" gives "4711".
        If barcode.ToUpper.StartsWith(BARCODE_ARTICLENO_PREFIX, StringComparison.CurrentCultureIgnoreCase) Then

            Dim articleNo As String = barcode.Substring(BARCODE_ARTICLENO_PREFIX.Length)
            Return articleNo

        End If

        Return ""
    End Function


    'parsing a barcode for a stock location
    Public Const BARCODE_STOCKLOCATION_PREFIX As String = "XXX"
    Public Shared Function parseStockLocationBarcode(barcode As String) As String
        If barcode.ToUpper.StartsWith(BARCODE_STOCKLOCATION_PREFIX) Then

            Dim stockLocation As String = barcode.Substring(BARCODE_STOCKLOCATION_PREFIX.Length)
            Return stockLocation

        End If

        Return ""
    End Function

    'parsing a barcode of at least 20 digits with "99" prefix, the date is formated in yyMMdd-format
    Public Const BARCODE_ARTICLELOTNO_PREFIX As String = "99"
    Public Shared Function parseExpirationDateFromBarcode(barcode As String) As String
        Try
            If barcode.StartsWith(BARCODE_ARTICLELOTNO_PREFIX, StringComparison.CurrentCultureIgnoreCase) AndAlso barcode.Length >= 20 Then

                Dim dateAsString As String = barcode.Substring(4, 6)

                Try
                    ' For "991225013110L1234567" the date digits "250131" give 31.01.2025; an
                    ' impossible month or day throws, and the function returns "".
                    Dim expirationDate As Date = New Date("20" & dateAsString.Substring(0, 2), dateAsString.Substring(2, 2), dateAsString.Substring(4, 2))
                    If Not IsNothing(expirationDate) AndAlso expirationDate.Year > 2016 Then
                        Return expirationDate.ToString("dd.MM.yyyy")
                    End If
                Catch ex As Exception

                End Try
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Error reading barcode " & barcode, True, False)

        End Try

        Return ""
    End Function

    Public Shared Function parseArticleLotNoFromBarcode(barcode As String) As String
        Try
            If barcode.StartsWith(BARCODE_ARTICLELOTNO_PREFIX) AndAlso barcode.Length >= 20 AndAlso barcode.Substring(10, 2) = "10" Then
                Dim lotNo As String = barcode.Substring(12)
                ' Only lot numbers that begin with an upper-case "L" are returned; the example
                ' above gives "L1234567".
                If lotNo.StartsWith("L") Then
                    Return lotNo
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error reading barcode " & barcode, True, False)
        End Try

        Return ""
    End Function
End Class
