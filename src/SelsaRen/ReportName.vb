' Names the available reports, some with separate print and PDF variants.
Namespace SelsaRen
Public Enum ReportName
    TransportPrint
    TransportPDF
    OfferPrint
    OfferPDF
    BestellungRemedi
End Enum

End Namespace
