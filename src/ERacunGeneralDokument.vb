''' <summary>
''' Builds the XML of a general document that ERacuniSlanjeRacuna hands to the e-invoice client:
''' the sender, the recipient and the document number in Header, and the main file with its
''' attachments in GeneralDocument.
''' </summary>
Public Class ERacunGeneralDokument

    ''' <summary>
    ''' Declares the cac and cbc prefixes on the root. ERacunRacun puts the same declaration on
    ''' OutgoingInvoice, so the AttachedDocumentEnvelope both classes share resolves its prefixes in
    ''' either document.
    ''' </summary>
    Friend Const XmlNamespaces As String = "xmlns:cac=""urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"" " &
        "xmlns:cbc=""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"""

    ''' <summary>
    ''' Header holds only OIBs, mails and the number; the company names appear only in the
    ''' AttachedDocument parties.
    ''' </summary>
    Public Function DajXmlGeneralDocument(ByVal NAZIV_SENDER As String, ByVal OIB_SENDER As String, ByVal MAIL_SENDER As String, ByVal NAZIV_PRIMATELJ As String, ByVal OIB_PRIMATELJ As String, ByVal MAIL_PRIMATELJ As String, ByVal BROJ_RACUNA As String, ByVal DATUM_RACUNA As String, ByVal VRIJEME_RACUNA As String, ByVal FULL_FILE_NAME As String, ByVal _Privitci As String) As String
        Dim xml As New System.Text.StringBuilder
        xml.Append("<?xml version=""1.0"" encoding=""utf-8""?>")
        xml.Append("<OutgoingDocumentsData " & XmlNamespaces & "><Header>")
        ' Header elements are written even when a value is empty, unlike the elements ERacunRacun
        ' builds through DajElement.
        xml.Append("<Sender><cbc:CompanyID>" & FormatXml(OIB_SENDER) & "</cbc:CompanyID><cbc:ElectronicMail>" & FormatXml(MAIL_SENDER) & "</cbc:ElectronicMail></Sender>")
        xml.Append("<Recipient><cbc:CompanyID>" & FormatXml(OIB_PRIMATELJ) & "</cbc:CompanyID><cbc:ElectronicMail>" & FormatXml(MAIL_PRIMATELJ) & "</cbc:ElectronicMail></Recipient>")
        ' The document number appears here as DocumentID and again as cbc:ID in every
        ' AttachedDocument.
        xml.Append("<DocumentWorkflow><DocumentID>" & FormatXml(BROJ_RACUNA) & "</DocumentID></DocumentWorkflow>")
        xml.Append("</Header><GeneralDocument>")
        xml.Append(DajAttachedDocumentEnvelope(NAZIV_SENDER, OIB_SENDER, NAZIV_PRIMATELJ, OIB_PRIMATELJ, BROJ_RACUNA, DATUM_RACUNA, VRIJEME_RACUNA, FULL_FILE_NAME, _Privitci))
        xml.Append("</GeneralDocument></OutgoingDocumentsData>")
        Return xml.ToString
    End Function

    ''' <summary>
    ''' One AttachedDocument for the main file and one for each file in Privitci (paths joined
    ''' with ";"), each embedding its file as base64.
    ''' </summary>
    Friend Shared Function DajAttachedDocumentEnvelope(ByVal NAZIV_SENDER As String, ByVal OIB_SENDER As String, ByVal NAZIV_PRIMATELJ As String, ByVal OIB_PRIMATELJ As String, ByVal BROJ_RACUNA As String, ByVal DATUM_RACUNA As String, ByVal VRIJEME_RACUNA As String, ByVal FULL_FILE_NAME As String, ByVal _Privitci As String) As String
        Dim xml As New System.Text.StringBuilder("<AttachedDocumentEnvelope>")
        ' The main file always comes first. The envelope therefore holds at least one
        ' AttachedDocument and so a cac:ReceiverParty, which the client reads the recipient's OIB
        ' from when it sends.
        Dim datoteke As New Collections.Generic.List(Of String) From {FULL_FILE_NAME}
        ' Empty entries are dropped: "a.pdf;;b.txt" adds a.pdf and b.txt, and an empty string adds
        ' nothing.
        If _Privitci IsNot Nothing Then datoteke.AddRange(_Privitci.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries))
        For Each datoteka As String In datoteke
            ' Each file gets a full AttachedDocument that repeats the number, date, time and both
            ' parties; only the attachment differs.
            xml.Append("<AttachedDocument><cbc:ID>" & FormatXml(BROJ_RACUNA) & "</cbc:ID>")
            xml.Append("<cbc:IssueDate>" & DajDatum(DATUM_RACUNA, "yyyy-MM-dd") & "</cbc:IssueDate>")
            xml.Append("<cbc:IssueTime>" & DajDatum(VRIJEME_RACUNA, "HH:mm:ss") & "</cbc:IssueTime>")
            xml.Append("<cac:SenderParty>" & DajPartyLegalEntity(NAZIV_SENDER, OIB_SENDER) & "</cac:SenderParty>")
            xml.Append("<cac:ReceiverParty>" & DajPartyLegalEntity(NAZIV_PRIMATELJ, OIB_PRIMATELJ) & "</cac:ReceiverParty>")
            ' Whatever DajMimeType returns is placed directly before filename. Only the file name,
            ' not its folder, goes into the attribute.
            xml.Append("<cac:Attachment><cbc:EmbeddedDocumentBinaryObject " & DajMimeType(datoteka) & "filename=""" & FormatXml(IO.Path.GetFileName(datoteka)) & """>")
            xml.Append(DajFileBase64(datoteka) & "</cbc:EmbeddedDocumentBinaryObject></cac:Attachment></AttachedDocument>")
        Next
        Return xml.Append("</AttachedDocumentEnvelope>").ToString
    End Function

    Friend Shared Function DajPartyLegalEntity(ByVal naziv As String, ByVal oib As String) As String
        Return "<cac:PartyLegalEntity><cbc:RegistrationName>" & FormatXml(naziv) & "</cbc:RegistrationName><cbc:CompanyID>" & FormatXml(oib) & "</cbc:CompanyID></cac:PartyLegalEntity>"
    End Function

    ''' <summary>
    ''' The date or time as the host wrote it, in the given format; empty stays empty.
    ''' </summary>
    Friend Shared Function DajDatum(ByVal vrijednost As Object, ByVal oblik As String) As String
        ' DBNull and empty text both give an empty string. A missing date here leaves an empty
        ' IssueDate, while in ERacunRacun it drops the element through DajElement.
        If IsDBNull(vrijednost) OrElse vrijednost.ToString.Length = 0 Then Return String.Empty
        ' CDate reads text in the current culture, so the stored text must be in a form that
        ' culture accepts. Format then fixes the output pattern.
        Return Format(CDate(vrijednost), oblik)
    End Function

End Class
