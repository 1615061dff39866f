Imports System.IO
Imports System.Xml

''' <summary>
''' Jobs 6 to 10 through the client stand-in: the seller (OIB 11111111111) sends to the buyer
''' (Kupac d.o.o., OIB 22222222222). The buyer is made first: the seller's ERacuni then holds
''' the host's OpcijeTvrtka that the invoice is sent under.
''' </summary>
Public Class RazmjenaTests
    Private ReadOnly kupac As New Firma("22222222222")
    Private ReadOnly prodavac As New Firma
    Private ReadOnly slanje As New eRacuniComm.ERacuniSlanjeRacuna(prodavac.ERacuni, prodavac.ConnString)

    Public Sub New()
        ' Each test sets ERACUNI_STORE to a new empty folder before anything is sent, and every
        ' test expects the first ElectronicID to be 1.
        Environment.SetEnvironmentVariable("ERACUNI_STORE", Firma.NoviFolder())
        prodavac.ERacuni.OcistiEDirektorij()
    End Sub

    ''' <summary>
    ''' Sends ugovor.pdf from the seller's OUT folder as number UG-id with type 8; a non-empty
    ''' stariElectronicID names the document it replaces.
    ''' </summary>
    Private Function PosaljiDokument(ByVal idDokument As Integer, Optional ByVal stariElectronicID As String = "") As Boolean
        Dim datoteka As String = Path.Combine(prodavac.Podaci, "OUT", "ugovor.pdf")
        File.WriteAllText(datoteka, "%PDF ugovor")
        Return slanje.SaljiGeneralDokument("Prodavac & sin d.o.o.", "11111111111", "prodaja@prodavac.hr", "Kupac d.o.o.", "22222222222", "nabava@kupac.hr", "UG-" & idDokument,
                                           "2026-03-11", "08:30:00", datoteka, "", idDokument, 0, 8, stariElectronicID)
    End Function

    ''' <summary>
    ''' PreuzmiDokumente fills odgovor through its ByRef argument, ObradiPreuzimanjeDokumenata
    ''' stores what it holds, and the raw answer is returned for counting.
    ''' </summary>
    Private Function Preuzmi() As XmlDocument
        Dim odgovor As XmlDocument = Nothing
        kupac.ERacuni.PreuzmiDokumente("22222222222", odgovor)
        kupac.ERacuni.ObradiPreuzimanjeDokumenata(odgovor)
        Return odgovor
    End Function

    ''' <summary>
    ''' Reloads from the database first, so the asserts check what was stored and not only the rows
    ''' in memory; rows are ordered by ID.
    ''' </summary>
    Private Shared Function Baza(ByVal f As Firma) As DataRow()
        f.ERacuni.Popuni()
        Return f.ERacuni.TablicaDokumenti.Select("", "ID")
    End Function

    <Fact>
    Public Sub SaljiXMLInvoiceBiljeziPrihvaceniRacun()
        Dim r As DataRow = prodavac.Racun(slanje, 5, "")
        Assert.True(slanje.SaljiXMLInvoice(r, 1))
        Assert.Equal("1", slanje.TrenutniElectronicID)
        ' Sending marks the host's row as sent and adds the document to the seller's loaded list
        ' before any reload.
        Assert.Equal(1, r("POSLANO"))
        Dim redak As DataRow = prodavac.ERacuni.TablicaDokumenti.Rows(0)
        Assert.Equal("1|30|1|5|racun-5.pdf", Firma.Polja(redak, "ElectronicID", "StatusDokumenta", "VrstaDokumenta", "IDDokument", "FILE_NAME"))
        Dim zapis As DataRow = Baza(prodavac).Single
        Assert.Equal("1|30|Kupac d.o.o.|5-1-1|2026-03-10|10:15:00", Firma.Polja(zapis, "ElectronicID", "StatusDokumenta", "KolonaNaziv", "BROJ_RACUNA", "DATUM_RACUNA", "VRIJEME_RACUNA"))
    End Sub

    <Fact>
    Public Sub SaljiGeneralDokumentBiljeziDokument()
        Assert.True(PosaljiDokument(7))
        Dim zapis As DataRow = Baza(prodavac).Single
        Assert.Equal("1|30|8|7|ugovor.pdf|UG-7", Firma.Polja(zapis, "ElectronicID", "StatusDokumenta", "VrstaDokumenta", "IDDokument", "FILE_NAME", "BROJ_RACUNA"))
    End Sub

    <Fact>
    Public Sub PonovnoSlanjeZamjenjujeStariDokument()
        Assert.True(PosaljiDokument(7))
        ' Resending with old ID 1 yields ID 2, and ID 1 is gone both from the loaded list and from
        ' the database.
        Assert.True(PosaljiDokument(7, "1"))
        Assert.Equal("2", prodavac.ERacuni.TablicaDokumenti.Rows.Cast(Of DataRow).Single()("ElectronicID"))
        Assert.Equal("2", Baza(prodavac).Single()("ElectronicID"))
    End Sub

    <Fact>
    Public Sub AzuriranjeStatusaNakonPreuzimanja()
        Assert.True(slanje.SaljiXMLInvoice(prodavac.Racun(slanje, 5, ""), 1))
        Assert.True(PosaljiDokument(7))
        Dim odgovor As XmlDocument = Nothing
        ' Before the buyer downloads anything, both documents stay at status 30.
        prodavac.ERacuni.AzurirajDokumente("11111111111", odgovor)
        prodavac.ERacuni.ObradiAzuriranjeDokumenata(odgovor)
        Assert.Equal("30,30", String.Join(",", Baza(prodavac).Select(Function(r) r("StatusDokumenta"))))

        ' The buyer's download is what moves the seller's documents to status 40 on the next
        ' update.
        Preuzmi()
        prodavac.ERacuni.AzurirajDokumente("11111111111", odgovor)
        prodavac.ERacuni.ObradiAzuriranjeDokumenata(odgovor)
        ' This checks the loaded list before Baza reloads it, so ObradiAzuriranjeDokumenata must
        ' change the rows in memory as well.
        Assert.Equal("40,40", String.Join(",", prodavac.ERacuni.TablicaDokumenti.Select("", "ID").Select(Function(r) r("StatusDokumenta"))))
        Dim azuriran As DataRow = prodavac.ERacuni.TablicaAzurirani.Rows.Cast(Of DataRow).Single
        ' TablicaAzurirani holds a single row, for the invoice: ElectronicID 1, IDDokument 5,
        ' status 40.
        Assert.Equal({1, 5, 40}, azuriran.ItemArray)
        Assert.Equal("40,40", String.Join(",", Baza(prodavac).Select(Function(r) r("StatusDokumenta"))))
    End Sub

    <Fact>
    Public Sub PreuzimanjeSpremaDatotekeIBiljeziPosiljatelja()
        ' The two attachments share the name spec.txt in different folders.
        Dim spec1 As String = Path.Combine(prodavac.Folder, "a", "spec.txt"), spec2 As String = Path.Combine(prodavac.Folder, "b", "spec.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(spec1)) : File.WriteAllText(spec1, "prva")
        Directory.CreateDirectory(Path.GetDirectoryName(spec2)) : File.WriteAllText(spec2, "druga")
        Assert.True(slanje.SaljiXMLInvoice(prodavac.Racun(slanje, 5, spec1 & ";" & spec2), 1))
        Assert.True(PosaljiDokument(7))
        kupac.ERacuni.DajDatumZadnjegPreuzimanja()
        Assert.Null(kupac.ERacuni.DatumZadnjePreuzimanje)

        Preuzmi()
        Dim ulaz As String = Path.Combine(kupac.Podaci, "IN")
        Assert.Equal("%PDF racun 5", File.ReadAllText(Path.Combine(ulaz, "1", "racun-5.pdf")))
        ' Files land in IN under a folder named by ElectronicID, attachments in its ATT subfolder,
        ' and the second spec.txt becomes spec(1).txt.
        Assert.Equal({"prva", "druga"}, {File.ReadAllText(Path.Combine(ulaz, "1", "ATT", "spec.txt")), File.ReadAllText(Path.Combine(ulaz, "1", "ATT", "spec(1).txt"))})
        Assert.Equal("%PDF ugovor", File.ReadAllText(Path.Combine(ulaz, "2", "ugovor.pdf")))
        Dim zapisi As DataRow() = Baza(kupac)
        Assert.Equal(2, zapisi.Length)
        ' On the buyer's side the invoice is type -2 at status 40, with the seller in the partner
        ' columns and the attachment names joined by ;.
        Assert.Equal("1|-2|40|Prodavac & sin d.o.o.|11111111111|prodaja@prodavac.hr|5-1-1|racun-5.pdf|spec.txt;spec(1).txt|10:15:00",
                     Firma.Polja(zapisi(0), "ElectronicID", "VrstaDokumenta", "StatusDokumenta", "KolonaNaziv", "KolonaOIB", "KolonaMail", "BROJ_RACUNA", "FILE_NAME", "Privitci", "VRIJEME_RACUNA"))
        Assert.Equal("2|Prodavac & sin d.o.o.|11111111111|UG-7|ugovor.pdf|2026-03-11", Firma.Polja(zapisi(1), "ElectronicID", "KolonaNaziv", "KolonaOIB", "BROJ_RACUNA", "FILE_NAME", "DATUM_RACUNA"))

        kupac.ERacuni.DajDatumZadnjegPreuzimanja()
        ' The last download date is the DatumObrade of the later document, ElectronicID 2.
        Assert.Equal(CDate(zapisi(1)("DatumObrade")), kupac.ERacuni.DatumZadnjePreuzimanje.Value)
        ' A second download still returns both documents, but the database keeps two rows, so
        ' stored documents are not added again.
        Assert.Equal(2, Preuzmi().DocumentElement.ChildNodes.Count)
        Assert.Equal(2, Baza(kupac).Length)
    End Sub

    <Fact>
    Public Sub GreskaPosluziteljaSeBaca()
        kupac.ERacuni.eUserName = ""
        Dim odgovor As XmlDocument = Nothing
        ' An empty user name must make both calls throw an Exception carrying "Nedostaje -id"; for
        ' AzurirajDokumente that text ends the message after a line break.
        Assert.Contains("Nedostaje -id", Assert.Throws(Of Exception)(Sub() kupac.ERacuni.PreuzmiDokumente("22222222222", odgovor)).Message)
        Assert.EndsWith(vbCrLf & "Nedostaje -id", Assert.Throws(Of Exception)(Sub() kupac.ERacuni.AzurirajDokumente("22222222222", odgovor)).Message)
    End Sub

    <Fact>
    Public Sub PrivitakBezImenaSeNePreuzima()
        Dim xml As New XmlDocument
        ' Builds invoice XML with ERacunRacun, gives it ElectronicID 9, and removes the filename
        ' attribute from its first embedded file.
        xml.LoadXml(New eRacuniComm.ERacunRacun().DajXmlRacunInvoice(prodavac.Racun(slanje, 5, ""), slanje.TablicaArtikli.Select(), slanje.TablicaPorezi.Select()))
        xml.DocumentElement.AppendChild(xml.CreateElement("ElectronicID")).InnerText = "9"
        CType(xml.GetElementsByTagName("cbc:EmbeddedDocumentBinaryObject")(0), XmlElement).RemoveAttribute("filename")
        Dim paket As New XmlDocument
        ' Wrapped in ArrayOfInvoices and a namespaced OutgoingInvoicesData element, then passed
        ' straight to ObradiPreuzimanjeDokumenata without PreuzmiDokumente.
        paket.LoadXml("<ArrayOfInvoices><OutgoingInvoicesData xmlns=""urn:eracuni:OutgoingInvoicesData"">" & xml.DocumentElement.OuterXml & "</OutgoingInvoicesData></ArrayOfInvoices>")
        kupac.ERacuni.ObradiPreuzimanjeDokumenata(paket)
        ' Without a file name the document is skipped: no row in memory, no IN folder for ID 9,
        ' nothing in the database.
        Assert.Equal(0, kupac.ERacuni.TablicaDokumenti.Rows.Count)
        Assert.False(Directory.Exists(Path.Combine(kupac.Podaci, "IN", "9")))
        Assert.Empty(Baza(kupac))
    End Sub
End Class
