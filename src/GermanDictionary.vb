' Translates English identifiers such as column, table, enum-member and type names into German
' display labels, using one shared dictionary keyed by upper-cased English text. The dictionary
' starts with the entries below. The shared constructor then merges BaseDB.dictTABGermanNames, and
' the first successful database load from translate merges column descriptions. In every merge a
' key that is already present keeps its label. translate tries an exact lookup first, then builds
' a label from parts of the word, and returns the word unchanged when nothing applies.
Imports RemoteBase.BaseDB.ObjectDefinitions.v8.gen.TABList

Public Class GermanDictionary

    ''' <summary>
    ''' Keys are stored upper-cased and translate upper-cases its input, so lookups ignore case.
    ''' Some keys are qualified names such as "Orders.ordersID"; these match only as a whole,
    ''' because exact lookup runs before translate splits on dots. The From initializer throws on a
    ''' duplicate key, which would make type initialization fail and every use of the class throw.
    ''' Check new keys against existing ones. Values may repeat, as with "closed" and "isDone".
    ''' </summary>
    Public Shared TranslationDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
        {"Articles".ToUpper, "Artikel"},
        {"Mandates".ToUpper, "Aufträge"},
        {"Orders.ordersID".ToUpper, "Bestellung-Nr."},
        {"Orders".ToUpper, "Bestellungen"},
        {"Invoices".ToUpper, "Rechnungen"},
        {"Customers".ToUpper, "Kunden"},
        {"Vendors".ToUpper, "Lieferanten"},
        {"ArticleTrackingNumbers".ToUpper, "Serien-/Chargennummern"},
        {"Others".ToUpper, "Sonstige"},
        {"articleNo".ToUpper, "Artikel-Nr. intern"},
        {"cost".ToUpper, "EK"},
        {"orderArticleNo".ToUpper, "Bestell Artikelnr."},
        {"preStockTakeAmount".ToUpper, "Vor-Inventurmenge"},
        {"RRP".ToUpper, "UVP"},
        {"VAT".ToUpper, "MwSt"},
        {"stockTakeTime".ToUpper, "Inventurdatum"},
        {"stockTakeDifference".ToUpper, "Inventurdifferenz"},
        {"stock".ToUpper, "Lagerbestand"},
        {"stockTakingToday".ToUpper, "Artikel wurde heute gezählt"},
        {"stockTakingRecently".ToUpper, "Artikel wurde in den letzten 3 Monaten gezählt"},
        {"articleID".ToUpper, "Artikel-ID"},
        {"successorArticleID".ToUpper, "Nachfolge-Artikel-Nr. vorhanden"},
        {"successorArticle".ToUpper, "Hat einen Nachfolge-Artikel"},
        {"externalArticleID".ToUpper, "Externe Artikel-Nr."},
        {"description".ToUpper, "Bezeichnung"},
        {"description2".ToUpper, "Bezeichnung 2"},
        {"internalDescription".ToUpper, "Bemerkung intern"},
        {"revenueAccount".ToUpper, "Erlöskonto"},
        {"medicalSupply".ToUpper, "Sprechstd.bedarf"},
        {"shippingUnit".ToUpper, "Verpackungseinheit"},
        {"ArticleTrackingNumber".ToUpper, "Seriennr/Chargennr."},
        {"lotNumber".ToUpper, "Chargennr."},
        {"expirationDate".ToUpper, "Verfallsdatum"},
        {"serialNumber".ToUpper, "Seriennr."},
        {"outgoingDate".ToUpper, "Ausgangsdatum"},
        {"validFrom".ToUpper, "Gültig von"},
        {"validTo".ToUpper, "Gültig bis"},
        {"isBulkPrice".ToUpper, "Staffelrabatt"},
        {"isInactive".ToUpper, "Inaktiv"},
        {"customerID".ToUpper, "Kunden-Nr."},
        {"referencedID".ToUpper, "Ref.-Nr."},
        {"referencedTable".ToUpper, "Ref.-Tabelle"},
        {"linkedID".ToUpper, "Verknüpfte ID"},
        {"linkedObject".ToUpper, "Verknüpftes Objekt"},
        {"createTime".ToUpper, "Erstelldatum"},
        {"createdBy".ToUpper, "Ersteller"},
        {"modifyTime".ToUpper, "Änderungsdatum"},
        {"modifiedBy".ToUpper, "Geändert von"},
        {"invoiceCustomer".ToUpper, "Rechnungskunde"},
        {"invoiceCustomerID".ToUpper, "Rechnungskunde-Nr."},
        {"deliveryCustomer".ToUpper, "Lieferkunde"},
        {"deliveryCustomerID".ToUpper, "Lieferkunde-Nr."},
        {"title".ToUpper, "Anrede"},
        {"eMailInvoice".ToUpper, "E-Mail Rechnung"},
        {"defaultDiscount".ToUpper, "Standardrabatt"},
        {"street".ToUpper, "Straße"},
        {"postcode".ToUpper, "PLZ"},
        {"location".ToUpper, "Ort"},
        {"country".ToUpper, "Land"},
        {"agent".ToUpper, "Vertreter"},
        {"agentID".ToUpper, "Vertreter-ID"},
        {"clerk".ToUpper, "Sachbearbeiter"},
        {"agentNo".ToUpper, "VertKZ"},
        {"Prescription".ToUpper, "Rezept"},
        {"CustomerPrice.articleLock".ToUpper, "Artikelsperre"},
        {"Contact.surName".ToUpper, "Nachname"},
        {"Contact.eMail".ToUpper, "E-Mail"},
        {"totalDiscount".ToUpper, "Gesamtrabatt"},
        {"total".ToUpper, "Gesamtsumme"},
        {"headerText".ToUpper, "Kopftext"},
        {"fullyDeliverable".ToUpper, "Vollständig lieferbar"},
        {"fullyCancellated".ToUpper, "Vollständig storniert"},
        {"isActive".ToUpper, "aktiv"},
        {"documentPrinted".ToUpper, "gedruckt"},
        {"dateThresholdReached".ToUpper, "Prüfdatum überschritten"},
        {"serialNo".ToUpper, "Seriennr."},
        {"fullText".ToUpper, "Langtext"},
        {"rentalDevice".ToUpper, "Verleihgerät"},
        {"producer".ToUpper, "Hersteller"},
        {"ChecksFornextCheckDate".ToUpper, "Nächstes Prüfdatum"},
        {"ChecksForlastCheckDate".ToUpper, "Letztes Prüfdatum"},
        {"ChecksForcheckInterval".ToUpper, "Prüfintervall"},
        {"hasChecksForDevice".ToUpper, "Notwendige Prüfung vorhanden"},
        {"buyDate".ToUpper, "Kaufdatum"},
        {"customerAddress".ToUpper, "Kundenadresse"},
        {"deliveryAddress".ToUpper, "Lieferadresse"},
        {"invoiceAddress".ToUpper, "Rechnungsadresse"},
        {"deliveryComplete".ToUpper, "Lieferung vollständig"},
        {"invoiceLock".ToUpper, "Rechnungssperre"},
        {"fullyInvoiceable".ToUpper, "Vollständig abrechenbar"},
        {"containsInvoiceablePosition".ToUpper, "Teilweise abrechenbar"},
        {"stockNotePrinted".ToUpper, "Lagerzettel gedruckt"},
        {"deliveryNotePrinted".ToUpper, "Lieferschein gedruckt"},
        {"immediateInvoice".ToUpper, "Sofortrechnung"},
        {"collectiveInvoice".ToUpper, "Sammelrechnung"},
        {"customerReferenceNo".ToUpper, "Kunden-Ref.Nr."},
        {"mandatePositions".ToUpper, "Auftragspositionen"},
        {"invoicePositions".ToUpper, "Rechnungspositionen"},
        {"cashbackTargetMissed".ToUpper, "Skonto-Zahlungsziel überschritten"},
        {"cashbackTarget1Missed".ToUpper, "Skonto1-Zahlungsziel überschritten"},
        {"cashbackTarget2Missed".ToUpper, "Skonto2-Zahlungsziel überschritten"},
        {"incomingDate".ToUpper, "Eingangsdatum"},
        {"netTarget".ToUpper, "Netto-Zahlungsziel"},
        {"netTargetMissed".ToUpper, "Netto-Zahlungsziel überschritten"},
        {"closed".ToUpper, "Abgeschlossen"},
        {"isDone".ToUpper, "Abgeschlossen"},
        {"isDelayed".ToUpper, "Verspätet"},
        {"dunLevel".ToUpper, "Mahnstufe"},
        {"deliveryDelayed".ToUpper, "Lieferung verspätet"},
        {"deliveryWeek".ToUpper, "Liefer-KW"},
        {"transmissionBlock".ToUpper, "Übertragungssperre"},
        {"transmitted".ToUpper, "Übertragen"},
        {"expired".ToUpper, "Nicht mehr gültig"},
        {"dunPrinted".ToUpper, "Mahnung erstellt"},
        {"delivered".ToUpper, "(Teilweise) geliefert"},
        {"deliveredAmount".ToUpper, "Geliefert"},
        {"bookedAmount".ToUpper, "Gebuchte Menge"},
        {"orderedAmount".ToUpper, "Bestellte Menge"},
        {"reservedAmount".ToUpper, "Reservierte Menge"},
        {"fullyInvoiced".ToUpper, "Vollständig abgerechnet"},
        {"partiallyInvoiced".ToUpper, "Teilweise abgerechnet"},
        {"quantity".ToUpper, "Stückzahl"},
        {"orderedQuantity".ToUpper, "Bestellte Stückzahl"},
        {"deliveredQuantity".ToUpper, "Gelieferte Stückzahl"},
        {"reservedQuantity".ToUpper, "Reservierte Stückzahl"},
        {"invoicedAmount".ToUpper, "Abgerechnete Menge"},
        {"deliverableAmount".ToUpper, "Lieferbare Menge"},
        {"deliverable".ToUpper, "Lieferbar"},
        {"fixedDate".ToUpper, "Bestelldatum"},
        {"deliveryService".ToUpper, "Lieferdienst"},
        {"packageNumber".ToUpper, "Paketverfolgungsnr."},
        {"isAmountNegative".ToUpper, "Negative Menge"},
        {"amount".ToUpper, "Menge"},
        {"TicketPosition.billable".ToUpper, "Abrechenbar"},
        {"TicketPosition.activity".ToUpper, "Tätigkeit"},
        {"TicketPosition.startTime".ToUpper, "Startzeit"},
        {"TicketPosition.endTime".ToUpper, "Endzeit"},
        {"TicketPosition.hasLinkedActivity".ToUpper, "Arbeitszeit verknüpft in anders Ticket"},
        {"MandatePosition.invoiced".ToUpper, "Abgerechnet"},
        {"MandatePosition.discount".ToUpper, "Rabatt"},
        {"MandatePosition.contractualService".ToUpper, "Serviceauftrag"},
        {"MandateTemplate.isNextIterationDue".ToUpper, "Nächste Erstellung fällig"},
        {"connected".ToUpper, "verbunden"},
        {"priority".ToUpper, "Priorität"},
        {"dueToToday".ToUpper, "Heute fällig"},
        {"Int32".ToUpper, "Ganzzahl"},
        {"ArticleTypeText".ToUpper, "Artikelart-Text"},
        {"Float".ToUpper, "Fließkommazahl"},
        {"String".ToUpper, "Text"},
        {"Boolean".ToUpper, "Ja oder Nein"},
        {"Year".ToUpper, "Jahr"},
        {"PreviousYear".ToUpper, "Vorjahr"},
        {"Month".ToUpper, "Monat"},
        {"Hour".ToUpper, "Stunde"},
        {"Hours".ToUpper, "Stunden"},
        {"Minutes".ToUpper, "Minuten"},
        {"Count".ToUpper, "Anzahl"},
        {"Counted".ToUpper, "Gezählt"},
        {"IsValid".ToUpper, "Gültig"},
        {"IsAdditionalCount".ToUpper, "Zusatzzählung"},
        {"RemainingAmount".ToUpper, "Ausstehende Menge"},
        {"Duration".ToUpper, "Dauer"},
        {"Percentage".ToUpper, "%"},
        {"Revenue".ToUpper, "Umsatz"},
        {"Revenues".ToUpper, "Umsätze"},
        {"RevenuePerMonth".ToUpper, "Monatsumsatz"},
        {"RevenuePerYear".ToUpper, "Jahresumsatz"},
        {"Sales".ToUpper, "Umsatz"},
        {"Margin".ToUpper, "Marge"},
        {"TotalAmount".ToUpper, "Gesamtmenge"},
        {"CreditNote".ToUpper, "Gutschrift"},
        {"NoStock".ToUpper, "Kein Bestand"},
        {"Article.retailPrice".ToUpper, "VK"},
        {"OrdersPosition.deliveryDate".ToUpper, "Lieferdatum"},
        {"OrderDate".ToUpper, "Bestelldatum"},
        {"documentDate".ToUpper, "Dokumentdatum"},
        {"Devices".ToUpper, "Geräte"},
        {"MandateDate".ToUpper, "Auftragsdatum"},
        {"AdvertisingText".ToUpper, "Werbetext"},
        {"Invoice.invoiceJournalCreated".ToUpper, "Rechnungsjournal erstellt"},
        {"Invoice.invoiceJournalCreatedCached".ToUpper, "Rechnungsjournal erstellt"},
        {"State.stateText".ToUpper, "Status"},
        {"ObjectType.typeText".ToUpper, "Typ"},
        {"CustomerProgramming.NormelixBDE.Project.exportable".ToUpper, "Exportierbar"},
        {"MandatePosition.cancellationAmount".ToUpper, "Stornierte Menge"},
        {"DeliveryNo".ToString.ToUpper, "Lieferscheinnr."},
        {"DeliveryNoteNumber".ToString.ToUpper, "Lieferscheinnr."},
        {"DeliveryNoteDate".ToString.ToUpper, "Lieferscheindatum"},
        {"PartialDelivery".ToString.ToUpper, "Teillieferung"},
        {"Orders.onlyCompleteDelivery".ToUpper, "Nur Komplettlieferung"},
        {StockRotation.StockRotationTypes.IncomingToProduction.ToString.ToUpper, "Eingehend -> Produktion"},
        {StockRotation.StockRotationTypes.ProductionReturn.ToString.ToUpper, "Zurück ins Lager"},
        {StockRotation.StockRotationTypes.StockToProduction.ToString.ToUpper, "Lager -> Produktion"},
        {StockRotation.StockRotationTypes.StockTaking.ToString.ToUpper, "Inventur/Lagerbuchung"},
        {StockRotation.StockRotationTypes.IncomingStock.ToString.ToUpper, "Eingehend -> Lager"},
        {"HazardousMaterialIndex".ToString.ToUpper, "Gefahrengut-Index"},
        {"HazardousMaterial".ToString.ToUpper, "Gefahrengut"}
        }
    ''' <summary>
    ''' Used in two ways: to detect a negation or null/zero suffix, and, in translate, as a path
    ''' separator that is rewritten to a dot before splitting.
    ''' </summary>
    Private Const suffixseparator As Char = "_"

    ''' <summary>
    ''' Each member name, including its leading underscore, is compared in translate with the text
    ''' of the word from its first underscore on. Each has its own German rendering there.
    ''' </summary>
    Enum Suffixes
        _iszero
        _not
        _isnull
    End Enum

    ''' <summary>
    ''' Root namespaces whose database column descriptions were merged. A namespace is added only
    ''' after its query has run, so translate retries the load on every call until then.
    ''' </summary>
    Private Shared dbTranslationsLoaded As List(Of String) = New List(Of String)
    Private Shared enumTranslationsLoaded As Dictionary(Of String, String) = New Dictionary(Of String, String)

    ''' <summary>
    ''' Shared field initializers run before this body, so TranslationDictionary already holds the
    ''' built-in entries, and BaseDB entries cannot replace them.
    ''' </summary>
    Shared Sub New()

        addTranslations(BaseDB.dictTABGermanNames)
    End Sub

    ''' <summary>
    ''' The key is upper-cased and the German text is stored as given. If the key already exists,
    ''' the call does nothing, so the first registration of a word wins.
    ''' </summary>
    Public Shared Sub addTranslation(ByVal english As String, ByVal german As String)
        If Not IsNothing(TranslationDictionary) AndAlso Not TranslationDictionary.Keys.Contains(english.ToUpper) Then
            TranslationDictionary.Add(english.ToUpper, german)
        End If

    End Sub

    ''' <summary>
    ''' A Nothing dictionary is ignored. Keys that differ only in case collapse to one upper-cased
    ''' key, and the first one enumerated keeps its label.
    ''' </summary>
    Public Shared Sub addTranslations(ByVal newTranslations As Dictionary(Of String, String))
        If Not IsNothing(newTranslations) Then
            For Each pair In newTranslations
                If Not IsNothing(TranslationDictionary) AndAlso Not TranslationDictionary.Keys.Contains(pair.Key.ToUpper) Then
                    TranslationDictionary.Add(pair.Key.ToUpper, pair.Value)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The steps run in this order: lazy database load, empty check, exact lookup, suffix forms,
    ''' separator splitting, trailing "ID", trailing digit. The first step that produces a label
    ''' returns it.
    ''' </summary>
    Public Shared Function translate(ByVal word As String) As String
        Try
            ' Only the BrisaTec root namespace is loaded here. If its load throws, the Catch below
            ' returns the word untranslated, even when the word has a built-in entry.
            If Not dbTranslationsLoaded.Contains(DBs.BrisaTecDB.RootNameSpace) Then
                loadDatabaseTranslationsToDictionary(DBs.BrisaTecDB.RootNameSpace)
            End If
            If enumTranslationsLoaded.Count = 0 Then
                loadEnumTranslations()
            End If
            ' Both Nothing and "" give "". This check follows the load attempts, so even an empty
            ' word triggers them.
            If String.IsNullOrEmpty(word) Then
                Return ""
            End If
            If TranslationDictionary.ContainsKey(word.ToUpper) Then
                Return TranslationDictionary.Item(word.ToUpper)
            End If
            ' Only the text from the first underscore is compared, so "a_b_iszero" does not take
            ' this branch. Example: "stock_iszero" has its suffix at index 5; "STOCK" is a key, so
            ' the result is "Lagerbestand = 0 ". If the prefix has no entry, the ElseIf chain
            ' skips splitting and the word is returned unchanged.
            If word.ToUpper.Contains(suffixseparator) AndAlso word.Substring(word.IndexOf(suffixseparator)) = Suffixes._iszero.ToString Then
                If TranslationDictionary.ContainsKey(word.ToUpper.Substring(0, word.IndexOf(Suffixes._iszero.ToString))) Then
                    Return String.Concat(TranslationDictionary.Item(word.ToUpper.Substring(0, word.IndexOf(Suffixes._iszero.ToString))), " = 0 ")
                End If
            ElseIf word.ToUpper.Contains(suffixseparator) AndAlso word.Substring(word.IndexOf(suffixseparator)) = Suffixes._not.ToString Then
                ' Example: "isInactive_not" gives "(Nicht) Inaktiv".
                If TranslationDictionary.ContainsKey(word.ToUpper.Substring(0, word.IndexOf(Suffixes._not.ToString))) Then
                    Return String.Concat("(Nicht) ", TranslationDictionary.Item(word.ToUpper.Substring(0, word.IndexOf(Suffixes._not.ToString))))
                End If
            ElseIf word.ToUpper.Contains(suffixseparator) AndAlso word.Substring(word.IndexOf(suffixseparator)) = Suffixes._isnull.ToString Then
                ' Example: "expirationDate_isnull" gives "Verfallsdatum nicht vorhanden".
                If TranslationDictionary.ContainsKey(word.ToUpper.Substring(0, word.IndexOf(Suffixes._isnull.ToString))) Then
                    Return String.Concat(TranslationDictionary.Item(word.ToUpper.Substring(0, word.IndexOf(Suffixes._isnull.ToString))), " nicht vorhanden")
                End If
            ElseIf word.Contains(".") OrElse word.Contains(suffixseparator) OrElse word.Contains("\") Then
                ' The parts from the third on are translated first, then joined to the second
                ' part and translated again. For example, "Orders.stock.VAT" becomes
                ' "Bestellungen.Lagerbestand.MwSt".
                Dim words() As String = word.Replace(suffixseparator, ".").Replace("\", ".").Split(".")
                If words.Count > 1 Then
                    ' Underscores and backslashes come back as dots in the result. Example:
                    ' "stock_VAT" is not a suffix form, so it splits into "stock" and "VAT" and
                    ' becomes "Lagerbestand.MwSt".
                    Return String.Concat(translate(words(0)), ".", translate(String.Concat(words(1), If(words.Count > 2, String.Concat(".", translate(String.Join(".", words, 2, words.Length - 2))), ""))))
                End If
            ElseIf word.ToUpper.EndsWith("ID") Then

                ' Reached only for words with no dot, underscore or backslash. Example: "ordersID"
                ' is not a key itself, but "ORDERS" is, so the result is "Bestellungen-Nr.". A
                ' word such as "valid" also ends in "ID"; it is returned unchanged unless "VAL" is
                ' a key.
                If TranslationDictionary.ContainsKey(word.ToUpper.Substring(0, word.Length - 2)) Then
                    Return String.Concat(TranslationDictionary.Item(word.ToUpper.Substring(0, word.Length - 2)), "-Nr.")
                End If
            Else
                ' A word that begins with any key and ends in a digit takes that key's label plus
                ' the last character only. Example: "description3" gives "Bezeichnung 3", and
                ' "description12" gives "Bezeichnung 2". The first matching key met while
                ' enumerating the dictionary decides the label.
                For Each key In TranslationDictionary.Keys
                    If word.ToUpper.StartsWith(key) AndAlso IsNumeric(word.Substring(word.Length - 1, 1)) Then
                        Return String.Concat(TranslationDictionary(key), " ", word.Substring(word.Length - 1, 1))
                    End If
                Next
            End If
        Catch ex As Exception
            'do nothing
        End Try
        ' Reached when no step matched or any exception was swallowed; the caller gets the
        ' original casing back.
        Return word
    End Function


    ''' <summary>
    ''' Merges column descriptions from the database for one root namespace into
    ''' TranslationDictionary. Hard-coded and BaseDB entries are already present, so they keep
    ''' priority over database text.
    ''' </summary>
    Private Shared Sub loadDatabaseTranslationsToDictionary(ByVal rns As String)
        If Not dbTranslationsLoaded.Contains(rns) Then
            Dim config As IConfig = Configs.ConfigManager.getConfig(rns)
            If Not IsNothing(config) Then
                ' The BrisaTec root namespace reads from a different connection string than all
                ' other namespaces.
                Dim connectionstring As String = If(rns = Configs.BrisaTecConfig.RootNameSpace,
                                               config.IWiWaConnectionString,
                                               config.IConnectionString)
                ' If the ACL is not initialized, the connection string is empty or the database is
                ' offline, nothing is loaded and rns is not recorded. The next translate call
                ' tries again.
                If ACLManager.isACLInitialized(rns) AndAlso Not String.IsNullOrEmpty(connectionstring) AndAlso
                    DBs.DataBaseManager.isDBOnline(connectionstring) Then
                    Dim resultset As New DataSet
                    ' The query lists every column that has an MS_Description extended property,
                    ' along with its table, schema and table description. The WHERE on cd.value
                    ' drops all columns without a description.
                    DBs.DataBaseManager.DBtoDataSet("SELECT      t.name AS [table],
		                u.name as [table_scheme],
                        td.value AS [table_desc],
                        c.name AS [column],
                        cd.value AS [column_desc] 
                FROM        sysobjects t
                INNER JOIN  sysusers u
                ON      u.uid = t.uid
                LEFT OUTER JOIN sys.extended_properties td
                ON      td.major_id = t.id
                AND     td.minor_id = 0
                AND     td.name = 'MS_Description'
                INNER JOIN  syscolumns c
                ON      c.id = t.id
                LEFT OUTER JOIN sys.extended_properties cd
                ON      cd.major_id = c.id
                AND     cd.minor_id = c.colid
                AND     cd.name = 'MS_Description'
                WHERE  not cd.value is null ",
                                  "table",
                                  rns,
                                  connectionstring, resultset, True, IsolationLevel.ReadCommitted)

                    ' Only the column name and its description are read. When several tables share
                    ' a column name, the first row returned supplies the label.
                    If Not IsNothing(resultset) AndAlso resultset.Tables.Count > 0 Then
                        For Each row As DataRow In resultset.Tables(0).Rows
                            Dim columnName As String = row("column").ToString()
                            If Not TranslationDictionary.ContainsKey(columnName.ToUpper) Then
                                TranslationDictionary.Add(columnName.ToUpper, row("column_desc"))
                            End If
                        Next
                    End If
                    ' The namespace is recorded even when the query returned no rows, so an empty
                    ' result is not fetched again.
                    If Not dbTranslationsLoaded.Contains(rns) Then
                        dbTranslationsLoaded.Add(rns)
                    End If
                End If
            End If
        End If

    End Sub

    Private Shared Sub loadEnumTranslations()
    End Sub
End Class
