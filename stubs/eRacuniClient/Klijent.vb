' Stand-in for the e-invoice service's command-line client and the service behind it, which can't
' be had here. It takes the client's arguments as eRacuniComm passes them and does the service's
' work on a local store folder: the folder that ERACUNI_STORE names, else "store" beside this exe.
' Each sent document is kept there as <ElectronicID>.xml, wrapped with its sender's and
' recipient's OIB, the time it was sent and its status (30 sent, 40 downloaded by the recipient).
Imports System.IO
Imports System.Xml

Module Klijent

    Private ReadOnly Argumenti As New Dictionary(Of String, String)
    Private Const DatumOblik As String = "yyyy-MM-ddTHH:mm:ss"

    Sub Main(ByVal args() As String)
        For i As Integer = 0 To args.Length - 1
            If args(i).StartsWith("-") Then
                Argumenti(args(i).Substring(1).ToLower) = If(i + 1 < args.Length AndAlso Not args(i + 1).StartsWith("-"), args(i + 1), String.Empty)
            End If
        Next
        Dim metoda As String = Argument("method")
        Directory.CreateDirectory(Argument("outputdir"))
        Try
            For Each obavezno As String In {"id", "pass", "oib"}
                If Argument(obavezno).Length = 0 Then Throw New Exception("Nedostaje -" & obavezno)
            Next
            Select Case metoda
                Case "send" : Posalji()
                Case "getstatus" : Statusi()
                Case "receive" : Preuzmi()
                Case Else : Throw New Exception("Nepoznata metoda " & metoda)
            End Select
        Catch ex As Exception
            If metoda = "send" Then
                Odgovor("response.xml", "<Response><Error>" & Security.SecurityElement.Escape(ex.Message) & "</Error><Id /><Date /></Response>")
            Else
                Odgovor("response.xml", "<Response>" & Security.SecurityElement.Escape("{"""":{""Value"":"""",""Messages"":[""" & ex.Message & """]}}") & "</Response>")
            End If
        End Try
    End Sub

    Private Function Argument(ByVal naziv As String) As String
        Return If(Argumenti.ContainsKey(naziv), Argumenti(naziv), String.Empty)
    End Function

    Private Function Spremiste() As String
        Dim folder As String = Environment.GetEnvironmentVariable("ERACUNI_STORE")
        If String.IsNullOrEmpty(folder) Then folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "store")
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>The stored documents of -oib's side: those it sent, or those sent to it, in the date range.</summary>
    Private Function Dokumenti(ByVal strana As String) As List(Of XmlDocument)
        Dim od As DateTime = DateTime.ParseExact(Argument("startdate"), DatumOblik, Globalization.CultureInfo.InvariantCulture)
        Dim [do] As DateTime = DateTime.ParseExact(Argument("enddate"), DatumOblik, Globalization.CultureInfo.InvariantCulture)
        Dim lista As New List(Of XmlDocument)
        For Each datoteka As String In Directory.GetFiles(Spremiste(), "*.xml").OrderBy(Function(d) CInt(Path.GetFileNameWithoutExtension(d)))
            Dim zapis As New XmlDocument
            zapis.Load(datoteka)
            Dim poslan As DateTime = DateTime.ParseExact(zapis.DocumentElement.GetAttribute("Datum"), DatumOblik, Globalization.CultureInfo.InvariantCulture)
            If zapis.DocumentElement.GetAttribute(strana) = Argument("oib") AndAlso poslan >= od AndAlso poslan <= [do] Then lista.Add(zapis)
        Next
        Return lista
    End Function

    Private Sub Odgovor(ByVal datoteka As String, ByVal xml As String)
        File.WriteAllText(Path.Combine(Argument("outputdir"), datoteka), "<?xml version=""1.0"" encoding=""utf-8""?>" & xml)
    End Sub

    ''' <summary>Keeps the document under the next ElectronicID, which it also adds to the document.</summary>
    Private Sub Posalji()
        Dim dokument As New XmlDocument
        dokument.Load(Argument("filename"))
        Dim primatelj As XmlNodeList = dokument.GetElementsByTagName("cac:ReceiverParty")
        If primatelj.Count = 0 Then Throw New Exception("Dokument nema primatelja")
        Dim id As Integer = Directory.GetFiles(Spremiste(), "*.xml").Select(Function(d) CInt(Path.GetFileNameWithoutExtension(d))).DefaultIfEmpty(0).Max() + 1
        Dim korijen As XmlElement = dokument.DocumentElement
        Dim electronicID As XmlElement = dokument.CreateElement("ElectronicID")
        electronicID.InnerText = id.ToString
        If korijen.Name = "OutgoingInvoice" Then
            korijen.AppendChild(electronicID)
        Else
            korijen.AppendChild(dokument.CreateElement("Receipt")).AppendChild(electronicID)
        End If

        Dim datum As String = Now.ToString(DatumOblik, Globalization.CultureInfo.InvariantCulture)
        Dim zapis As New XmlDocument
        zapis.AppendChild(zapis.CreateElement("Dokument"))
        With zapis.DocumentElement
            .SetAttribute("ElectronicID", id.ToString)
            .SetAttribute("Posiljatelj", Argument("oib"))
            .SetAttribute("Primatelj", primatelj(0)("cac:PartyLegalEntity")("cbc:CompanyID").InnerText)
            .SetAttribute("Datum", datum)
            .SetAttribute("Status", "30")
            .AppendChild(zapis.ImportNode(korijen, True))
        End With
        zapis.Save(Path.Combine(Spremiste(), id.ToString & ".xml"))
        Odgovor("response.xml", "<Response><Error /><Id>" & id.ToString & "</Id><Date>" & datum & "</Date></Response>")
    End Sub

    Private Sub Statusi()
        Dim xml As New Text.StringBuilder("<ArrayOfMerRacunStatus>")
        For Each zapis As XmlDocument In Dokumenti("Posiljatelj")
            xml.Append("<MerRacunStatus><ID>" & zapis.DocumentElement.GetAttribute("ElectronicID") & "</ID><Status>" & zapis.DocumentElement.GetAttribute("Status") & "</Status></MerRacunStatus>")
        Next
        Odgovor("data.xml", xml.Append("</ArrayOfMerRacunStatus>").ToString)
    End Sub

    ''' <summary>
    ''' Hands over the documents sent to -oib and marks them downloaded. An invoice comes wrapped in
    ''' OutgoingInvoicesData, whose namespace its content carries; a general document as it was sent.
    ''' </summary>
    Private Sub Preuzmi()
        Dim xml As New Text.StringBuilder("<ArrayOfInvoices>")
        For Each zapis As XmlDocument In Dokumenti("Primatelj")
            Dim dokument As XmlNode = zapis.DocumentElement.FirstChild
            If dokument.Name = "OutgoingInvoice" Then
                xml.Append("<OutgoingInvoicesData xmlns=""urn:eracuni:OutgoingInvoicesData"">" & dokument.OuterXml & "</OutgoingInvoicesData>")
            Else
                xml.Append(dokument.OuterXml)
            End If
            zapis.DocumentElement.SetAttribute("Status", "40")
            zapis.Save(Path.Combine(Spremiste(), zapis.DocumentElement.GetAttribute("ElectronicID") & ".xml"))
        Next
        Odgovor("invoicearray.xml", xml.Append("</ArrayOfInvoices>").ToString)
    End Sub

End Module
