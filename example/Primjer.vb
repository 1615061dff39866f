' The host's part, in short: two companies exchange an invoice and a general document through
' eRacuniComm and the client stand-in, then each prints its list.
Imports System.Data.SQLite
Imports System.IO
Imports eRacuniComm

Module Primjer

    ''' <summary>
    ''' Everything the example writes lives under this temp folder: both SQLite databases, both
    ''' company folders and the client's store.
    ''' </summary>
    Private ReadOnly Mapa As String = Path.Combine(Path.GetTempPath(), "eRacuniPrimjer")

    Sub Main()
        ' Starting from an empty folder also empties the client's store. The client numbers each
        ' send one above the highest file name in the store, so the two sends below get
        ' ElectronicID 1 and 2.
        If Directory.Exists(Mapa) Then Directory.Delete(Mapa, True)
        Directory.CreateDirectory(Mapa)
        ' The client reads ERACUNI_STORE to find its store. Set in this process, it reaches a
        ' client process started from here, so both companies use one store.
        Environment.SetEnvironmentVariable("ERACUNI_STORE", Path.Combine(Mapa, "store"))
        Dim baza1 As String = NovaBaza("firma1"), baza2 As String = NovaBaza("firma2")

        Dim glavna As New Baza.Glavna
        ' These rows match the "kom" unit and tax 1 passed to EDokumentPopuniMjeru and
        ' EDokumentPopuniPorez below.
        glavna.TablaMjere.Rows.Add("kom", "H87")
        glavna.TablaPorezi.Rows.Add(1, "S", 25D, "")
        ' eRacuniEANArtikliKolona names Sifra, the item column that the artikli table below
        ' carries for EDokumentPopuniGTIN.
        Dim opcije As New Tipovi.OpcijeTvrtka With {.OIB = "11111111111", .eRacuniEANArtikliKolona = "Sifra"}
        Dim eracuni As New ERacuni("prodavac", "tajna", baza1, Path.Combine(Mapa, "firma1"), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "eRacuniClient.exe"), glavna, opcije)
        Dim slanje As New ERacuniSlanjeRacuna(eracuni, baza1)

        Dim racun As String = Path.Combine(Mapa, "firma1", "OUT", "racun-1.pdf")
        File.WriteAllText(racun, "%PDF racun 1")
        File.WriteAllText(Path.Combine(Mapa, "firma1", "OUT", "specifikacija.txt"), "specifikacija")
        ' Values are positional, so their order must follow the column order of TablicaDokumenti.
        ' Dates and times go in as text, which DajDatum later reads with CDate.
        Dim redak As DataRow = slanje.TablicaDokumenti.Rows.Add(1, "Prodavac d.o.o.", "11111111111", "prodaja@prodavac.hr", "Kupac d.o.o.", "22222222222", "nabava@kupac.hr", "1-1-1",
                                                                Format(Now, "yyyy-MM-dd"), Format(Now, "HH:mm:ss"), "racun-1.pdf", racun, "HR01", "1-2026", "EUR", Format(Now.AddDays(15), "yyyy-MM-dd"),
                                                                Format(Now, "yyyy-MM-dd"), "Ilica 10", "3859999999999", "Zagreb", "10000", 0D, 100D, 25D, 125D, "Hvala", "Ana Anić")
        ' Several attachments would go in this one column, joined with ";".
        redak("Privitci") = Path.Combine(Mapa, "firma1", "OUT", "specifikacija.txt")

        Dim artikli As New DataTable
        artikli.Columns.Add("artikal") : artikli.Columns.Add("Sifra")
        ' The Nothing cells are left for the three calls below to fill.
        Dim artikal As DataRow = slanje.TablicaArtikli.Rows.Add(1, "Vijak", Nothing, 10D, Nothing, 10D, 100D, 25D)
        eracuni.EDokumentPopuniMjeru(artikal, "kom")
        eracuni.EDokumentPopuniPorez(artikal, 1)
        eracuni.EDokumentPopuniGTIN(artikal, artikli.Rows.Add("0", "3850000000001"))
        Dim porez As DataRow = slanje.TablicaPorezi.Rows.Add(1, 25D, 100D)
        eracuni.EDokumentPopuniPorez(porez, 1)

        eracuni.OcistiEDirektorij()
        ' Concatenation runs left to right, so TrenutniElectronicID is read after SaljiXMLInvoice
        ' has run and reports this send.
        Console.WriteLine("Račun poslan: " & slanje.SaljiXMLInvoice(redak, 1) & ", ElectronicID " & slanje.TrenutniElectronicID)
        Console.WriteLine("Dokument poslan: " & slanje.SaljiGeneralDokument("Prodavac d.o.o.", "11111111111", "prodaja@prodavac.hr", "Kupac d.o.o.", "22222222222", "nabava@kupac.hr", "UG-7",
                                                                            Format(Now, "yyyy-MM-dd"), Format(Now, "HH:mm:ss"), racun, "", 2, 0, 8, "") & ", ElectronicID " & slanje.TrenutniElectronicID)

        ' The same ERacuni now works for the buyer, with its own database and folder. The store
        ' named by ERACUNI_STORE stays shared, which is how the buyer receives what the seller
        ' sent.
        eracuni.PromijeniFirmu("kupac", "tajna", baza2, Path.Combine(Mapa, "firma2"))
        eracuni.DajDatumZadnjegPreuzimanja()
        ' odgovor starts as Nothing and is then handed to ObradiPreuzimanjeDokumenata, so
        ' PreuzmiDokumente is expected to fill it through its parameter.
        Dim odgovor As Xml.XmlDocument = Nothing
        eracuni.PreuzmiDokumente("22222222222", odgovor)
        eracuni.ObradiPreuzimanjeDokumenata(odgovor)
        Ispisi("Kupac d.o.o., primljeni dokumenti", eracuni)
        For Each datoteka As String In Directory.GetFiles(Path.Combine(Mapa, "firma2", "IN"), "*", SearchOption.AllDirectories)
            ' Cutting off Mapa and its separator prints each file's path relative to the example
            ' folder.
            Console.WriteLine("  datoteka " & datoteka.Substring(Mapa.Length + 1))
        Next

        eracuni.PromijeniFirmu("prodavac", "tajna", baza1, Path.Combine(Mapa, "firma1"))
        ' Back as the seller, odgovor is reused for the status reply. By now the client's store
        ' has marked both documents 40, after the buyer's receive.
        eracuni.AzurirajDokumente("11111111111", odgovor)
        eracuni.ObradiAzuriranjeDokumenata(odgovor)
        Ispisi("Prodavac d.o.o., poslani dokumenti", eracuni)
    End Sub

    Private Function NovaBaza(ByVal firma As String) As String
        ' The connection string, not a file path, is returned and handed to ERacuni as the
        ' company's database.
        Dim conn As String = "Data Source=" & Path.Combine(Mapa, firma & ".db")
        Using cn As New SQLiteConnection(conn)
            cn.Open()
            ' The whole ERacuni.sql script beside the exe runs as one command against the new
            ' database file.
            Call New SQLiteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ERacuni.sql")), cn).ExecuteNonQuery()
        End Using
        Return conn
    End Function

    Private Sub Ispisi(ByVal naslov As String, ByVal eracuni As ERacuni)
        Console.WriteLine(naslov & ":")
        For Each red As DataRow In eracuni.TablicaDokumenti.Rows
            Console.WriteLine("  " & red("BROJ_RACUNA").ToString & " | " & red("NAZIV_SENDER").ToString & " -> " & red("NAZIV_PRIMATELJ").ToString & " | ElectronicID " & red("ElectronicID").ToString &
                              " | status " & red("StatusDokumenta").ToString & " | " & red("FILE_NAME").ToString & " | privitci: " & red("Privitci").ToString)
        Next
    End Sub

End Module
