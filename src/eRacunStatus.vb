''' <summary>
''' Status codes of an e-document, as listed in ERacuni.TablicaStatusDokumenta.
''' </summary>
Public Enum eRacunStatus
    Slan = 30
End Enum
