''' <summary>
''' Enumerates the kinds of buttons or commands a window can offer: overview-level and detail-level
''' actions, openers for related records, tab navigation, presets, and print or PDF output. No
''' member has an explicit value, so each takes its zero-based position, with None at 0. Inserting
''' or reordering members shifts every later value, which matters wherever these values are stored
''' or compared as integers.
''' </summary>
Public Enum ButtonTypeDranolor
    None
    OverviewNew
    OverviewCancel
    OverviewCopy
    OverviewEdit
    OverviewDelete
    OverviewSave
    DetailNew
    DetailNewWithSave
    DetailArticleNew
    DetailCancel
    DetailEdit
    DetailDelete
    DetailSave
    DetailCopy
    OverviewEditFullText
    DetailEditFullText
    NewDocument
    NewAppointment
    NewTicket
    NewTicketPosition
    Refresh
    ArticleInfo
    CallCustomer
    CallVendor
    CreateMail
    Close
    CSVExport
    ColorSchemeInfo
    Filter
    Search
    ViewELO
    ViewPrintTab
    PrintDeliveryNote
    OpenArticle
    OpenCustomer
    OpenCustomerDashboard
    OpenChecks
    OpenChecksConducted
    OpenDelivery
    OpenDeliveryTerm
    OpenDevice
    OpenExternalArticle
    OpenIncomingStock
    OpenInventoryLocation
    OpenInvoice
    OpenMandate
    OpenMandateTemplate
    OpenOffer
    OpenOpenItem
    OpenOpenItemCred
    OpenOrders
    OpenOutgoingStock
    OpenPaymentTerm
    OpenPhoneCall
    OpenRepair
    OpenTTS
    OpenVendor
    OpenWebsite
    StorePresets
    ResetPresets
    TabDetailBackward
    TabDetailBackwardEditMode
    TabDetailForward
    TabDetailForwardEditMode
    TabDetailExtraField
    TabDetailExtraFieldEditMode
    Print
    Preview
    CreatePDF

End Enum
