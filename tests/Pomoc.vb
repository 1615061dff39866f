Imports System.Data.SQLite
Imports System.IO

' The tests share the client's work folder in the user's documents and the host's globals in Module1.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does the host's part for the tests: a company's database made from ERacuni.sql, its data
''' folder, Glavna with units and taxes, OpcijeTvrtka, and ERacuni built on them with the client
''' stand-in.
''' </summary>
Public Class Firma
    Public Shared ReadOnly Klijent As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "eRacuniClient.exe")
    ''' <summary>
    ''' Field initializers run before the constructor body, so this new folder exists before
    ''' ConnString and Podaci are built on it; Podaci is not created here but by ERacuni, which
    ''' makes IN and OUT under it.
    ''' </summary>
    Public ReadOnly Folder As String = NoviFolder()
    Public ReadOnly Podaci As String = Path.Combine(Folder, "data")
    Public ReadOnly ConnString As String
    Public ReadOnly Glavna As New Baza.Glavna
    Public ReadOnly Opcije As Tipovi.OpcijeTvrtka
    ''' <summary>
    ''' Writable because NoviERacuni replaces it when a test needs the first load to see rows
    ''' written after construction.
    ''' </summary>
    Public ERacuni As eRacuniComm.ERacuni

    Public Sub New(Optional ByVal oib As String = "11111111111")
        ' eRacuniEANArtikliKolona names Sifra, the column of the product rows that Racun passes to
        ' EDokumentPopuniGTIN.
        Opcije = New Tipovi.OpcijeTvrtka With {.OIB = oib, .eRacuniEANArtikliKolona = "Sifra"}
        ConnString = "Data Source=" & Path.Combine(Folder, "firma.db")
        ' SQLite creates firma.db on the first Open, and the whole ERacuni.sql script runs in one
        ' call to build the schema.
        Using cn As New SQLiteConnection(ConnString)
            cn.Open()
            Call New SQLiteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ERacuni.sql")), cn).ExecuteNonQuery()
        End Using
        ' The units give codes for kom and kg and an empty code for pak; Racun uses kg and kom.
        Glavna.TablaMjere.Rows.Add("kom", "H87")
        Glavna.TablaMjere.Rows.Add("kg", "KGM")
        Glavna.TablaMjere.Rows.Add("pak", "")
        ' Taxes 1 to 4 give a 25% rate, an exemption with its reason text, category O at 0%, and
        ' 13% with no category; Racun uses only tax 1.
        Glavna.TablaPorezi.Rows.Add(1, "S", 25D, "")
        Glavna.TablaPorezi.Rows.Add(2, "E", 0D, "Oslobođeno po čl. 1")
        Glavna.TablaPorezi.Rows.Add(3, "O", 0D, "")
        Glavna.TablaPorezi.Rows.Add(4, "", 13D, "")
        ' Built last, so ERacuni starts with the schema in place and Glavna already filled.
        NoviERacuni()
    End Sub

    Public Shared Function NoviFolder() As String
        ' A GUID in N format is 32 hex digits, so each call makes a new folder under eRacuniTest
        ' in the temp path; CreateDirectory also makes any missing parents.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "eRacuniTest", Guid.NewGuid.ToString("N"))).FullName
    End Function

    Public Sub NoviERacuni()
        ERacuni = New eRacuniComm.ERacuni("korisnik", "lozinka", ConnString, Podaci, Klijent, Glavna, Opcije)
    End Sub

    ''' <summary>
    ''' Joins the named columns with |, turning DBNull into an empty part; ElectronicID 1 and
    ''' StatusDokumenta 30 give "1|30".
    ''' </summary>
    Public Shared Function Polja(ByVal r As DataRow, ByVal ParamArray kolone() As String) As String
        Return String.Join("|", kolone.Select(Function(k) r(k).ToString))
    End Function

    ''' <summary>A row of ERacuni as the host's earlier work would have left it.</summary>
    Public Sub Upisi(ByVal vrsta As Integer, ByVal status As Integer, ByVal electronicID As String, ByVal obrada As DateTime, ByVal sender As String, ByVal primatelj As String)
        Using cn As New SQLiteConnection(ConnString)
            cn.Open()
            ' IDDokument, BrojDokumenta and FileName are fixed; the caller chooses type, status,
            ' ElectronicID, processing time and the two names.
            Dim cmd As New SQLiteCommand("INSERT INTO ERacuni (IDDokument, VrstaDokumenta, NazivSender, OIBSender, MailSender, NazivPrimatelj, OIBPrimatelj, MailPrimatelj, BrojDokumenta, DatumDokumenta, FileName, ElectronicID, StatusDokumenta, DatumObrade) VALUES (7, @v, @s, @so, @sm, @p, @po, @pm, '1-1-1', @d, 'r.pdf', @e, @st, @o)", cn)
            With cmd.Parameters
                .AddWithValue("@v", vrsta) : .AddWithValue("@st", status) : .AddWithValue("@e", electronicID)
                ' DatumDokumenta is the processing day at 09:00.
                .AddWithValue("@o", obrada) : .AddWithValue("@d", obrada.Date.AddHours(9))
                .AddWithValue("@s", sender) : .AddWithValue("@so", "OIB-" & sender) : .AddWithValue("@sm", sender & "@mail.hr")
                .AddWithValue("@p", primatelj) : .AddWithValue("@po", "OIB-" & primatelj) : .AddWithValue("@pm", primatelj & "@mail.hr")
            End With
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' An invoice to Kupac d.o.o. (OIB 22222222222) as the host prepares it: the document row, one
    ''' item with a GTIN and one without, and one tax row, filled through ERacuni's EDokumentPopuni*.
    ''' </summary>
    Public Function Racun(ByVal slanje As eRacuniComm.ERacuniSlanjeRacuna, ByVal idDokument As Integer, ByVal privitci As String) As DataRow
        ' OUT is the folder ERacuni made under Podaci; the file text is read back after download
        ' to prove the content arrived.
        Dim datoteka As String = Path.Combine(Podaci, "OUT", "racun-" & idDokument & ".pdf")
        File.WriteAllText(datoteka, "%PDF racun " & idDokument)
        Dim r As DataRow = slanje.TablicaDokumenti.NewRow
        ' These columns are set to empty so none is left as DBNull.
        For Each kolona As String In {"MODEL", "POZIV_NA_BROJ", "DATUM_OTPREME", "GLN_PRIMATELJ", "KONTAKT_PRIMATELJ", "StariElectronicID"}
            r(kolona) = String.Empty
        Next
        r("IDDokument") = idDokument : r("BROJ_RACUNA") = idDokument & "-1-1" : r("DATUM_RACUNA") = "2026-03-10" : r("VRIJEME_RACUNA") = "10:15:00"
        r("NAZIV_SENDER") = "Prodavac & sin d.o.o." : r("OIB_SENDER") = Opcije.OIB : r("MAIL_SENDER") = "prodaja@prodavac.hr"
        r("NAZIV_PRIMATELJ") = "Kupac d.o.o." : r("OIB_PRIMATELJ") = "22222222222" : r("MAIL_PRIMATELJ") = "nabava@kupac.hr"
        r("ADRESA_PRIMATELJ") = "Ulica kralja Tomislava 5a" : r("SJEDISTE_PRIMATELJ") = "Zagreb" : r("POSTA_PRIMATELJ") = "10000"
        r("FULL_FILE_NAME") = datoteka : r("FILE_NAME") = Path.GetFileName(datoteka) : r("Privitci") = privitci : r("VALUTA") = "EUR"
        ' The tax is 25% of 1000.5, that is 250.125, rounded to 250.13, and 1000.5 plus 250.13
        ' gives the total 1250.63.
        r("DATUM_PLACANJA") = "2026-03-25" : r("POPUST") = 0D : r("IZNOS_BEZ_POREZA") = 1000.5D : r("IZNOS_POREZA") = 250.13D : r("IZNOS_UKUPNO") = 1250.63D
        slanje.TablicaDokumenti.Rows.Add(r)
        Dim proizvodi As New DataTable
        proizvodi.Columns.Add("artikal") : proizvodi.Columns.Add("Sifra")
        ' The last value of each item is its RBR: item 1 gets unit kg and item 2 kom, both tax 1,
        ' and a product row whose Sifra is 385000000000 followed by the RBR.
        For Each artikal As DataRow In {slanje.TablicaArtikli.Rows.Add(idDokument, "Vijak", Nothing, 10.05D, Nothing, 100D, 1000.5D, 250.13D, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 1),
                                       slanje.TablicaArtikli.Rows.Add(idDokument, "Usluga", Nothing, 0D, Nothing, 1D, 0D, 0D, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 2)}
            ERacuni.EDokumentPopuniMjeru(artikal, If(artikal("RBR") = 1, "kg", "kom"))
            ERacuni.EDokumentPopuniPorez(artikal, 1)
            ERacuni.EDokumentPopuniGTIN(artikal, proizvodi.Rows.Add(If(artikal("RBR") = 1, "0", "2"), "385000000000" & artikal("RBR")))
        Next
        ' The document's tax row, 250.13 on a base of 1000.5, is filled for tax 1 like the items.
        ERacuni.EDokumentPopuniPorez(slanje.TablicaPorezi.Rows.Add(idDokument, 250.13D, 1000.5D), 1)
        Return r
    End Function
End Class
