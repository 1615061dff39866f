Imports System.IO
Imports System.Xml

''' <summary>Job 5 and the XML that jobs 6 and 7 hand to the client.</summary>
Public Class EDokumentTests

    <Fact>
    Public Sub MjeraPadaNaH87BezXMLOznake()
        Dim f As New Firma
        ' ERacuniSlanjeRacuna is built only for its item table; the rows made from it are never
        ' added.
        Dim artikli As DataTable = New eRacuniComm.ERacuniSlanjeRacuna(f.ERacuni, f.ConnString).TablicaArtikli
        ' kg has its own XML code, while pak and an unknown unit both get H87, and each case
        ' returns True.
        For Each slucaj As String() In {({"kg", "KGM"}), ({"pak", "H87"}), ({"nema", "H87"})}
            Dim r As DataRow = artikli.NewRow
            Assert.True(f.ERacuni.EDokumentPopuniMjeru(r, slucaj(0)))
            Assert.Equal(slucaj(1), r("unitCode"))
        Next
    End Sub

    <Fact>
    Public Sub PorezTraziXMLOznakuIRazlogZaOiE()
        Dim f As New Firma
        Dim porezi As DataTable = New eRacuniComm.ERacuniSlanjeRacuna(f.ERacuni, f.ConnString).TablicaPorezi
        Dim r As DataRow = porezi.NewRow
        ' Tax 1 fills the whole standard-rated category and copies its 25 rate.
        Assert.True(f.ERacuni.EDokumentPopuniPorez(r, 1))
        Assert.Equal({"S", "PDV", "VAT", "StandardRated"}, {r("CategoryID"), r("CategoryName"), r("SchemeName"), r("SchemeTaxTypeCode")})
        Assert.Equal(25D, r("POREZ_STOPA"))
        r = porezi.NewRow
        ' Tax 2 is exempt: category E, with its reason in XMLReason and scheme FRE.
        Assert.True(f.ERacuni.EDokumentPopuniPorez(r, 2))
        Assert.Equal({"E", "Oslobođeno po čl. 1", "FRE"}, {r("CategoryID"), r("XMLReason"), r("SchemeName")})
        r = porezi.NewRow
        ' Tax 3 returns False yet has already written category O into the row, so False does not
        ' mean the row was left untouched.
        Assert.False(f.ERacuni.EDokumentPopuniPorez(r, 3))
        Assert.Equal("O", r("CategoryID"))
        ' Tax 4, and an ID with no tax at all, both return False.
        Assert.False(f.ERacuni.EDokumentPopuniPorez(porezi.NewRow, 4))
        Assert.False(f.ERacuni.EDokumentPopuniPorez(porezi.NewRow, 99))
    End Sub

    <Fact>
    Public Sub GTINSamoZaArtikal0Ili1()
        Dim f As New Firma
        Dim artikli As DataTable = New eRacuniComm.ERacuniSlanjeRacuna(f.ERacuni, f.ConnString).TablicaArtikli
        Dim proizvodi As New DataTable
        proizvodi.Columns.Add("artikal") : proizvodi.Columns.Add("Sifra")
        ' Every product row has Sifra 385, but only artikal 0 and 1 copy it into GTIN; artikal 2
        ' gives empty text.
        For Each slucaj As String() In {({"0", "385"}), ({"1", "385"}), ({"2", ""})}
            Dim r As DataRow = artikli.NewRow
            f.ERacuni.EDokumentPopuniGTIN(r, proizvodi.Rows.Add(slucaj(0), "385"))
            Assert.Equal(slucaj(1), r("GTIN"))
        Next
        Dim bezKolone As New DataTable
        bezKolone.Columns.Add("Sifra")
        Dim red As DataRow = artikli.NewRow
        ' A product table with no artikal column also gives an empty GTIN rather than an error.
        f.ERacuni.EDokumentPopuniGTIN(red, bezKolone.Rows.Add("385"))
        Assert.Equal("", red("GTIN"))
    End Sub

    <Fact>
    Public Sub ProvjerePartneraIStatusa()
        Dim e As eRacuniComm.ERacuni = New Firma().ERacuni
        Dim partneri As New DataTable
        For Each kolona As String In {"OIB", "Mail", "Adresa", "Mjesto", "Posta"}
            partneri.Columns.Add(kolona)
        Next
        Assert.True(e.ProvijeraERacuniPartner(partneri.Rows.Add("1", "a@b.hr", "Ilica 1", "Zagreb", "10000")))
        ' An empty mail fails the partner check, while Nothing for the partner passes.
        Assert.False(e.ProvijeraERacuniPartner(partneri.Rows.Add("1", "", "Ilica 1", "Zagreb", "10000")))
        Assert.True(e.ProvijeraERacuniPartner(Nothing))
        Dim dokument As DataRow = e.TablicaDokumenti.NewRow
        ' A row without an ElectronicID passes the status check; once one is set it fails.
        Assert.True(e.ProvijeraERacuniMozeStatus(dokument))
        dokument("ElectronicID") = "5"
        Assert.False(e.ProvijeraERacuniMozeStatus(dokument))
    End Sub

    <Fact>
    Public Sub XmlRacunaJeUBLSTockomIzbjegnutimTekstomIPrivitcima()
        Dim kultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' hr-HR writes decimals with a comma. Running under it shows the amounts still come out
        ' with a point. The old culture is restored in Finally so other tests are unaffected.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("hr-HR")
        Try
            Dim f As New Firma
            Dim slanje As New eRacuniComm.ERacuniSlanjeRacuna(f.ERacuni, f.ConnString)
            Dim privitak As String = Path.Combine(f.Podaci, "OUT", "spec.txt")
            File.WriteAllText(privitak, "specifikacija")
            Dim r As DataRow = f.Racun(slanje, 1, privitak)
            Dim xml As New XmlDocument
            ' Items are sorted by RBR, which fixes the InvoiceLine numbering.
            xml.LoadXml(New eRacuniComm.ERacunRacun().DajXmlRacunInvoice(r, slanje.TablicaArtikli.Select("", "RBR"), slanje.TablicaPorezi.Select()))
            Dim ns As New XmlNamespaceManager(xml.NameTable)
            ns.AddNamespace("i", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")
            ns.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
            ns.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
            Dim racun As XmlNode = xml.SelectSingleNode("/OutgoingInvoice/InvoiceEnvelope/i:Invoice", ns)
            ' Joins the text of every selected node with "|". A union path returns nodes in
            ' document order, not in the order the path lists them.
            Dim tekst = Function(put As String) String.Join("|", racun.SelectNodes(put, ns).Cast(Of XmlNode).Select(Function(n) n.InnerText))
            Assert.Equal("1-1-1|2026-03-10|10:15:00|2026-03-25", tekst("cbc:ID|cbc:IssueDate|cbc:IssueTime|cbc:DueDate"))
            Assert.Equal("Prodavac & sin d.o.o.", tekst("cac:AccountingSupplierParty/cac:Party/cac:PartyLegalEntity/cbc:RegistrationName"))
            Assert.Equal("Ulica kralja Tomislava|5a|Zagreb|10000", tekst("cac:AccountingCustomerParty/cac:Party/cac:PostalAddress/*"))
            ' Document order gives this sequence: TaxTotal's tax amount and taxable amount come
            ' before PayableAmount in LegalMonetaryTotal, though the path names PayableAmount
            ' first.
            Assert.Equal("250.13|1000.50|1250.63", tekst("cac:LegalMonetaryTotal/cbc:PayableAmount|cac:TaxTotal/cbc:TaxAmount|cac:TaxTotal/cac:TaxSubtotal/cbc:TaxableAmount"))
            Assert.Equal("KGM|H87", String.Join("|", racun.SelectNodes("cac:InvoiceLine/cbc:InvoicedQuantity/@unitCode", ns).Cast(Of XmlNode).Select(Function(n) n.Value)))
            ' Likewise the first line's GTIN, under Item, comes before its price. The second line
            ' has no GTIN, so only two values remain.
            Assert.Equal("3850000000001|10.05", tekst("cac:InvoiceLine[1]/cac:Price/cbc:PriceAmount|cac:InvoiceLine/cac:Item/cac:StandardItemIdentification/cbc:ID"))
            ' The values come from the single tax row through DajTaxCategory; Percent shows
            ' DajIznos's two decimals.
            Assert.Equal("S|25.00|VAT", tekst("cac:TaxTotal/cac:TaxSubtotal/cac:TaxCategory/cbc:ID|cac:TaxTotal/cac:TaxSubtotal/cac:TaxCategory/cbc:Percent|cac:TaxTotal/cac:TaxSubtotal/cac:TaxCategory/cac:TaxScheme/cbc:ID"))

            Dim prilozi As XmlNodeList = xml.SelectNodes("/OutgoingInvoice/AttachedDocumentEnvelope/AttachedDocument/cac:Attachment/cbc:EmbeddedDocumentBinaryObject", ns)
            ' The main PDF comes first, then the attachment, in the order
            ' DajAttachedDocumentEnvelope writes them.
            Assert.Equal({"racun-1.pdf", "spec.txt"}, prilozi.Cast(Of XmlElement).Select(Function(p) p.GetAttribute("filename")))
            Assert.Equal({"application/pdf", "text/plain"}, prilozi.Cast(Of XmlElement).Select(Function(p) p.GetAttribute("mimeCode")))
            ' The second attachment's base64 decodes back to the text written to spec.txt.
            Assert.Equal("specifikacija", Text.Encoding.UTF8.GetString(Convert.FromBase64String(prilozi(1).InnerText)))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = kultura
        End Try
    End Sub
End Class
