' Sends invoices and general documents electronically by writing the generated XML to a fixed temp
' folder under the user's Documents, running an external client program on it, and reading the
' response.xml it leaves in the same folder. The constructor builds three in-memory tables
' (documents, tax lines, article lines) that callers fill. SaljiXMLInvoice joins a document row
' with its article and tax rows by IDDokument before building the XML. On a reply without an
' error, DodajRedakRacun records the sent document in the SQLite ERacuni table, mirrors it into
' the ERacuni object's document table, and marks the local row as sent. Failures reach the user
' through message boxes and a False result, and are not thrown to the caller.
Imports System.Data.SQLite
Imports System.IO

Public Class ERacuniSlanjeRacuna
#Region " Private Variables "
    ''' <summary>
    ''' XML text built for the most recent send; each send method resets it to empty at its start.
    ''' </summary>
    Private strXml As String

    Private _TablicaDokumenti As DataTable
    ''' <summary>
    ''' Supplies the client credentials, the executable path, the folder clearing, and the shared
    ''' document table that DodajRedakRacun refreshes.
    ''' </summary>
    Private eRacunBaza As ERacuni

    Private _ConnString As String
    ''' <summary>
    ''' Reply parsed from response.xml on the most recent send that found one.
    ''' </summary>
    Private xmlOdgovor As System.Xml.XmlDocument

    ''' <summary>
    ''' Reset to empty at the start of every send and set only when the reply carries no error, so
    ''' an empty value after a send means no electronic ID was obtained.
    ''' </summary>
    Private _TrenutniElectronicID As String = String.Empty
    Private _TablicaPorezi As DataTable

    Private _TablicaArtikli As DataTable
#End Region


#Region " Private Propertyii "

    Private Property ConnString() As String
        Get
            Return _ConnString
        End Get
        Set(ByVal value As String)
            _ConnString = value
        End Set
    End Property

#End Region

#Region " Public Propertyji "

    Public Property TablicaDokumenti() As DataTable
        Get
            Return _TablicaDokumenti
        End Get
        Set(ByVal value As DataTable)
            _TablicaDokumenti = value
        End Set
    End Property


    Public Property TrenutniElectronicID() As String
        Get
            Return _TrenutniElectronicID
        End Get
        Set(ByVal value As String)
            _TrenutniElectronicID = value
        End Set
    End Property

    Public Property TablicaPorezi() As DataTable
        Get
            Return _TablicaPorezi
        End Get
        Set(ByVal value As DataTable)
            _TablicaPorezi = value
        End Set
    End Property

    Public Property TablicaArtikli() As DataTable
        Get
            Return _TablicaArtikli
        End Get
        Set(ByVal value As DataTable)
            _TablicaArtikli = value
        End Set
    End Property

#End Region

