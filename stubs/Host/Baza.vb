' Stand-in for the host program's Baza types that eRacuniComm is handed: only the members it uses.
Namespace Baza

    ''' <summary>The host's main data: its units of measure and its taxes.</summary>
    Public Class Glavna
        Public Property TablaMjere As New DataTable("Mjere")
        Public Property TablaPorezi As New DataTable("Porezi")

        Public Sub New()
            TablaMjere.Columns.Add("Naziv", GetType(String))
            TablaMjere.Columns.Add("XMLOznaka", GetType(String))
            TablaPorezi.Columns.Add("ID", GetType(Integer))
            TablaPorezi.Columns.Add("XMLOznaka", GetType(String))
            TablaPorezi.Columns.Add("StopaUkupno", GetType(Decimal))
            TablaPorezi.Columns.Add("XMLReason", GetType(String))
        End Sub
    End Class

    ''' <summary>The host's printing; eRacuniComm only holds a reference to it.</summary>
    Public Class Printanje
    End Class

End Namespace
