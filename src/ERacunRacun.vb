''' <summary>
''' Builds the XML of an invoice that ERacuniSlanjeRacuna hands to the e-invoice client: a UBL 2.1
''' invoice from the document row with its item and tax rows, followed by the main file and its
''' attachments.
''' </summary>
Public Class ERacunRacun

    ''' <summary>
    ''' Items and taxes arrive as arrays, so the caller chooses their order; the i-th item becomes
    ''' InvoiceLine i+1.
    ''' </summary>
    Public Function DajXmlRacunInvoice(ByVal RedakRacun As DataRow, ByVal redciArtikla() As DataRow, ByVal redciPorezi() As DataRow) As String
        ' valuta already ends with the tag's closing ">", so each amount tag is built as
        ' "<cbc:Amount" & valuta & value. For example, "EUR" gives <cbc:Amount currencyID="EUR">.
        Dim valuta As String = " currencyID=""" & FormatXml(RedakRacun("VALUTA").ToString) & """>"
        Dim adresa As String = RedakRacun("ADRESA_PRIMATELJ").ToString
        Dim xml As New System.Text.StringBuilder
        xml.Append("<?xml version=""1.0"" encoding=""utf-8""?>")
        xml.Append("<OutgoingInvoice " & ERacunGeneralDokument.XmlNamespaces & ">")
        xml.Append(DajElement("SupplierInvoiceID", RedakRacun("BROJ_RACUNA")))
        ' The default namespace makes the unprefixed Invoice an Invoice-2 element; cac and cbc
        ' still resolve through the root's declaration.
        xml.Append("<InvoiceEnvelope><Invoice xmlns=""urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"">")
        xml.Append(DajElement("cbc:ID", RedakRacun("BROJ_RACUNA")))
        xml.Append(DajElement("cbc:IssueDate", ERacunGeneralDokument.DajDatum(RedakRacun("DATUM_RACUNA"), "yyyy-MM-dd")))
        xml.Append(DajElement("cbc:IssueTime", ERacunGeneralDokument.DajDatum(RedakRacun("VRIJEME_RACUNA"), "HH:mm:ss")))
        xml.Append(DajElement("cbc:DueDate", ERacunGeneralDokument.DajDatum(RedakRacun("DATUM_PLACANJA"), "yyyy-MM-dd")))
        xml.Append(DajElement("cbc:Note", RedakRacun("KOMENTAR")))
        xml.Append(DajElement("cbc:DocumentCurrencyCode", RedakRacun("VALUTA")))

        ' The outer DajElement gets False because its value is already XML from the inner call. An
        ' empty inner value returns empty text, so the outer tag is dropped too.
        xml.Append("<cac:AccountingSupplierParty><cac:Party>" & DajElement("cac:PartyName", DajElement("cbc:Name", RedakRacun("NAZIV_SENDER")), False))
        xml.Append(ERacunGeneralDokument.DajPartyLegalEntity(RedakRacun("NAZIV_SENDER").ToString, RedakRacun("OIB_SENDER").ToString))
        xml.Append(DajElement("cac:Contact", DajElement("cbc:ElectronicMail", RedakRacun("MAIL_SENDER")), False) & "</cac:Party></cac:AccountingSupplierParty>")

        xml.Append("<cac:AccountingCustomerParty><cac:Party>")
        ' With no GLN the inner ID is empty, so the whole PartyIdentification is left out.
        xml.Append(DajElement("cac:PartyIdentification", DajElement("cbc:ID schemeID=""0088""", RedakRacun("GLN_PRIMATELJ")), False))
        xml.Append(DajElement("cac:PartyName", DajElement("cbc:Name", RedakRacun("NAZIV_PRIMATELJ")), False))
        ' The single address column is split by DajAdresaSubstring: True gives the street, which
        ' is trimmed here, and False gives the building number.
        xml.Append("<cac:PostalAddress>" & DajElement("cbc:StreetName", DajAdresaSubstring(adresa, True).Trim) & DajElement("cbc:BuildingNumber", DajAdresaSubstring(adresa, False)))
        xml.Append(DajElement("cbc:CityName", RedakRacun("SJEDISTE_PRIMATELJ")) & DajElement("cbc:PostalZone", RedakRacun("POSTA_PRIMATELJ")) & "</cac:PostalAddress>")
        xml.Append(ERacunGeneralDokument.DajPartyLegalEntity(RedakRacun("NAZIV_PRIMATELJ").ToString, RedakRacun("OIB_PRIMATELJ").ToString))
        xml.Append(DajElement("cac:Contact", DajElement("cbc:Name", RedakRacun("KONTAKT_PRIMATELJ")) & DajElement("cbc:ElectronicMail", RedakRacun("MAIL_PRIMATELJ")), False))
        xml.Append("</cac:Party></cac:AccountingCustomerParty>")

        xml.Append(DajElement("cac:Delivery", DajElement("cbc:ActualDeliveryDate", ERacunGeneralDokument.DajDatum(RedakRacun("DATUM_OTPREME"), "yyyy-MM-dd")), False))
        xml.Append("<cac:PaymentMeans><cbc:PaymentMeansCode>30</cbc:PaymentMeansCode>" & DajElement("cbc:PaymentDueDate", ERacunGeneralDokument.DajDatum(RedakRacun("DATUM_PLACANJA"), "yyyy-MM-dd")))
        ' MODEL and POZIV_NA_BROJ are joined by a space and trimmed. HR01 and 1-2026 give "HR01
        ' 1-2026"; two empty columns leave only a space, which trims to nothing, so PaymentID is
        ' left out.
        xml.Append(DajElement("cbc:PaymentID", (RedakRacun("MODEL").ToString & " " & RedakRacun("POZIV_NA_BROJ").ToString).Trim) & "</cac:PaymentMeans>")
        ' The allowance is always written, with 0.00 when POPUST is DBNull.
        xml.Append("<cac:AllowanceCharge><cbc:ChargeIndicator>false</cbc:ChargeIndicator><cbc:Amount" & valuta & DajIznos(RedakRacun("POPUST")) & "</cbc:Amount></cac:AllowanceCharge>")

        ' The document's TaxAmount comes from IZNOS_POREZA, not from adding the subtotals below,
        ' so the row must already hold the sum of the tax rows.
        xml.Append("<cac:TaxTotal><cbc:TaxAmount" & valuta & DajIznos(RedakRacun("IZNOS_POREZA")) & "</cbc:TaxAmount>")
        For Each porez As DataRow In redciPorezi
            xml.Append("<cac:TaxSubtotal><cbc:TaxableAmount" & valuta & DajIznos(porez("OPOREZIV_PROMET")) & "</cbc:TaxableAmount>")
            xml.Append("<cbc:TaxAmount" & valuta & DajIznos(porez("POREZ_UKUPNO")) & "</cbc:TaxAmount>" & DajTaxCategory("cac:TaxCategory", porez) & "</cac:TaxSubtotal>")
        Next
        xml.Append("</cac:TaxTotal><cac:LegalMonetaryTotal>")
        xml.Append("<cbc:TaxExclusiveAmount" & valuta & DajIznos(RedakRacun("IZNOS_BEZ_POREZA")) & "</cbc:TaxExclusiveAmount>")
        ' TaxInclusiveAmount and PayableAmount both take IZNOS_UKUPNO.
        xml.Append("<cbc:TaxInclusiveAmount" & valuta & DajIznos(RedakRacun("IZNOS_UKUPNO")) & "</cbc:TaxInclusiveAmount>")
        xml.Append("<cbc:AllowanceTotalAmount" & valuta & DajIznos(RedakRacun("POPUST")) & "</cbc:AllowanceTotalAmount>")
        xml.Append("<cbc:PayableAmount" & valuta & DajIznos(RedakRacun("IZNOS_UKUPNO")) & "</cbc:PayableAmount></cac:LegalMonetaryTotal>")

        For i As Integer = 0 To redciArtikla.Length - 1
            Dim artikal As DataRow = redciArtikla(i)
            xml.Append("<cac:InvoiceLine><cbc:ID>" & (i + 1).ToString & "</cbc:ID>")
            ' unitCode is the column that EDokumentPopuniMjeru fills. An empty one still writes
            ' the attribute, with an empty value.
            xml.Append("<cbc:InvoicedQuantity unitCode=""" & FormatXml(artikal("unitCode").ToString) & """>" & DajIznos(artikal("InvoicedQuantity")) & "</cbc:InvoicedQuantity>")
            xml.Append("<cbc:LineExtensionAmount" & valuta & DajIznos(artikal("LineExtensionAmount")) & "</cbc:LineExtensionAmount>")
            xml.Append("<cac:TaxTotal><cbc:TaxAmount" & valuta & DajIznos(artikal("TaxAmount")) & "</cbc:TaxAmount></cac:TaxTotal>")
            xml.Append("<cac:Item>" & DajElement("cbc:Name", artikal("Naziv")))
            ' An item whose GTIN is empty gets no StandardItemIdentification.
            xml.Append(DajElement("cac:StandardItemIdentification", DajElement("cbc:ID schemeID=""0160""", artikal("GTIN")), False))
            xml.Append(DajTaxCategory("cac:ClassifiedTaxCategory", artikal) & "</cac:Item>")
            xml.Append("<cac:Price><cbc:PriceAmount" & valuta & DajIznos(artikal("Cijena")) & "</cbc:PriceAmount></cac:Price></cac:InvoiceLine>")
        Next
        xml.Append("</Invoice></InvoiceEnvelope>")

        ' The main file and attachments follow the Invoice inside OutgoingInvoice. A DBNull
        ' Privitci becomes empty text through ToString and adds no attachment.
        xml.Append(ERacunGeneralDokument.DajAttachedDocumentEnvelope(RedakRacun("NAZIV_SENDER").ToString, RedakRacun("OIB_SENDER").ToString, RedakRacun("NAZIV_PRIMATELJ").ToString, RedakRacun("OIB_PRIMATELJ").ToString,
                                                                     RedakRacun("BROJ_RACUNA").ToString, RedakRacun("DATUM_RACUNA").ToString, RedakRacun("VRIJEME_RACUNA").ToString, RedakRacun("FULL_FILE_NAME").ToString, RedakRacun("Privitci").ToString))
        xml.Append("</OutgoingInvoice>")
        Return xml.ToString
    End Function

    ''' <summary>
    ''' The tax category of a tax or item row, with the columns that ERacuni.EDokumentPopuniPorez
    ''' fills.
    ''' </summary>
    Private Function DajTaxCategory(ByVal naziv As String, ByVal redak As DataRow) As String
        ' Tax rows and item rows share this markup, so both tables need CategoryID, CategoryName,
        ' POREZ_STOPA, XMLReason, SchemeName and SchemeTaxTypeCode. Percent is always written; the
        ' others only when not empty.
        Return "<" & naziv & ">" & DajElement("cbc:ID", redak("CategoryID")) & DajElement("cbc:Name", redak("CategoryName")) & "<cbc:Percent>" & DajIznos(redak("POREZ_STOPA")) & "</cbc:Percent>" &
            DajElement("cbc:TaxExemptionReason", redak("XMLReason")) & "<cac:TaxScheme>" & DajElement("cbc:ID", redak("SchemeName")) & DajElement("cbc:TaxTypeCode", redak("SchemeTaxTypeCode")) & "</cac:TaxScheme></" & naziv & ">"
    End Function

    ''' <summary>
    ''' The element with its value, or nothing when the value is empty. The value goes through
    ''' FormatXml unless it is already XML.
    ''' </summary>
    Private Function DajElement(ByVal naziv As String, ByVal vrijednost As Object, Optional ByVal tekst As Boolean = True) As String
        ' DBNull and empty text both give no element at all rather than an empty tag.
        Dim sadrzaj As String = If(IsDBNull(vrijednost), String.Empty, vrijednost.ToString)
        If sadrzaj.Length = 0 Then Return String.Empty
        ' Only the part before the first space closes the tag. "cbc:ID schemeID=""0088""" opens
        ' with its attribute and closes as </cbc:ID>.
        Return "<" & naziv & ">" & If(tekst, FormatXml(sadrzaj), sadrzaj) & "</" & naziv.Split(" "c)(0) & ">"
    End Function

    Private Function DajIznos(ByVal iznos As Object) As String
        ' DBNull counts as 0. The format keeps two to four decimals with a point in any culture:
        ' 25 gives 25.00, 10.05 gives 10.05, and 1.23456 gives 1.2346.
        Return CDec(If(IsDBNull(iznos), 0, iznos)).ToString("0.00##", Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
