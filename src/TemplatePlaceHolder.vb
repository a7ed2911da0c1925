''' <summary>
''' Shared string tokens, each wrapped in dollar signs, for header, ID, name, title, salutations,
''' total, payment date with month and year, and document date. They are writable fields, not
''' constants.
''' </summary>
Public Structure TemplatePlaceHolder
    Public Shared HEADER As String = "$HEADER$"
    Public Shared ID As String = "$ID$"
    Public Shared NAME As String = "$NAME$"
    Public Shared TITLE As String = "$TITLE$"
    Public Shared SALUTATIONS As String = "$SALUTATIONS$"
    Public Shared TOTAL As String = "$TOTAL$"
    Public Shared PAYDATE As String = "$ABRECHNUNGSDATUM$"
    Public Shared PAYDATE_MONTH As String = "$ABRECHNUNGSMONAT$"
    Public Shared PAYDATE_YEAR As String = "$ABRECHNUNGSJAHR$"
    Public Shared DOCUMENTDATE As String = "$DOKUMENTDATUM$"
End Structure
