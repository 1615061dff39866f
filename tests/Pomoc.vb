Imports System.Data.SQLite
Imports System.IO

''' <summary>
''' Does the host's part for the tests: a company's database made from ERacuni.sql, its data
''' folder, Glavna with units and taxes, OpcijeTvrtka, and ERacuni built on them.
''' </summary>
Public Class Firma
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "eRacuniTest-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly ConnString As String
    Public ReadOnly Glavna As New Baza.Glavna
    Public ReadOnly Opcije As New Tipovi.OpcijeTvrtka With {.OIB = "12345678901", .eRacuniEANArtikliKolona = "Sifra"}
    Public ERacuni As eRacuniComm.ERacuni

    Public Sub New(Optional ByVal klijent As String = "")
        Directory.CreateDirectory(Folder)
        ConnString = NovaBaza(Folder)
        Glavna.TablaMjere.Rows.Add("kom", "H87")
        Glavna.TablaMjere.Rows.Add("kg", "KGM")
        Glavna.TablaMjere.Rows.Add("pak", "")
        Glavna.TablaPorezi.Rows.Add(1, "S", 25D, "")
        Glavna.TablaPorezi.Rows.Add(2, "E", 0D, "Oslobodeno po cl. 1")
        Glavna.TablaPorezi.Rows.Add(3, "O", 0D, "")
        Glavna.TablaPorezi.Rows.Add(4, "", 13D, "")
        ERacuni = New eRacuniComm.ERacuni("korisnik", "lozinka", ConnString, Path.Combine(Folder, "data"), klijent, Glavna, Opcije)
    End Sub

    Public Shared Function NovaBaza(ByVal folder As String) As String
        Dim conn As String = "Data Source=" & Path.Combine(folder, "firma.db")
        Using cn As New SQLiteConnection(conn)
            cn.Open()
            Using cmd As New SQLiteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ERacuni.sql")), cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Return conn
    End Function

    ''' <summary>Inserts a row into ERacuni as the host's earlier work would have left it.</summary>
    Public Sub Upisi(ByVal vrsta As Integer, ByVal status As Integer, ByVal electronicID As String, ByVal obrada As DateTime, ByVal sender As String, ByVal primatelj As String)
        Using cn As New SQLiteConnection(ConnString)
            cn.Open()
            Using cmd As New SQLiteCommand("INSERT INTO ERacuni (IDDokument, VrstaDokumenta, NazivSender, OIBSender, MailSender, NazivPrimatelj, OIBPrimatelj, MailPrimatelj, BrojDokumenta, DatumDokumenta, FileName, ElectronicID, StatusDokumenta, DatumObrade) VALUES (7, @v, @s, @so, @sm, @p, @po, @pm, '1/1/1', @d, 'r.pdf', @e, @st, @o)", cn)
                With cmd.Parameters
                    .AddWithValue("@v", vrsta) : .AddWithValue("@st", status) : .AddWithValue("@e", electronicID)
                    .AddWithValue("@o", obrada) : .AddWithValue("@d", obrada.Date.AddHours(9))
                    .AddWithValue("@s", sender) : .AddWithValue("@so", "OIB-" & sender) : .AddWithValue("@sm", sender & "@mail.hr")
                    .AddWithValue("@p", primatelj) : .AddWithValue("@po", "OIB-" & primatelj) : .AddWithValue("@pm", primatelj & "@mail.hr")
                End With
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
