Imports System.IO

''' <summary>Jobs 1 to 4: the list for the date range, its filters, another company, the code lists.</summary>
Public Class ListaTests

    ''' <summary>
    ''' Reads ElectronicID from every loaded row, sorted as text, and joins them with commas, so
    ''' rows 101 and 102 give "101,102" and an empty list gives an empty string.
    ''' </summary>
    Private Shared Function Ids(ByVal e As eRacuniComm.ERacuni) As String
        Return String.Join(",", e.TablicaDokumenti.Select("", "ElectronicID").Select(Function(r) r("ElectronicID").ToString))
    End Function

    <Fact>
    Public Sub NoviERacuniUcitavaListuRasponaSPartnerom()
        Dim f As New Firma
        ' Rows 101 and 102 are dated now and 103 a year ago; only the first two are expected, so
        ' the range a new ERacuni loads must leave out a year-old row.
        f.Upisi(1, 30, "101", Now, "Moja", "Kupac")
        f.Upisi(-2, 40, "102", Now, "Dobavljac", "Moja")
        f.Upisi(1, 30, "103", Now.AddYears(-1), "Moja", "Stari")
        ' The ERacuni made in the Firma constructor was built before these rows existed, so a new
        ' one is needed for its first load to see them.
        f.NoviERacuni()
        Assert.Equal("101,102", Ids(f.ERacuni))
        Assert.True(Directory.Exists(Path.Combine(f.Podaci, "IN")) AndAlso Directory.Exists(Path.Combine(f.Podaci, "OUT")))
        Dim poslan As DataRow = f.ERacuni.TablicaDokumenti.Select("ElectronicID = '101'")(0)
        Dim primljen As DataRow = f.ERacuni.TablicaDokumenti.Select("ElectronicID = '102'")(0)
        ' For the sent row the partner columns hold the recipient, and for the received row (type
        ' -2) the sender, with OIB and mail as Upisi derives them from the name.
        Assert.Equal({"Kupac", "OIB-Kupac", "Kupac@mail.hr"}, {poslan("KolonaNaziv"), poslan("KolonaOIB"), poslan("KolonaMail")})
        Assert.Equal({"Dobavljac", "OIB-Dobavljac", "Dobavljac@mail.hr"}, {primljen("KolonaNaziv"), primljen("KolonaOIB"), primljen("KolonaMail")})
        Assert.Equal(Now.Date.AddHours(9), primljen("DatumDokumenta"))
        ' The text columns are expected to come from DatumDokumenta: the time 09:00:00 that Upisi
        ' stored, and the day as yyyy-MM-dd.
        Assert.Equal({"09:00:00", Now.ToString("yyyy-MM-dd")}, {primljen("VRIJEME_RACUNA"), primljen("DATUM_RACUNA")})
    End Sub

    <Fact>
    Public Sub FilteriSuzavajuListu()
        Dim f As New Firma
        f.Upisi(1, 30, "101", #3/10/2025 8:00:00 AM#, "Moja", "Kupac Ana")
        f.Upisi(-2, 40, "202", #3/31/2025 11:00:00 PM#, "Dobavljac Bero", "Moja")
        f.Upisi(8, 40, "303", #4/1/2025 8:00:00 AM#, "Moja", "Cvjetko")
        Dim e As eRacuniComm.ERacuni = f.ERacuni
        Dim promjene As Integer
        ' Setting a date bound or VrstaPregled raises FilterPromijenjen, and the handler counts it
        ' and reloads, so the asserts after those setters need no Popuni of their own.
        AddHandler e.FilterPromijenjen, Sub()
                                            promjene += 1
                                            e.Popuni()
                                        End Sub
        ' Row 101 is at 08:00 on the first day and row 202 at 23:00 on the last, both outside
        ' these times, yet both are expected, so the bounds must be compared by day alone; row
        ' 303, a day later, stays out.
        e.DatumOd = #3/10/2025 11:00:00 PM#
        e.DatumDo = #3/31/2025 1:00:00 AM#
        Assert.Equal("101,202", Ids(e))
        ' 1 keeps only the received row 202 and 0 only the sent row 101.
        e.VrstaPregled = 1
        Assert.Equal("202", Ids(e))
        e.VrstaPregled = 0
        Assert.Equal("101", Ids(e))
        e.VrstaPregled = -1
        Assert.Equal(5, promjene)

        ' The text filters match part of a value regardless of case and raise no event, so Popuni
        ' is called by hand, and CistiFilter clears each one before the next.
        For Each filter As Action In {Sub() e.FilterPrimatelj = "ana", Sub() e.FilterOIB = "OIB-Kup", Sub() e.FilterMail = "a@m", Sub() e.FilterElectronicID = "10"}
            filter()
            e.Popuni()
            Assert.Equal("101", Ids(e))
            e.CistiFilter()
        Next
        e.FilterMail = "bero%@"
        e.FilterStatusDokumenta = 40
        e.Popuni()
        Assert.Equal("202", Ids(e))
        ' The list stays at 202 after CistiFilter, so at least one of the two filters set above
        ' must survive it, and the count stays at five because none of these calls raised the
        ' event.
        e.CistiFilter()
        e.Popuni()
        Assert.Equal("202", Ids(e))
        Assert.Equal(5, promjene)

        ' This call returns row 303, which lies outside the date range and has type 8, so it does
        ' not keep to the range set above.
        e.Popuni(3)
        Assert.Equal("303", Ids(e))
    End Sub

    <Fact>
    Public Sub PromijeniFirmuUcitavaDruguBazuIFolder()
        Dim prva As New Firma, druga As New Firma
        prva.Upisi(1, 30, "101", Now, "Prva", "Kupac")
        druga.Upisi(1, 30, "202", Now, "Druga", "Kupac")
        Dim folder As String = Path.Combine(druga.Folder, "nova")
        ' The list, the root folder with its IN subfolder, and the user name must all follow the
        ' second company's connection and folder.
        prva.ERacuni.PromijeniFirmu("drugi", "tajna", druga.ConnString, folder)
        Assert.Equal("202", Ids(prva.ERacuni))
        Assert.Equal(folder, prva.ERacuni.PutDoRootDirektorija)
        Assert.True(Directory.Exists(Path.Combine(folder, "IN")))
        Assert.Equal("drugi", prva.ERacuni.eUserName)
    End Sub

    <Fact>
    Public Sub SifrarniciNoseKodoveNaKojeSeOslanjajuPoslovi()
        Dim e As eRacuniComm.ERacuni = New Firma().ERacuni
        Assert.Equal("Poslan", e.TablicaStatusDokumenta.Select("ID = 30")(0)("Naziv"))
        ' Every type whose name starts with Ulazni must have an ID below -1, as the -2 used by
        ' Upisi does.
        Assert.All(e.TablicaVrstaDokumenta.Select("Naziv LIKE 'Ulazni*'"), Sub(r) Assert.True(CInt(r("ID")) < -1))
        Assert.Equal({-1, 0, 1}, e.TablicaVrstaPregled.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))))
        Assert.Single(e.TablicaQuantityCode.Select("Code = 'H87'"))
        Assert.Equal({"S", "E", "O", "B"}, e.TablicaTaxType.Rows.Cast(Of DataRow).Select(Function(r) r("CategoryID").ToString))
        Assert.Equal(3, e.TablicaEANKolona.Rows.Count)
    End Sub
End Class
