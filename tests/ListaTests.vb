Public Class ListaTests
    <Fact>
    Public Sub PopuniUcitavaDokumenteRaspona()
        Dim f As New Firma
        f.Upisi(1, 30, "101", Now, "Moja", "Kupac")
        f.Upisi(-2, 40, "102", Now, "Dobavljac", "Moja")
        f.ERacuni.Popuni()
        Dim t As DataTable = f.ERacuni.TablicaDokumenti
        Assert.Equal(2, t.Rows.Count)
        For Each c As DataColumn In t.Columns
            Console.WriteLine(c.ColumnName & " = " & t.Rows(0)(c).ToString & " | " & t.Rows(1)(c).ToString)
        Next
    End Sub
End Class
