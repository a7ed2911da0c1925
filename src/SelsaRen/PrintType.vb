' Output kinds for a print job: print, e-mail, bulk e-mail, PDF, copy, fax, special.
Namespace SelsaRen
Public Enum PrintType
    Print
    EMail
    BulkEMail
    PDF
    Copy
    Fax
    Special
End Enum

End Namespace