#Region " Private Functionji "
    ''' <summary>
    ''' Builds the three empty tables with their schemas; IDDokument links tax and article rows to
    ''' their document row. The result is always 0 and the constructor does not use it.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        _TablicaDokumenti = New DataTable("Dokumenti")
        With _TablicaDokumenti.Columns
            .Add("IDDokument", GetType(Integer))
            .Add("NAZIV_SENDER", GetType(String))
            .Add("OIB_SENDER", GetType(String))
            .Add("MAIL_SENDER", GetType(String))
            .Add("NAZIV_PRIMATELJ", GetType(String))
            .Add("OIB_PRIMATELJ", GetType(String))
            .Add("MAIL_PRIMATELJ", GetType(String))
            .Add("BROJ_RACUNA", GetType(String))
            .Add("DATUM_RACUNA", GetType(String))
            .Add("VRIJEME_RACUNA", GetType(String))
            .Add("FILE_NAME", GetType(String))
            .Add("FULL_FILE_NAME", GetType(String))
            .Add("MODEL", GetType(String))
            .Add("POZIV_NA_BROJ", GetType(String))
            .Add("VALUTA", GetType(String))
            .Add("DATUM_PLACANJA", GetType(String))
            .Add("DATUM_OTPREME", GetType(String))
            .Add("ADRESA_PRIMATELJ", GetType(String))
            .Add("GLN_PRIMATELJ", GetType(String))
            .Add("SJEDISTE_PRIMATELJ", GetType(String))
            .Add("POSTA_PRIMATELJ", GetType(String))
            .Add("POPUST", GetType(Decimal))
            .Add("IZNOS_BEZ_POREZA", GetType(Decimal))
            .Add("IZNOS_POREZA", GetType(Decimal))
            .Add("IZNOS_UKUPNO", GetType(Decimal))
            .Add("KOMENTAR", GetType(String))
            .Add("KONTAKT_PRIMATELJ", GetType(String))
            .Add("ElectronicID", GetType(String))
            .Add("Privitci", GetType(String))
            .Add("POSLANO", GetType(Integer))
            .Add("Vrsta", GetType(String))
            ' A new document row starts with POSLANO = 0 and null is rejected; DodajRedakRacun
            ' sets it to 1 once the record is stored.
            .Item("POSLANO").AllowDBNull = False
            .Item("POSLANO").DefaultValue = 0



            ' RBR identifies a row within this table; with the default seed 0 and step 1, three
            ' added rows get 0, 1 and 2. DodajRedakRacun finds the row to mark as sent by this
            ' value.
            .Add("RBR", GetType(Integer))
            .Item("RBR").AutoIncrement = True
            .Item("RBR").AllowDBNull = False

            ' When non-empty, the send replaces the stored record with this electronic ID instead
            ' of adding a second record beside it.
            .Add("StariElectronicID", GetType(String))
        End With
        _TablicaPorezi = New DataTable("Porezi")
        With _TablicaPorezi.Columns
            .Add("IDDokument", GetType(Integer))
            .Add("POREZ_UKUPNO", GetType(Decimal))
            .Add("OPOREZIV_PROMET", GetType(Decimal))
            .Add("POREZ_STOPA", GetType(Decimal))

            .Add("CategoryID", GetType(String))
            .Add("CategoryName", GetType(String))
            .Add("SchemeName", GetType(String))
            .Add("SchemeTaxTypeCode", GetType(String))
            .Add("XMLReason", GetType(String))


            ' Tax rows are ordered by this auto-numbered RBR when they are handed to the XML
            ' builder.
            .Add("RBR", GetType(Integer))
            .Item("RBR").AutoIncrement = True
            .Item("RBR").AllowDBNull = False

        End With
        _TablicaArtikli = New DataTable("Artikli")
        With _TablicaArtikli.Columns
            .Add("IDDokument", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("GTIN", GetType(String))
            .Add("Cijena", GetType(Decimal))
            .Add("unitCode", GetType(String))
            .Add("InvoicedQuantity", GetType(Decimal))
            .Add("LineExtensionAmount", GetType(Decimal))
            .Add("TaxAmount", GetType(Decimal))
            .Add("POREZ_STOPA", GetType(Decimal))

            .Add("CategoryID", GetType(String))
            .Add("CategoryName", GetType(String))
            .Add("SchemeName", GetType(String))
            .Add("SchemeTaxTypeCode", GetType(String))
            .Add("XMLReason", GetType(String))

            ' Unlike the other two tables, this RBR is not auto-numbered, so callers must fill it
            ' for article lines to come out in the intended order.
            .Add(New DataColumn("RBR", GetType(Integer)))
        End With
        Return 0
    End Function
#End Region

    ''' <summary>
    ''' The tables are created first, so the public table properties are usable right after
    ''' construction.
    ''' </summary>
    Public Sub New(ByVal m_eRacuniBAza As ERacuni, ByVal m_conn_string As String)
        InicijalizirajTablice()
        eRacunBaza = m_eRacuniBAza
        _ConnString = m_conn_string

    End Sub


    ''' <summary>
    ''' Builds invoice XML for one document row, sends it through the external client and, if the
    ''' reply has no error, stores the result. It returns True only when DodajRedakRacun succeeded,
    ''' and vrsta is stored as the document type. If the builder returns an empty string, nothing is
    ''' sent, no message appears, and the result is False.
    ''' </summary>
    Public Function SaljiXMLInvoice(ByVal RedakRacun As DataRow, ByVal vrsta As Integer) As Boolean
        strXml = String.Empty
        Dim RetVal As Boolean
        Dim strTekstGreska As String = "Došlo je do greške kod slanja dokumenta !"
        _TrenutniElectronicID = String.Empty


        Try


            Dim redciArtikla() As DataRow

            ' For a row with IDDokument 42 the filter is "IDDokument = 42", sorted by RBR, so
            ' lines reach the XML builder in entry order.
            redciArtikla = _TablicaArtikli.Select("IDDokument = " & RedakRacun.Item("IDDokument").ToString, "RBR")
            Dim redciPorezi() As DataRow
            redciPorezi = _TablicaPorezi.Select("IDDokument =" & RedakRacun.Item("IDDokument").ToString, "RBR")

            strXml = New ERacunRacun().DajXmlRacunInvoice(RedakRacun, redciArtikla, redciPorezi)


            If strXml.Length > 0 Then
                'Nacinimo XML file
                ' The client's folder is cleared first, so a reply left by an earlier send is never
                ' read as this one's. If that fails, nothing is sent.
                If eRacunBaza.OcistiEDirektorij() AndAlso NapraviXmlRacun(strXml, Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP\invoice.xml") = True Then

                    Dim pProcess As New Process
                    Dim strArguments As String
                    With pProcess.StartInfo
                        ' The arguments form one line: -method send -id … -pass … -oib …
                        ' -softwareid … -filename "<Documents>\inFarkturiranje_TEMP\invoice.xml"
                        ' -outputdir "<Documents>\inFarkturiranje_TEMP". The paths are quoted
                        ' because the Documents path may contain spaces. The -oib value here comes
                        ' from kOpcijeTvrtka.OIB, not from the row's OIB_SENDER.
                        strArguments = "-method send "
                        strArguments &= "-id " & eRacunBaza.eUserName & " "
                        strArguments &= "-pass " & eRacunBaza.ePassword & " "
                        strArguments &= "-oib " & kOpcijeTvrtka.OIB & " "
                        strArguments &= "-softwareid  " & eRacunBaza.eSoftwareID & " "
                        strArguments &= "-filename  """ & Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP\invoice.xml"" "
                        strArguments &= "-outputdir """ & Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP"" "
                        .WindowStyle = ProcessWindowStyle.Hidden
                        .Arguments = strArguments
                        .FileName = eRacunBaza.eRacuniExePath
                        .UseShellExecute = True

                        pProcess.Start()
                        ' The method blocks here until the client program exits, so the reply file
                        ' is complete before it is read below.
                        Do
                        Loop Until pProcess.HasExited
                    End With
                    pProcess.Dispose()
                End If


                ' Reached whether or not the client was started; without the reply file the send
                ' counts as failed.
                If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP\response.xml") Then
                    ' From here on, errors are reported as a failure reading the server's reply
                    ' rather than as a send failure.
                    strTekstGreska = "Došlo je do greške kod čitanja odgovora dobivenog sa servera !"

                    xmlOdgovor = New System.Xml.XmlDocument
                    xmlOdgovor.Load(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP\response.xml")


                    ' ChildNodes(1) is the second top-level node of the reply, which is the root
                    ' element when the file starts with an XML declaration. Its Error, Id and Date
                    ' children are read, and an empty Error means success. A missing element
                    ' raises an exception that the Catch reports.
                    If xmlOdgovor.ChildNodes(1).Item("Error").InnerText.Length = 0 Then
                        _TrenutniElectronicID = xmlOdgovor.ChildNodes(1).Item("Id").InnerText
                        ' The reply's Date text is converted with CDate in the current culture and
                        ' stored as the processing date. The row's RBR is passed so the matching
                        ' local row can be marked sent.
                        RetVal = DodajRedakRacun(vrsta, RedakRacun.Item("NAZIV_SENDER").ToString, RedakRacun.Item("OIB_SENDER").ToString, RedakRacun.Item("MAIL_SENDER").ToString,
                                             RedakRacun.Item("NAZIV_PRIMATELJ").ToString, RedakRacun.Item("OIB_PRIMATELJ").ToString, RedakRacun.Item("MAIL_PRIMATELJ").ToString,
                                             RedakRacun.Item("BROJ_RACUNA").ToString, RedakRacun.Item("DATUM_RACUNA").ToString, RedakRacun.Item("VRIJEME_RACUNA").ToString,
                                             RedakRacun.Item("FULL_FILE_NAME").ToString, RedakRacun.Item("IDDokument").ToString, _TrenutniElectronicID, eRacunStatus.Slan, CDate(xmlOdgovor.ChildNodes(1).Item("Date").InnerText), RedakRacun.Item("RBR"), RedakRacun.Item("Privitci").ToString, RedakRacun.Item("StariElectronicID").ToString)
                    Else
                        ' The server's error text becomes the message shown to the user below.
                        Throw New Exception(xmlOdgovor.ChildNodes(1).Item("Error").InnerText)
                    End If
                Else
                    Throw New Exception("Server nije odgovorio !")
                End If

            End If
        Catch ex As Exception

            ' Every exception ends here: the user sees the stage-specific message plus the
            ' exception text, and the method returns False.
            MsgBox(strTekstGreska & vbCrLf & "Opis greške :" & ex.Message)
        End Try
        Return RetVal
    End Function


    ''' <summary>
    ''' Follows the same send flow as SaljiXMLInvoice for a general document. Its fields, _Privitci
    ''' and the local row number come as parameters instead of from a table row. _Privitci is passed
    ''' both to the XML builder and to the stored record.
    ''' </summary>
    Public Function SaljiGeneralDokument(ByVal NAZIV_SENDER As String, ByVal OIB_SENDER As String, ByVal MAIL_SENDER As String, ByVal NAZIV_PRIMATELJ As String, ByVal OIB_PRIMATELJ As String, ByVal MAIL_PRIMATELJ As String, ByVal BROJ_RACUNA As String, ByVal DATUM_RACUNA As String, ByVal VRIJEME_RACUNA As String, ByVal FULL_FILE_NAME As String, ByVal _Privitci As String, ByVal IDDokument As Integer, ByVal rbrRedak As Integer, ByVal vrsta As Integer, ByVal strStariElectronicID As String) As Boolean

        strXml = String.Empty

        Dim RetVal As Boolean
        Dim strTekstGreska As String = "Došlo je do greške kod slanja dokumenta !"
        _TrenutniElectronicID = String.Empty


        Try

            strXml = New ERacunGeneralDokument().DajXmlGeneralDocument(NAZIV_SENDER, OIB_SENDER, MAIL_SENDER, NAZIV_PRIMATELJ, OIB_PRIMATELJ, MAIL_PRIMATELJ, BROJ_RACUNA, DATUM_RACUNA, VRIJEME_RACUNA, FULL_FILE_NAME, _Privitci)


            If strXml.Length > 0 Then
                'Nacinimo XML file
                ' The client's folder is cleared first, so a reply left by an earlier send is never
                ' read as this one's. If that fails, nothing is sent.
                If eRacunBaza.OcistiEDirektorij() AndAlso NapraviXmlRacun(strXml, Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP\invoice.xml") = True Then

                    Dim pProcess As New Process
                    Dim strArguments As String
                    With pProcess.StartInfo
                        strArguments = "-method send "
                        strArguments &= "-id " & eRacunBaza.eUserName & " "
                        strArguments &= "-pass " & eRacunBaza.ePassword & " "
                        ' Unlike the invoice send, the -oib argument here is the OIB_SENDER passed
                        ' in by the caller.
                        strArguments &= "-oib " & OIB_SENDER & " "
                        strArguments &= "-softwareid  " & eRacunBaza.eSoftwareID & " "
                        strArguments &= "-filename  """ & Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP\invoice.xml"" "
                        strArguments &= "-outputdir """ & Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP"" "
                        .WindowStyle = ProcessWindowStyle.Hidden
                        .Arguments = strArguments
                        .FileName = eRacunBaza.eRacuniExePath
                        .UseShellExecute = True

                        pProcess.Start()
                        Do
                        Loop Until pProcess.HasExited
                    End With
                    pProcess.Dispose()
                End If

                If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP\response.xml") Then
                    strTekstGreska = "Došlo je do greške kod čitanja odgovora dobivenog sa servera !"

                    xmlOdgovor = New System.Xml.XmlDocument
                    xmlOdgovor.Load(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP\response.xml")


                    If xmlOdgovor.ChildNodes(1).Item("Error").InnerText.Length = 0 Then
                        _TrenutniElectronicID = xmlOdgovor.ChildNodes(1).Item("Id").InnerText
                        ' IDDokument and rbrRedak are used as given; a non-empty
                        ' strStariElectronicID makes the stored record replace an earlier one.
                        RetVal = DodajRedakRacun(vrsta, NAZIV_SENDER, OIB_SENDER, MAIL_SENDER, NAZIV_PRIMATELJ, OIB_PRIMATELJ, MAIL_PRIMATELJ, BROJ_RACUNA, DATUM_RACUNA, VRIJEME_RACUNA, FULL_FILE_NAME, IDDokument, _TrenutniElectronicID, eRacunStatus.Slan, CDate(xmlOdgovor.ChildNodes(1).Item("Date").InnerText), rbrRedak, _Privitci, strStariElectronicID)
                    Else
                        Throw New Exception(xmlOdgovor.ChildNodes(1).Item("Error").InnerText)
                    End If
                Else
                    Throw New Exception("Server nije odgovorio !")
                End If

            End If
        Catch ex As Exception

            MsgBox(strTekstGreska & vbCrLf & "Opis greške :" & ex.Message)
        End Try
        Return RetVal
    End Function


    ''' <summary>
    ''' Stores one sent document. Within a transaction it optionally deletes the record with the old
    ''' electronic ID, inserts the new record and reads its row id, then updates the in-memory
    ''' tables. It returns True only when a row id came back and the commit succeeded. Any exception
    ''' is rolled back, shown to the user and turned into False.
    ''' </summary>
    Private Function DodajRedakRacun(ByVal Vrsta As Integer, ByVal NAZIV_SENDER As String, ByVal OIB_SENDER As String, ByVal MAIL_SENDER As String, ByVal NAZIV_PRIMATELJ As String, ByVal OIB_PRIMATELJ As String, ByVal MAIL_PRIMATELJ As String, ByVal BROJ_RACUNA As String, ByVal DATUM_RACUNA As String, ByVal VRIJEME_RACUNA As String, ByVal FULL_FILE_NAME As String, ByVal ID_Referenca_Dokument As Integer, ByVal ElectronicID As String, ByVal StatusDokument As Integer, ByVal DatumObrade As DateTime, ByVal rbrRedak As Integer, ByVal _privitci As String, Optional strStariElectronicID As String = "") As Boolean
        Dim RetVal As Boolean

        Dim sw_update As Boolean
        ' A non-empty old ID turns the insert into a replacement of that earlier record.
        sw_update = (strStariElectronicID.Length > 0)

        Using cn As New System.Data.SQLite.SQLiteConnection(_ConnString)
            Dim trans As SQLiteTransaction
            Dim cmd As System.Data.SQLite.SQLiteCommand
                trans = Nothing
            Try
                cn.Open()
                Dim comm As String = ""
                cmd = New Data.SQLite.SQLiteCommand(comm, cn)
                ' trans starts as Nothing so the Catch rolls back only a transaction that was
                ' actually begun; a failure in Open skips the rollback.
                trans = cn.BeginTransaction


                    If sw_update Then
                        ' Parameters are cleared after the delete so the insert's parameter set
                        ' starts empty.
                        comm = "DELETE FROM ERacuni " & _
                " WHERE ElectronicID = @StariElectronicID"
                        cmd.CommandText = comm
                        cmd.Parameters.AddWithValue("@StariElectronicID", strStariElectronicID)
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()

                    End If

                ' The trailing SELECT last_insert_rowid() makes ExecuteScalar return the row id of
                ' the record just inserted.
                comm = "INSERT INTO ERacuni (IDDokument, VrstaDokumenta, " & _
                "NazivSender, OIBSender, MailSender, NazivPrimatelj, OIBPrimatelj, MailPrimatelj, BrojDokumenta, DatumDokumenta, FileName, ElectronicID, StatusDokumenta, DatumObrade, Privitci) " & _
                "VALUES (@IDDokument, @VrstaDokumenta, @NazivSender, @OIBSender, @MailSender, @NazivPrimatelj, @OIBPrimatelj, @MailPrimatelj, @BrojDokumenta, @DatumDokumenta, @FileName, @ElectronicID, @StatusDokumenta, @DatumObrade,@Privitci);SELECT last_insert_rowid()"
                cmd.CommandText = comm
                With cmd.Parameters
                    .AddWithValue("@IDDokument", ID_Referenca_Dokument)
                    .AddWithValue("@VrstaDokumenta", Vrsta)
                    .AddWithValue("@NazivSender", NAZIV_SENDER)
                    .AddWithValue("@OIBSender", OIB_SENDER)
                    .AddWithValue("@MailSender", MAIL_SENDER)
                    .AddWithValue("@NazivPrimatelj", NAZIV_PRIMATELJ)
                    .AddWithValue("@OIBPrimatelj", OIB_PRIMATELJ)
                    .AddWithValue("@MailPrimatelj", MAIL_PRIMATELJ)
                    .AddWithValue("@BrojDokumenta", BROJ_RACUNA)
                    ' Date and time strings are joined with one space and parsed by CDate in the
                    ' current culture. A string it cannot parse throws, and the whole transaction
                    ' is rolled back.
                    .AddWithValue("@DatumDokumenta", CDate(DATUM_RACUNA & " " & VRIJEME_RACUNA))
                    ' Only the file name is stored; for a path like C:\Docs\r1.pdf the value is
                    ' r1.pdf.
                    .AddWithValue("@FileName", Path.GetFileName(FULL_FILE_NAME))
                    .AddWithValue("@ElectronicID", ElectronicID)
                    .AddWithValue("@StatusDokumenta", StatusDokument)
                    .AddWithValue("@DatumObrade", DatumObrade)
                    .AddWithValue("@Privitci", _privitci)
                End With
                ' lastID is the new row id; a null or DBNull result leaves RetVal False.
                Dim lastID As Object = cmd.ExecuteScalar
                If Not lastID Is Nothing AndAlso Not lastID.Equals(DBNull.Value) Then

                    'citamo upravo dodani redak u tablicu es racuna i unosimo da se osvjezi tablica prikaza u browseru, jer je nekad poziva prije nego sto ovo traje cak i 4 sekunde

                    Dim rr() As DataRow

                        If Not eRacunBaza Is Nothing Then


                            ' The shared table is searched by the old electronic ID, so a replaced
                            ' document's row is updated in place instead of duplicated.
                            rr = eRacunBaza.TablicaDokumenti.Select("ElectronicID = '" & strStariElectronicID & "'")
                        Dim nr As DataRow
                        If rr.Length > 0 Then
                            nr = rr(0)
                        Else
                            ' A fresh row is created when no row carried the old ID.
                            nr = eRacunBaza.TablicaDokumenti.NewRow
                        End If

                        nr.Item("ID") = lastID
                        nr.Item("IDDokument") = ID_Referenca_Dokument
                        nr.Item("VrstaDokumenta") = Vrsta
                        nr.Item("StatusDokumenta") = StatusDokument
                        nr.Item("DatumObrade") = DatumObrade
                        nr.Item("NAZIV_SENDER") = NAZIV_SENDER
                        nr.Item("OIB_SENDER") = OIB_SENDER
                        nr.Item("MAIL_SENDER") = MAIL_SENDER
                        nr.Item("NAZIV_PRIMATELJ") = NAZIV_PRIMATELJ
                        nr.Item("OIB_PRIMATELJ") = OIB_PRIMATELJ
                        nr.Item("MAIL_PRIMATELJ") = MAIL_PRIMATELJ
                        nr.Item("BROJ_RACUNA") = BROJ_RACUNA
                        nr.Item("DATUM_RACUNA") = DATUM_RACUNA
                        nr.Item("VRIJEME_RACUNA") = VRIJEME_RACUNA
                        nr.Item("FILE_NAME") = Path.GetFileName(FULL_FILE_NAME)
                        nr.Item("ElectronicID") = ElectronicID
                        nr.Item("DatumDokumenta") = CDate(DATUM_RACUNA & " " & VRIJEME_RACUNA)

                        ' An existing row's edits are accepted at once, leaving its state
                        ' unchanged rather than modified; a fresh row is added to the table
                        ' instead.
                        If rr.Length > 0 Then
                            nr.AcceptChanges()
                        Else
                            eRacunBaza.TablicaDokumenti.Rows.Add(nr)
                        End If


                    End If

                        ' Marks the local document row with this RBR as sent. Exactly one match is
                        ' required; zero or several matches leave every row unchanged.
                        rr = _TablicaDokumenti.Select("RBR = " & rbrRedak.ToString)
                        If rr.Length = 1 Then
                            rr(0).Item("POSLANO") = 1
                        End If

                    RetVal = True
                Else
                    RetVal = False
                End If
                ' The commit also happens when no row id came back, so in that case the delete of
                ' the old record stays in effect.
                trans.Commit()

            Catch ex As Exception
                If trans IsNot Nothing Then
                    trans.Rollback()
                End If
                MsgBox(ex.Message)
                RetVal = False
            Finally
                cn.Close()
            End Try
        End Using
        Return RetVal
    End Function


    ''' <summary>
    ''' Writes the XML text to file_path, replacing any earlier file. It returns False and shows the
    ''' error when the delete or the write fails.
    ''' </summary>
    Private Function NapraviXmlRacun(ByVal strxml As String, ByVal file_path As String) As Boolean
        Dim retval As Boolean = True
        Try
            If File.Exists(file_path) Then
                File.Delete(file_path)
            End If
            ' FileMode.Create truncates an existing file. The StreamWriter uses its default UTF-8
            ' encoding, and closing it also closes the underlying stream.
            Dim stream As FileStream = File.Open(file_path, FileMode.Create, FileAccess.Write)
            Dim writer As New StreamWriter(stream)
            writer.Write(strxml)
            writer.Close()


        Catch ex As Exception
            MsgBox(ex.Message)
            retval = False
        End Try

        Return retval
    End Function
End Class
