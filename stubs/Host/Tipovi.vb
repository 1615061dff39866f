' Stand-in for the host program's Tipovi option types that eRacuniComm is handed: only the members
' it uses.
Namespace Tipovi

    Public Class OpcijeLokalno
    End Class

    Public Class OpcijeOperater
    End Class

    ''' <summary>The company's options: its OIB and the item column that holds the EAN.</summary>
    Public Class OpcijeTvrtka
        Public Property OIB As String
        Public Property eRacuniEANArtikliKolona As String
    End Class

End Namespace
