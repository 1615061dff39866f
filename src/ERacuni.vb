' Holds the state behind an e-invoice screen: login values, list filters, fixed lookup tables, and
' a DataTable of documents loaded from ERacuniView in a SQLite database. Downloads and status
' checks start the program at eRacuniExePath and wait for it to exit. They then read the XML it
' leaves in an inFarkturiranje_TEMP folder under the user's Personal folder. The ObradiPreuzimanje
' and ObradiAzuriranje methods turn that XML into TablicaDokumenti rows, files under
' PutDoRootDirektorija\IN and rows in the ERacuni table. The constructor builds the tables before
' anything else, because Popuni fills TablicaDokumenti by column position. Setters raise
' PropertyChanged, and the DatumOd, DatumDo and VrstaPregled setters also raise FilterPromijenjen.
Imports System.Data.SQLite
Imports System.Xml

Public Class ERacuni
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Raised only by the DatumOd, DatumDo and VrstaPregled setters. The text filters, the status
    ''' filter and CistiFilter change values without raising it, so a listener of this event does
    ''' not see those changes.
    ''' </summary>
    Public Event FilterPromijenjen()

    ''' <summary>
    ''' Sent without quoting as the -softwareid argument by both methods that start the external
    ''' program; the property over it has no setter.
    ''' </summary>
    Private _eSoftwareID As String = "YOUR-SOFTWARE-ID"

    Public ReadOnly Property eSoftwareID() As String
        Get
            Return _eSoftwareID
        End Get
    End Property

    Private _eUserName As String
    ''' <summary>
    ''' Passed as -id through NavodnikArgument; the constructor and PromijeniFirmu set it through
    ''' this setter, so PropertyChanged fires for it.
    ''' </summary>
    Public Property eUserName() As String
        Get
            Return _eUserName
        End Get
        Set(ByVal m_user_name As String)
            _eUserName = m_user_name
            NotifyPropertyChanged("eUserName")
        End Set
    End Property

    Private _eUserOIB As String
    ''' <summary>
    ''' AzurirajDokumente and PreuzmiDokumente overwrite the backing field from their m_eoib
    ''' argument before building the command line, without raising PropertyChanged.
    ''' </summary>
    Public Property eUserOIB() As String
        Get
            Return _eUserOIB
        End Get
        Set(ByVal _oib As String)
            _eUserOIB = _oib
            NotifyPropertyChanged("eUserOIB")
        End Set
    End Property

    Private _ePassword As String
    ''' <summary>
    ''' Sent as -pass on the command line, wrapped by NavodnikArgument so spaces and quotes stay
    ''' inside one argument.
    ''' </summary>
    Public Property ePassword() As String
        Get
            Return _ePassword
        End Get
        Set(ByVal m_password As String)
            _ePassword = m_password
            NotifyPropertyChanged("ePassword")
        End Set
    End Property

    Private _eRacuniExePath As String
    ''' <summary>
    ''' Used as the FileName of the started process; the constructor and this setter change it,
    ''' while PromijeniFirmu leaves it unchanged.
    ''' </summary>
    Public Property eRacuniExePath() As String
        Get
            Return _eRacuniExePath
        End Get
        Set(ByVal m_eracunipath As String)
            _eRacuniExePath = m_eracunipath
            NotifyPropertyChanged("eRacuniExePath")
        End Set
    End Property

    ''' <summary>
    ''' Connection string for every SQLiteConnection opened in this class; each database method
    ''' opens its own connection and closes it in Finally.
    ''' </summary>
    Private _ConnString As String
    Private Property ConnString() As String
        Get
            Return _ConnString
        End Get
        Set(ByVal m_ConnString As String)
            _ConnString = m_ConnString
        End Set
    End Property

    Private _DatumOd As DateTime
    ''' <summary>
    ''' Lower bound of the list loaded by Popuni; only the date part counts, because Popuni rebuilds
    ''' it at midnight of the same day.
    ''' </summary>
    Public Property DatumOd() As DateTime
        Get
            Return _DatumOd
        End Get
        Set(ByVal m_datum As DateTime)
            _DatumOd = m_datum
            NotifyPropertyChanged("DatumOd")
            RaiseEvent FilterPromijenjen()
        End Set
    End Property

    Private _DatumDo As DateTime
    ''' <summary>
    ''' Upper bound of the list; Popuni widens it to 23:59:59 of the same day, so the whole last day
    ''' is included whatever time is stored here.
    ''' </summary>
    Public Property DatumDo() As DateTime
        Get
            Return _DatumDo
        End Get
        Set(ByVal m_datum As DateTime)
            _DatumDo = m_datum
            NotifyPropertyChanged("DatumDo")
            RaiseEvent FilterPromijenjen()
        End Set
    End Property

    Private _TablicaDokumenti As DataTable

    ''' <summary>
    ''' Popuni copies reader fields into this table by position, so the columns created in
    ''' InicijalizirajTablice must stay in the order ERacuniView returns them.
    ''' </summary>
    Public Property TablicaDokumenti() As DataTable
        Get
            Return _TablicaDokumenti
        End Get
        Set(ByVal m_tab As DataTable)
            _TablicaDokumenti = m_tab
            NotifyPropertyChanged("TablicaDokumenti")
        End Set
    End Property

    Private _FilterPrimatelj As String = String.Empty
    ''' <summary>
    ''' Matched with LIKE against KolonaNaziv in Popuni; an empty string switches this filter off.
    ''' </summary>
    Public Property FilterPrimatelj() As String
        Get
            Return _FilterPrimatelj
        End Get
        Set(ByVal m_val As String)
            _FilterPrimatelj = m_val
            NotifyPropertyChanged("FilterPrimatelj")
        End Set
    End Property

    Private _FilterOIB As String = String.Empty
    ''' <summary>
    ''' Matched with LIKE against KolonaOIB; empty means no filter.
    ''' </summary>
    Public Property FilterOIB() As String
        Get
            Return _FilterOIB
        End Get
        Set(ByVal m_val As String)
            _FilterOIB = m_val
            NotifyPropertyChanged("FilterOIB")
        End Set
    End Property

    Private _FilterMail As String = String.Empty
    ''' <summary>
    ''' Matched with LIKE against KolonaMail; empty means no filter.
    ''' </summary>
    Public Property FilterMail() As String
        Get
            Return _FilterMail
        End Get
        Set(ByVal m_val As String)
            _FilterMail = m_val
            NotifyPropertyChanged("FilterMail")
        End Set
    End Property

    Private _FilterElectronicID As String = String.Empty
    ''' <summary>
    ''' Matched with LIKE against ElectronicID; empty means no filter.
    ''' </summary>
    Public Property FilterElectronicID() As String
        Get
            Return _FilterElectronicID
        End Get
        Set(ByVal m_val As String)
            _FilterElectronicID = m_val
            NotifyPropertyChanged("FilterElectronicID")
        End Set
    End Property

    Private _FilterStatusDokumenta As Integer = -1
    ''' <summary>
    ''' -1 means no status filter, matching the first row of TablicaStatusDokumenta; Popuni adds an
    ''' exact StatusDokumenta condition only for values above -1.
    ''' </summary>
    Public Property FilterStatusDokumenta() As Integer
        Get
            Return _FilterStatusDokumenta
        End Get
        Set(ByVal m_val As Integer)
            _FilterStatusDokumenta = m_val
            NotifyPropertyChanged("FilterStatusDokumenta")
        End Set
    End Property

    Private _TablicaStatusDokumenta As DataTable

    Public Property TablicaStatusDokumenta() As DataTable
        Get
            Return _TablicaStatusDokumenta
        End Get
        Set(ByVal m_tab As DataTable)
            _TablicaStatusDokumenta = m_tab
            NotifyPropertyChanged("TablicaStatusDokumenta")
        End Set
    End Property

    Private _TablicaTaxType As DataTable

    Public Property TablicaTaxType() As DataTable
        Get
            Return _TablicaTaxType
        End Get
        Set(ByVal m_tab As DataTable)
            _TablicaTaxType = m_tab
            NotifyPropertyChanged("TablicaTaxType")
        End Set
    End Property

    Private _TablicaEANKolona As DataTable

    Public Property TablicaEANKolona() As DataTable
        Get
            Return _TablicaEANKolona
        End Get
        Set(ByVal m_tab As DataTable)
            _TablicaEANKolona = m_tab
            NotifyPropertyChanged("TablicaEANKolona")
        End Set
    End Property

    Private _TablicaQuantityCode As DataTable

    Public Property TablicaQuantityCode() As DataTable
        Get
            Return _TablicaQuantityCode
        End Get
        Set(ByVal m_tab As DataTable)
            _TablicaQuantityCode = m_tab
            NotifyPropertyChanged("TablicaQuantityCode")
        End Set
    End Property

    Private _TablicaVrstaDokumenta As DataTable

    Public Property TablicaVrstaDokumenta() As DataTable
        Get
            Return _TablicaVrstaDokumenta
        End Get
        Set(ByVal m_tab As DataTable)
            _TablicaVrstaDokumenta = m_tab
            NotifyPropertyChanged("TablicaVrstaDokumenta")
        End Set
    End Property


    Private _TablicaVrstaPregled As DataTable

    ''' <summary>
    ''' Its IDs -1, 0 and 1 are the values Popuni interprets for VrstaPregled.
    ''' </summary>
    Public Property TablicaVrstaPregled() As DataTable
        Get
            Return _TablicaVrstaPregled
        End Get
        Set(ByVal m_tab As DataTable)
            _TablicaVrstaPregled = m_tab
            NotifyPropertyChanged("TablicaVrstaPregled")
        End Set
    End Property

    Private _VrstaPregled As Integer = -1
    ''' <summary>
    ''' -1 shows everything, 0 keeps VrstaDokumenta above -1, and any other positive value keeps
    ''' VrstaDokumenta below 0. For example, 1 shows rows with -3, -2 and -1.
    ''' </summary>
    Public Property VrstaPregled() As Integer
        Get
            Return _VrstaPregled
        End Get
        Set(ByVal m_val As Integer)
            _VrstaPregled = m_val
            NotifyPropertyChanged("VrstaPregled")
            RaiseEvent FilterPromijenjen()
        End Set
    End Property

    Private _PreuzeoDokumente As Boolean
    ''' <summary>
    ''' Both process-calling methods reset the field to False at their start without notification,
    ''' and set it to True through this property only when the expected result file was found.
    ''' </summary>
    Public Property PreuzeoDokumente() As Boolean
        Get
            Return _PreuzeoDokumente
        End Get
        Set(ByVal m_val As Boolean)
            _PreuzeoDokumente = m_val
            NotifyPropertyChanged("PreuzeoDokumente")
        End Set
    End Property

    Private _UkupnoPreuzetoDokumenata As Integer
    Public Property UkupnoPreuzetoDokumenata() As Integer
        Get
            Return _UkupnoPreuzetoDokumenata
        End Get
        Set(ByVal m_val As Integer)
            _UkupnoPreuzetoDokumenata = m_val
            NotifyPropertyChanged("UkupnoPreuzetoDokumenata")
        End Set
    End Property

    Private _DatumZadnjePreuzimanje As Nullable(Of DateTime)
    ''' <summary>
    ''' Filled by DajDatumZadnjegPreuzimanja; it stays Nothing when the database has no row with
    ''' VrstaDokumenta below -1.
    ''' </summary>
    Public Property DatumZadnjePreuzimanje() As Nullable(Of DateTime)
        Get
            Return _DatumZadnjePreuzimanje
        End Get
        Set(ByVal m_val As Nullable(Of DateTime))
            _DatumZadnjePreuzimanje = m_val
            NotifyPropertyChanged("DatumZadnjePreuzimanje")
        End Set
    End Property

    Private _PreuzimanjeOd As DateTime
    ''' <summary>
    ''' Start of the window sent as -startdate. The constructor sets it equal to DatumOd, and after
    ''' that the two are changed independently.
    ''' </summary>
    Public Property PreuzimanjeOd() As DateTime
        Get
            Return _PreuzimanjeOd
        End Get
        Set(ByVal m_datum As DateTime)
            _PreuzimanjeOd = m_datum
            NotifyPropertyChanged("PreuzimanjeOd")

        End Set
    End Property

    Private _PreuzimanjeDo As DateTime
    ''' <summary>
    ''' End of the window sent as -enddate; DajDatumZadnjegPreuzimanja moves it to the current time.
    ''' </summary>
    Public Property PreuzimanjeDo() As DateTime
        Get
            Return _PreuzimanjeDo
        End Get
        Set(ByVal m_datum As DateTime)
            _PreuzimanjeDo = m_datum
            NotifyPropertyChanged("PreuzimanjeDo")

        End Set
    End Property

    Private _PutDoRootDirektorija As String
    ''' <summary>
    ''' Root for saved files. provjeriDirektorij keeps IN and OUT under it, and every received
    ''' document gets its own IN\&lt;ElectronicID&gt; folder. Only the constructor and
    ''' PromijeniFirmu change it.
    ''' </summary>
    Public ReadOnly Property PutDoRootDirektorija() As String
        Get
            Return _PutDoRootDirektorija
        End Get
    End Property

    Private _Popunjavam As Boolean
    ''' <summary>
    ''' True while Popuni runs. Popuni and DajDatumZadnjegPreuzimanja change the field directly, so
    ''' those changes raise no PropertyChanged.
    ''' </summary>
    Public Property Popunjavam() As Boolean
        Get
            Return _Popunjavam
        End Get
        Set(ByVal m_val As Boolean)
            _Popunjavam = m_val
            NotifyPropertyChanged("Popunjavam")
        End Set
    End Property

#Region "File helpers"
    ''' <summary>
    ''' Points the object at another database and data folder. The connection string and root path
    ''' are replaced first, because provjeriDirektorij and Popuni read them. The credentials go
    ''' through their setters and raise PropertyChanged. Filters, dates, the exe path, kGlavna and
    ''' kOpcijeTvrtka keep their values, and the list is reloaded at the end.
    ''' </summary>
    Public Function PromijeniFirmu(ByVal m_user_name As String, ByVal m_password As String, ByVal m_COnnString As String, ByVal m_dataPathString As String) As Byte
        _ConnString = m_COnnString
        _PutDoRootDirektorija = m_dataPathString
        Me.eUserName = m_user_name
        Me.ePassword = m_password
        provjeriDirektorij()
        Me.Popuni()
    End Function

    ''' <summary>
    ''' Order matters: InicijalizirajTablice must create TablicaDokumenti before Popuni clears and
    ''' fills it. The list dates and the download window both start at January 1 of the current
    ''' year, 00:00:01, and end today at 23:59:59. Fields are set directly, so only eUserName and
    ''' ePassword raise PropertyChanged and FilterPromijenjen is not raised. kGlavna and
    ''' kOpcijeTvrtka are kept for the EDokumentPopuni methods.
    ''' </summary>
    Public Sub New(ByVal m_user_name As String, ByVal m_password As String, ByVal m_COnnString As String, ByVal m_dataPathString As String, ByVal m_eracuniexepath As String, ByVal bGlavna As Baza.Glavna, ByVal bOpcijeTvrtka As Tipovi.OpcijeTvrtka)
        InicijalizirajTablice()
        _VrstaPregled = -1
        _DatumOd = New DateTime(Now.Year, 1, 1, 0, 0, 1)
        _DatumDo = New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        _PreuzimanjeOd = _DatumOd
        _PreuzimanjeDo = _DatumDo
        _ConnString = m_COnnString
        _FilterElectronicID = String.Empty
        _FilterMail = String.Empty
        _FilterOIB = String.Empty
        _FilterPrimatelj = String.Empty
        _FilterStatusDokumenta = -1
        _PutDoRootDirektorija = m_dataPathString
        _eRacuniExePath = m_eracuniexepath
        eUserName = m_user_name
        ePassword = m_password
        kGlavna = bGlavna
        kOpcijeTvrtka = bOpcijeTvrtka
        provjeriDirektorij()
        Me.Popuni()
    End Sub

    ''' <summary>
    ''' Makes sure the root folder and its OUT and IN subfolders exist; Directory.CreateDirectory
    ''' also creates any missing parent folders. Returns True whether or not anything was created,
    ''' and False after showing the exception message when the file system refuses.
    ''' </summary>
    Public Function provjeriDirektorij() As Boolean
        Try
            If Not System.IO.Directory.Exists(PutDoRootDirektorija) Then
                System.IO.Directory.CreateDirectory(PutDoRootDirektorija)
                System.IO.Directory.CreateDirectory(PutDoRootDirektorija & "/OUT")
                System.IO.Directory.CreateDirectory(PutDoRootDirektorija & "/IN")
                Return True
            Else
                If Not System.IO.Directory.Exists(PutDoRootDirektorija & "/OUT") Then
                    System.IO.Directory.CreateDirectory(PutDoRootDirektorija & "/OUT")
                End If
                If Not System.IO.Directory.Exists(PutDoRootDirektorija & "/IN") Then
                    System.IO.Directory.CreateDirectory(PutDoRootDirektorija & "/IN")
                End If
                Return True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the given path unchanged when no file is there. Otherwise it tries name(1).ext,
    ''' name(2).ext and so on up to 10000 in the same folder, and returns the first free one. For
    ''' example, with report.pdf and report(1).pdf present, report.pdf becomes
    ''' &lt;folder&gt;/report(2).pdf. If all 10000 names are taken, the original path comes back.
    ''' </summary>
    Public Function provjeriFIleName(ByVal _file_name_in As String) As String
        Dim _fileout As String = _file_name_in
        If System.IO.File.Exists(_file_name_in) Then
            Dim file_name As String = System.IO.Path.GetFileNameWithoutExtension(_file_name_in)
            Dim extension As String = System.IO.Path.GetExtension(_file_name_in)
            Dim _base_direktorij As String = System.IO.Directory.GetParent(_file_name_in).FullName
            For i As Integer = 1 To 10000
                If Not System.IO.File.Exists(_base_direktorij & "/" & file_name & "(" & i.ToString & ")" & extension) Then
                    _fileout = _base_direktorij & "/" & file_name & "(" & i.ToString & ")" & extension
                    Exit For
                End If
            Next
        End If
        Return _fileout
    End Function

#End Region

    ''' <summary>
    ''' Empties only the four text filters, each through its setter. FilterStatusDokumenta,
    ''' VrstaPregled and the dates keep their values, and nothing here reloads the list.
    ''' </summary>
    Public Function CistiFilter() As Byte
        Me.FilterElectronicID = String.Empty
        Me.FilterMail = String.Empty
        Me.FilterOIB = String.Empty
        Me.FilterPrimatelj = String.Empty
    End Function

    ''' <summary>
    ''' Creates every in-memory table: TablicaDokumenti and TablicaAzurirani start empty, and the
    ''' others get fixed lookup rows. It is called only from the constructor, so the lookup content
    ''' stays the same for the object's lifetime.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        ' These 21 column positions are the contract with ERacuniView. Popuni assigns reader field
        ' i to column i, so the view must return its columns in this order and no more than 21 of
        ' them.
        _TablicaDokumenti = New DataTable("Dokumenti")
        With _TablicaDokumenti.Columns
            .Add("ID", GetType(System.Int32))
            .Add("IDDokument", GetType(System.Int32))
            .Add("VrstaDokumenta", GetType(System.Int32))
            .Add("StatusDokumenta", GetType(System.Int32))
            .Add("DatumObrade", GetType(System.DateTime))
            .Add(New DataColumn("NAZIV_SENDER", GetType(System.String)))
            .Add(New DataColumn("OIB_SENDER", GetType(System.String)))
            .Add(New DataColumn("MAIL_SENDER", GetType(System.String)))
            .Add(New DataColumn("NAZIV_PRIMATELJ", GetType(System.String)))
            .Add(New DataColumn("OIB_PRIMATELJ", GetType(System.String)))
            .Add(New DataColumn("MAIL_PRIMATELJ", GetType(System.String)))
            .Add(New DataColumn("BROJ_RACUNA", GetType(System.String)))
            .Add(New DataColumn("DATUM_RACUNA", GetType(System.String)))
            .Add(New DataColumn("VRIJEME_RACUNA", GetType(System.String)))
            .Add(New DataColumn("FILE_NAME", GetType(System.String)))
            .Add(New DataColumn("ElectronicID", GetType(System.String)))
            .Add(New DataColumn("Privitci", GetType(System.String)))
            .Add("DatumDokumenta", GetType(System.DateTime))
            .Add(New DataColumn("KolonaNaziv", GetType(System.String)))
            .Add(New DataColumn("KolonaOIB", GetType(System.String)))
            .Add(New DataColumn("KolonaMail", GetType(System.String)))
        End With

        ' Holds one row per listed document whose status ObradiAzuriranjeDokumenata changed,
        ' limited to VrstaDokumenta 1 to 7. It is cleared at the start of each such call.
        _TablicaAzurirani = New DataTable("TablicaAzurirani")
        With _TablicaAzurirani.Columns
            .Add("VrstaDokument", GetType(System.Int32))
            .Add("IDDokument", GetType(System.Int32))
            .Add("StatusDokument", GetType(System.Int32))
        End With

        _TablicaVrstaPregled = New DataTable("TablicaVrstaPregled")
        With _TablicaVrstaPregled
            .Columns.Add("ID", GetType(System.Int32))
            .Columns.Add("Naziv", GetType(System.String))
            .Rows.Add(-1, "Svi dokumenti") 'prikazi sve dokumente
            .Rows.Add(0, "Poslani dokumenti") 'prikazi samo poslane dokumente
            .Rows.Add(1, "Primljeni dokumenti") 'prikazi samo primljene dokumente
        End With

        ' The -1 row stands for no status filter; the other IDs are the StatusDokumenta values
        ' stored per document, and received rows start at 40.
        _TablicaStatusDokumenta = New DataTable("TablicaStatusDokumenta")
        With _TablicaStatusDokumenta
            .Columns.Add("ID", GetType(System.Int32))
            .Columns.Add("Naziv", GetType(System.String))
            .Rows.Add(-1, "Svi dokumenti") 'sve status prikazi sve
            .Rows.Add(10, "U pripremi")
            .Rows.Add(30, "Poslan") 'Na serveru neka primateljica preuzme račun
            .Rows.Add(40, "Dostavljen") 'Račun je preuzela primateljica na svoj server
            .Rows.Add(45, "Ispisan")
            .Rows.Add(50, "Neuspjelo slanje") ' Slanje računa
            .Rows.Add(60, "Storniran") '"Moguće je stornirati dokument ukoliko nije poslan ili zaprimljen"
        End With

        ' Received rows are stored with -2. DajDatumZadnjegPreuzimanja looks at values below -1,
        ' Popuni splits the list at 0, and ObradiAzuriranjeDokumenata reports only 1 to 7.
        _TablicaVrstaDokumenta = New DataTable("TablicaVrstaDokumenta")
        With _TablicaVrstaDokumenta
            .Columns.Add("ID", GetType(System.Int32))
            .Columns.Add("Naziv", GetType(System.String))
            .Rows.Add(-3, "Ulazni dokument - račun") 'Ulazni račun
            .Rows.Add(-2, "Ulazni dokument") 'Ulazni račun
            .Rows.Add(-1, "Nepoznato") 'Ostali dokumenti
            .Rows.Add(1, "Izlazni račun")
            .Rows.Add(2, "Izlazni račun (maloprodaja)")
            .Rows.Add(3, "Račun za primljeni predujam")
            .Rows.Add(4, "Ponuda")
            .Rows.Add(5, "Otpremnice")
            .Rows.Add(6, "Otpremnice (maloprodaja)")
            .Rows.Add(7, "Narudžbenice")
            .Rows.Add(8, "Izlazni dokument") 'dokument
        End With

        ' H87 is also the unit code EDokumentPopuniMjeru writes when it finds no code for a unit
        ' name.
        _TablicaQuantityCode = New DataTable("TablicaQuantityCode")
        With _TablicaQuantityCode
            .Columns.Add("Code", GetType(System.String))
            .Columns.Add("Naziv", GetType(System.String))
            .Rows.Add("H87", "Komad")
            .Rows.Add("PR", "Par")
            .Rows.Add("GRM", "Gram")
            .Rows.Add("KGM", "Kilogram")
            .Rows.Add("TNE", "Tona")
            .Rows.Add("MTR", "Metar")
            .Rows.Add("KMT", "Kilometar")
            .Rows.Add("LTR", "Litra")
            .Rows.Add("MTK", "m2 (kvadratni metar)")
            .Rows.Add("MTQ", "m3 (kubični metar)")
            .Rows.Add("MIN", "Minuta")
            .Rows.Add("HUR", "Sat")
            .Rows.Add("DAY", "Dan")
            .Rows.Add("MON", "Mjesec")
            .Rows.Add("ANN", "Godina")
        End With

        ' EDokumentPopuniPorez looks up a tax's CategoryID here and copies CategoryName,
        ' SchemeName and SchemeTaxTypeCode onto the line. Categories O and E also need an
        ' XMLReason on the tax row.
        _TablicaTaxType = New DataTable("TablicaTaxType")
        With _TablicaTaxType
            .Columns.Add("CategoryID", GetType(System.String))
            .Columns.Add("CategoryName", GetType(System.String))
            .Columns.Add("SchemeName", GetType(System.String))
            .Columns.Add("SchemeTaxTypeCode", GetType(System.String))
            .Columns.Add("DisplayName", GetType(System.String))
            .Rows.Add("S", "PDV", "VAT", "StandardRated", "PDV")
            .Rows.Add("E", "OSLOBOĐENO_POREZA", "FRE", "ZeroRated", "Oslobođeno poreza")
            .Rows.Add("O", "NEOPOREZIVO", "FRE", "ZeroRated", "Neoporezivo")
            .Rows.Add("B", "PPO", "VAT", "ZeroRated", "Prijenos porezne obveze")
        End With


        _TablicaEANKolona = New DataTable("TablicaEANKolona")
        With _TablicaEANKolona
            .Columns.Add("Kolona", GetType(System.String))
            .Columns.Add("Naziv", GetType(System.String))
            .Rows.Add("Sifra", "Šifra")
            .Rows.Add("Dodatno", "Dodatni podatak")
            .Rows.Add("Kataloski", "Kataloški broj")
        End With

    End Function

    ''' <summary>
    ''' Asks the external program for the status of outbox documents between PreuzimanjeOd and
    ''' PreuzimanjeDo. The temp folder is emptied first, so a result file found afterwards is not
    ''' one left by an earlier call. On success DokumentOdgovor holds data.xml, and
    ''' ObradiAzuriranjeDokumenata reads an ArrayOfMerRacunStatus root. Otherwise it throws an
    ''' exception carrying the server text from response.xml, or a generic message.
    ''' </summary>
    Public Sub AzurirajDokumente(m_eoib As String, ByRef DokumentOdgovor As XmlDocument)
        _PreuzeoDokumente = False
        _eUserOIB = m_eoib
        ' When the temp folder cannot be prepared, nothing runs: DokumentOdgovor is left
        ' untouched, PreuzeoDokumente stays False and no exception is thrown.
        If OcistiEDirektorij() Then
            Dim pProcess As New Process
            With pProcess.StartInfo
                Dim params As String
                params = "-method getstatus "
                ' Each user-supplied value goes through NavodnikArgument, so spaces, quotes and
                ' trailing backslashes reach the program as a single argument.
                params = params & "-id " & NavodnikArgument(_eUserName) & " "
                params = params & "-pass " & NavodnikArgument(_ePassword) & " "
                params = params & "-oib " & NavodnikArgument(_eUserOIB) & " "
                params = params & "-softwareid  " & eSoftwareID & " "
                params = params & "-hidemessagebox "

                ' Dates are written as year-month-day, a literal T, then 24-hour time with
                ' seconds; the default window start is therefore written with time 00:00:01.
                params = params & "-startdate " & Format(_PreuzimanjeOd, "yyyy-MM-ddTHH:mm:ss") & " "
                params = params & "-enddate " & Format(_PreuzimanjeDo, "yyyy-MM-ddTHH:mm:ss") & " "
                params = params & "-container outbox "
                ' The output folder is the temp folder that OcistiEDirektorij has just emptied,
                ' and every result file below is read from there.
                params = params & "-outputdir """ & Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP"" "
                .WindowStyle = ProcessWindowStyle.Hidden
                .Arguments = params
                .FileName = Me.eRacuniExePath
                ' With UseShellExecute set to True, no output is redirected, so results come back
                ' only as files in the output folder.
                .UseShellExecute = True
            End With
            pProcess.Start()
            ' Loops until the program exits, keeping the calling thread busy. The result files are
            ' read only after the exit, when the program has finished writing them.
            Do
            Loop Until pProcess.HasExited

            ' data.xml marks a successful status answer; when response.xml is present instead, it
            ' holds the server's error text.
            If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP\data.xml") Then
                DokumentOdgovor = New XmlDocument
                DokumentOdgovor.XmlResolver = Nothing
                DokumentOdgovor.Load(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP\data.xml")
                PreuzeoDokumente = True
            Else
                If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP\response.xml") Then
                    DokumentOdgovor = New XmlDocument
                    DokumentOdgovor.XmlResolver = Nothing
                    DokumentOdgovor.Load(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP\response.xml")
                    ' The second child node of response.xml carries the server message. The two
                    ' Replace calls strip a fixed prefix and suffix around it, so only the message
                    ' text reaches the exception.
                    If DokumentOdgovor.ChildNodes(1).InnerText.Length > 0 Then
                        Throw New Exception("Poslužitelj je odgovorio :" & vbCrLf & DokumentOdgovor.ChildNodes(1).InnerText.Replace("{"""":{""Value"":"""",""Messages"":[""", "").Replace("""]}}", ""))
                    Else
                        Throw New Exception("Server nije odgovorio !")
                    End If
                Else
                    Throw New Exception("Server nije odgovorio !")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as AzurirajDokumente, but with the receive method on the inbox container. Success
    ''' is invoicearray.xml, which is handed back through DokumentOdgovor;
    ''' ObradiPreuzimanjeDokumenata reads an ArrayOfInvoices root.
    ''' </summary>
    Public Sub PreuzmiDokumente(m_eoib As String, ByRef DokumentOdgovor As XmlDocument)
        _PreuzeoDokumente = False
        _eUserOIB = m_eoib
        If OcistiEDirektorij() Then
            Dim pProcess As New Process
            With pProcess.StartInfo
                Dim params As String
                params = "-method receive "
                params = params & "-id " & NavodnikArgument(_eUserName) & " "
                params = params & "-pass " & NavodnikArgument(_ePassword) & " "
                params = params & "-oib " & NavodnikArgument(_eUserOIB) & " "
                params = params & "-softwareid  " & eSoftwareID & " "
                params = params & "-hidemessagebox "

                params = params & "-startdate " & Format(_PreuzimanjeOd, "yyyy-MM-ddTHH:mm:ss") & " "
                params = params & "-enddate " & Format(_PreuzimanjeDo, "yyyy-MM-ddTHH:mm:ss") & " "
                params = params & "-container inbox "
                params = params & "-outputdir """ & Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP"" "
                .WindowStyle = ProcessWindowStyle.Hidden
                .Arguments = params
                .FileName = Me.eRacuniExePath
                .UseShellExecute = True
            End With
            pProcess.Start()
            Do
            Loop Until pProcess.HasExited

            ' invoicearray.xml marks success, and response.xml is the error path, handled the same
            ' way as for status requests.
            If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP\invoicearray.xml") Then
                DokumentOdgovor = New XmlDocument
                DokumentOdgovor.XmlResolver = Nothing
                DokumentOdgovor.Load(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP\invoicearray.xml")
                PreuzeoDokumente = True
            Else
                If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP\response.xml") Then
                    DokumentOdgovor = New XmlDocument
                    DokumentOdgovor.XmlResolver = Nothing
                    DokumentOdgovor.Load(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP\response.xml")
                    If DokumentOdgovor.ChildNodes(1).InnerText.Length > 0 Then
                        Throw New Exception("Poslužitelj je odgovorio :" & vbCrLf & DokumentOdgovor.ChildNodes(1).InnerText.Replace("{"""":{""Value"":"""",""Messages"":[""", "").Replace("""]}}", ""))
                    Else
                        Throw New Exception("Server nije odgovorio !")
                    End If
                Else
                    Throw New Exception("Server nije odgovorio !")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Quotes one value by the usual Windows command-line parsing rules. A quote gets a backslash,
    ''' and every backslash directly before it is doubled. Trailing backslashes are doubled because
    ''' the closing quote follows them. Examples: a"b becomes "a\"b", x\"y becomes "x\\\"y", and ab\
    ''' becomes "ab\\". Nothing gives an empty quoted pair.
    ''' </summary>
    Private Function NavodnikArgument(ByVal vrijednost As String) As String
        If vrijednost Is Nothing Then vrijednost = String.Empty
        vrijednost = System.Text.RegularExpressions.Regex.Replace(vrijednost, "(\\*)""", "$1$1\""")
        vrijednost = System.Text.RegularExpressions.Regex.Replace(vrijednost, "(\\+)$", "$1$1")
        Return """" & vrijednost & """"
    End Function

    Private _TablicaAzurirani As DataTable

    Public Property TablicaAzurirani() As DataTable
        Get
            Return _TablicaAzurirani
        End Get
        Set(ByVal m_tab As DataTable)
            _TablicaAzurirani = m_tab
            NotifyPropertyChanged("TablicaAzurirani")
        End Set
    End Property

    ''' <summary>
    ''' Applies a status answer to the loaded list. Each child of ArrayOfMerRacunStatus gives an ID,
    ''' matched against ElectronicID, and a Status. Only a single match is updated, both in
    ''' TablicaDokumenti and in ERacuni through AzurirajStatusBaza. Documents not in the list, for
    ''' example outside the current date filter, are skipped, and their database status is not
    ''' changed.
    ''' </summary>
    Public Sub ObradiAzuriranjeDokumenata(ByVal xmlDokument As XmlDocument)
        Try
            ' Cleared first, so TablicaAzurirani holds only this answer's changes, even when
            ' parsing stops part way.
            _TablicaAzurirani.Rows.Clear()
            Dim xmlNode As XmlNode

            xmlNode = xmlDokument.Item("ArrayOfMerRacunStatus")

            Dim xElectronicID As Integer
            Dim xStatusDokumenta As Integer
            Dim xVrstaDokumenta As Integer
            For i = 0 To xmlNode.ChildNodes.Count - 1
                With xmlNode.ChildNodes(i)
                    ' CInt throws on a non-numeric ID or Status. The outer Catch then ends the
                    ' loop silently, and the updates already made stay in place.
                    xElectronicID = CInt(.Item("ID").InnerText)
                    xStatusDokumenta = CInt(.Item("Status").InnerText)
                    Dim red() As DataRow = _TablicaDokumenti.Select("ElectronicID = " & xElectronicID.ToString)
                    Dim _row As DataRow


                    If red.Length = 1 Then
                        _row = red(0)
                        _row("StatusDokumenta") = xStatusDokumenta
                        AzurirajStatusBaza(_row)
                        xVrstaDokumenta = CInt(_row("VrstaDokumenta"))
                        ' Only VrstaDokumenta 1 to 7 is recorded; negative values and 8 are
                        ' updated but not reported. For example, a row with type 3 and new status
                        ' 40 adds (3, its IDDokument, 40).
                        If xVrstaDokumenta > 0 And xVrstaDokumenta < 8 Then
                            Try
                                _TablicaAzurirani.Rows.Add(xVrstaDokumenta, _row("IDDokument"), _row("StatusDokumenta"))
                            Catch ex As Exception

                            End Try
                        End If


                    End If
                End With
            Next i
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Dispatches each child of ArrayOfInvoices by element name and ignores other names. The outer
    ''' Try wraps the whole loop, so an exception escaping a handler skips the remaining children. A
    ''' missing root also ends here without a message.
    ''' </summary>
    Public Sub ObradiPreuzimanjeDokumenata(ByVal xmlDokument As XmlDocument)
        Try
            Dim xmlNode As XmlNode

            xmlNode = xmlDokument.Item("ArrayOfInvoices")
            For i = 0 To xmlNode.ChildNodes.Count - 1
                Select Case xmlNode.ChildNodes(i).Name
                    Case "OutgoingDocumentsData"
                        ObradiOutgoingDocumentsData(xmlNode.ChildNodes(i))
                    Case "OutgoingInvoicesData"

                        ObradiOutgoingInvoicesData(xmlNode.ChildNodes(i))

                End Select
            Next i


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Turns one OutgoingDocumentsData node into a saved file, an ERacuni row and a
    ''' TablicaDokumenti row. The duplicate check runs before the Try and looks only at rows already
    ''' in the list. A document that is already in the database but filtered out of the list is
    ''' therefore processed again, and DodajRedakRacun replaces its database row.
    ''' </summary>
    Public Function ObradiOutgoingDocumentsData(ByVal xmlNode As XmlNode) As Boolean
        Dim _row As DataRow = Nothing
        If _TablicaDokumenti.Select("ElectronicID =" & xmlNode("Receipt")("ElectronicID").InnerText).Length > 0 Then Return False

        Try


            _row = _TablicaDokumenti.NewRow

            ' The payload element is GeneralDocument when that name appears anywhere in the node's
            ' XML, and ResponseDocument otherwise. The field paths below go two levels into it
            ' through FirstChild.FirstChild.
            Dim ElementDokumenta As String = "GeneralDocument"
            If Not xmlNode.InnerXml.Contains(ElementDokumenta) Then
                ElementDokumenta = "ResponseDocument"
                If Not xmlNode.InnerXml.Contains(ElementDokumenta) Then
                    MsgBox("Nova vrsta")
                End If
            End If
            ' Received rows have no local document, so IDDokument is -1, VrstaDokumenta -2 and the
            ' status starts at 40.
            _row("IDDokument") = -1
            _row("VrstaDokumenta") = -2
            _row("StatusDokumenta") = 40
            _row("DatumObrade") = Now


            _row("ElectronicID") = xmlNode("Receipt")("ElectronicID").InnerText

            ' The XmlNode indexer matches the qualified name, so prefixes such as cac: and cbc:
            ' must appear exactly as in the received XML. A missing element throws, and the Catch
            ' then drops the document.
            _row("NAZIV_SENDER") = xmlNode(ElementDokumenta).FirstChild.FirstChild("cac:SenderParty")("cac:PartyLegalEntity")("cbc:RegistrationName").InnerText
            _row("OIB_SENDER") = xmlNode("Header")("Sender")("cbc:CompanyID").InnerText
            _row("MAIL_SENDER") = xmlNode("Header")("Sender")("cbc:ElectronicMail").InnerText

            _row("NAZIV_PRIMATELJ") = xmlNode(ElementDokumenta).FirstChild.FirstChild("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:RegistrationName").InnerText
            _row("OIB_PRIMATELJ") = xmlNode(ElementDokumenta).FirstChild.FirstChild("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:CompanyID").InnerText
            _row("MAIL_PRIMATELJ") = xmlNode("Header")("Recipient")("cbc:ElectronicMail").InnerText

            _row("BROJ_RACUNA") = xmlNode("Header")("DocumentWorkflow")("DocumentID").InnerText
            _row("DATUM_RACUNA") = xmlNode(ElementDokumenta).FirstChild.FirstChild("cbc:IssueDate").InnerText
            _row("VRIJEME_RACUNA") = xmlNode(ElementDokumenta).FirstChild.FirstChild("cbc:IssueTime").InnerText


            ' Any earlier folder for this ElectronicID is deleted with its contents, so a repeated
            ' download starts from an empty folder.
            If System.IO.Directory.Exists(PutDoRootDirektorija & "\IN\" & _row("ElectronicID").ToString) Then System.IO.Directory.Delete(PutDoRootDirektorija & "\IN\" & _row("ElectronicID").ToString, True)
            System.IO.Directory.CreateDirectory(PutDoRootDirektorija & "\IN\" & _row("ElectronicID").ToString)

            ' The filename attribute has each of / \ : " | ? * replaced by an underscore before it
            ' is joined to the folder; for example, inv/3?.xml becomes inv_3_.xml.
            _row("FILE_NAME") = PutDoRootDirektorija & "\IN\" & _row("ElectronicID").ToString & "/" & xmlNode(ElementDokumenta).FirstChild.FirstChild("cac:Attachment").FirstChild.Attributes.GetNamedItem("filename").InnerText.Replace("/", "_").Replace("\", "_").Replace(":", "_").Replace("""", "_").Replace("|", "_").Replace("?", "_").Replace("*", "_")

            If Not NapraviDatoteku(xmlNode(ElementDokumenta).FirstChild.FirstChild("cac:Attachment").FirstChild.InnerText, _row("FILE_NAME").ToString) Then
                Exit Function
            End If
            ' After the file is written, only the bare file name is kept, both in the list row and
            ' in the database row.
            _row("FILE_NAME") = System.IO.Path.GetFileName(_row("FILE_NAME").ToString)
            ' The database insert comes before Rows.Add, so the row enters the list with the ID
            ' that DodajRedakRacun sets; when the insert fails, no row is added.
            If Not Me.DodajRedakRacun(_row) Then Exit Function
            ' DatumDokumenta is parsed from the date and time text; text that cannot be parsed
            ' becomes DBNull instead of raising an error.
            If _row("DATUM_RACUNA").ToString.Length > 0 Then _row("DatumDokumenta") = If(DajDatumDokumenta(_row("DATUM_RACUNA").ToString, _row("VRIJEME_RACUNA").ToString), DBNull.Value)
            _TablicaDokumenti.Rows.Add(_row)

        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Joins the date and time with a space and parses the result with CDate, which follows the
    ''' current culture. Returns Nothing for an empty date or for any text CDate rejects. A time
    ''' without a date is ignored.
    ''' </summary>
    Private Function DajDatumDokumenta(ByVal strDatum As String, ByVal strVrijeme As String) As Nullable(Of DateTime)
        Dim datDatum As Nullable(Of DateTime)
        Try
            If strDatum.Length > 0 Then
                If strVrijeme.Length > 0 Then
                    datDatum = CDate(strDatum & " " & strVrijeme)
                Else
                    datDatum = CDate(strDatum)
                End If
            End If
        Catch ex As Exception
        End Try
        Return datDatum
    End Function

    ''' <summary>
    ''' Returns the object's ToString text, or an empty string for Nothing or when ToString throws.
    ''' </summary>
    Private Function DajString(ByVal objekt As Object) As String
        Dim stringObjekt As String = String.Empty
        Try
            If Not objekt Is Nothing Then stringObjekt = objekt.ToString
        Catch ex As Exception
        End Try

        Return stringObjekt
    End Function

    ''' <summary>
    ''' Decodes the base64 text before opening the file, so invalid base64 fails without creating a
    ''' file. FileMode.Create overwrites any existing file. Any failure shows the message and
    ''' returns False; callers then stop, or skip that attachment.
    ''' </summary>
    Private Function NapraviDatoteku(ByVal m_base64 As String, ByVal m_filename As String) As Boolean
        Try
            Dim dat = Convert.FromBase64String(m_base64)
            Dim stream As New System.IO.FileStream(m_filename, IO.FileMode.Create)
            stream.Write(dat, 0, dat.Length)
            stream.Close()
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handles one OutgoingInvoicesData node. The first AttachedDocument gives the main file, and
    ''' any further children of its parent are extra attachments. The Daj helpers read the party,
    ''' number and date fields, and return empty strings where a path is missing. When the main
    ''' attachment has no filename, no folder is touched, no file is written and no row is added.
    ''' </summary>
    Public Function ObradiOutgoingInvoicesData(ByVal xmlNode As XmlNode) As Boolean
        Dim red As DataRow = Nothing
        If _TablicaDokumenti.Select("ElectronicID =" & xmlNode("OutgoingInvoice")("ElectronicID").InnerText).Length > 0 Then Return False

        Try


            red = _TablicaDokumenti.NewRow

            Dim ElementDokumenta As String = "OutgoingInvoicesData"
            If Not xmlNode.InnerXml.Contains(ElementDokumenta) Then
                ElementDokumenta = "ResponseDocument"
                If Not xmlNode.InnerXml.Contains(ElementDokumenta) Then
                    MsgBox("Nova vrsta")
                End If
            End If
            red("IDDokument") = -1
            red("VrstaDokumenta") = -2
            red("StatusDokumenta") = 40
            red("DatumObrade") = Now
            ' The helpers read both this node and the Invoice element under
            ' OutgoingInvoice/InvoiceEnvelope; which source comes first differs from helper to
            ' helper.
            Dim xmlNodeAtt As XmlNode = xmlNode("OutgoingInvoice")("AttachedDocumentEnvelope")("AttachedDocument")

            red("ElectronicID") = xmlNode("OutgoingInvoice")("ElectronicID").InnerText

            red("NAZIV_SENDER") = DajNazivPosiljatelj(xmlNode, xmlNodeAtt)
            red("OIB_SENDER") = DajOIBPosiljatelj(xmlNode, xmlNodeAtt)
            red("MAIL_SENDER") = DajMailPosiljatelj(xmlNode, xmlNodeAtt)

            red("NAZIV_PRIMATELJ") = DajNazivPrimatelj(xmlNode, xmlNodeAtt)
            red("OIB_PRIMATELJ") = DajOIBPrimatelj(xmlNode, xmlNodeAtt)
            red("MAIL_PRIMATELJ") = DajMailPrimatelj(xmlNode, xmlNodeAtt)

            red("BROJ_RACUNA") = DajBrojRacuna(xmlNode, xmlNodeAtt)
            red("DATUM_RACUNA") = DajDatumRacuna(xmlNode, xmlNodeAtt)
            red("VRIJEME_RACUNA") = DajVrijemeRacuna(xmlNode, xmlNodeAtt)

            Dim _file_name As String = DajFileName(xmlNodeAtt)

            If _file_name.Length > 0 Then

                If System.IO.Directory.Exists(PutDoRootDirektorija & "\IN\" & red("ElectronicID").ToString) Then System.IO.Directory.Delete(PutDoRootDirektorija & "\IN\" & red("ElectronicID").ToString, True)
                System.IO.Directory.CreateDirectory(PutDoRootDirektorija & "\IN\" & red("ElectronicID").ToString)

                _file_name = PutDoRootDirektorija & "\IN\" & red("ElectronicID").ToString & "/" & _file_name.Replace("/", "_").Replace("\", "_").Replace(":", "_").Replace("""", "_").Replace("|", "_").Replace("?", "_").Replace("*", "_")
                red("FILE_NAME") = _file_name

                If Not NapraviDatoteku(xmlNodeAtt("cac:Attachment").FirstChild.InnerText, red("FILE_NAME").ToString) Then
                    Exit Function
                End If
                red("FILE_NAME") = System.IO.Path.GetFileName(red("FILE_NAME").ToString)

                Dim _privitci_list As String = String.Empty


                ' Siblings after the first AttachedDocument go into an ATT subfolder, each name
                ' made unique by provjeriFIleName. The names of written files are joined with
                ' semicolons; for example, two attachments both named a.pdf give a.pdf;a(1).pdf. A
                ' failed write leaves that name out, and with only one AttachedDocument Privitci
                ' stays DBNull.
                If xmlNodeAtt.ParentNode.ChildNodes.Count > 1 Then

                    System.IO.Directory.CreateDirectory(PutDoRootDirektorija & "\IN\" & red("ElectronicID").ToString & "\ATT")
                    For _rbr_privitka = 1 To xmlNodeAtt.ParentNode.ChildNodes.Count - 1
                        _file_name = DajFileName(xmlNodeAtt.ParentNode.ChildNodes(_rbr_privitka))
                        If _file_name.Length > 0 Then
                            _file_name = provjeriFIleName(PutDoRootDirektorija & "\IN\" & red("ElectronicID").ToString & "\ATT\" & _file_name.Replace("/", "_").Replace("\", "_").Replace(":", "_").Replace("""", "_").Replace("|", "_").Replace("?", "_").Replace("*", "_"))
                            If NapraviDatoteku(xmlNodeAtt.ParentNode.ChildNodes(_rbr_privitka)("cac:Attachment").FirstChild.InnerText, _file_name) Then
                                If _privitci_list.Length > 0 Then
                                    _privitci_list = _privitci_list & ";" & System.IO.Path.GetFileName(_file_name)
                                Else
                                    _privitci_list = System.IO.Path.GetFileName(_file_name)
                                End If
                            End If
                        End If
                    Next _rbr_privitka
                    red("Privitci") = _privitci_list
                End If

                ' Inserted into ERacuni first, so the ID is known before the row joins the list.
                If Not Me.DodajRedakRacun(red) Then Exit Function
                If red("DATUM_RACUNA").ToString.Length > 0 Then red("DatumDokumenta") = If(DajDatumDokumenta(red("DATUM_RACUNA").ToString, red("VRIJEME_RACUNA").ToString), DBNull.Value)
                _TablicaDokumenti.Rows.Add(red)
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Prefers ReceiverParty/PartyLegalEntity/CompanyID in the attached document, then the
    ''' invoice's AccountingCustomerParty. The indexer returns Nothing for a missing child and the
    ''' next lookup on it throws. So the fallback is reached only when ReceiverParty and
    ''' PartyLegalEntity exist without CompanyID; a missing ReceiverParty ends in the Catch with an
    ''' empty string.
    ''' </summary>
    Private Function DajOIBPrimatelj(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt As XmlNode) As String
        Dim p_oib As String = String.Empty
        Try
            If xmlNodeAtt("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:CompanyID") IsNot Nothing Then
                p_oib = xmlNodeAtt("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:CompanyID").InnerText
            ElseIf xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty") IsNot Nothing Then
                If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:Party")("cac:PartyLegalEntity")("cbc:CompanyID") IsNot Nothing Then
                    p_oib = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:Party")("cac:PartyLegalEntity")("cbc:CompanyID").InnerText
                Else
                    p_oib = String.Empty
                End If
            End If
        Catch ex As Exception
            p_oib = String.Empty
        End Try
        Return p_oib
    End Function

    ''' <summary>
    ''' Same lookup as DajOIBPrimatelj for the sender: SenderParty first, then
    ''' AccountingSupplierParty. Here too, a missing intermediate element ends in the Catch with an
    ''' empty string.
    ''' </summary>
    Private Function DajOIBPosiljatelj(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt As XmlNode) As String
        Dim p_oib As String = String.Empty
        Try
            If xmlNodeAtt("cac:SenderParty")("cac:PartyLegalEntity")("cbc:CompanyID") IsNot Nothing Then
                p_oib = xmlNodeAtt("cac:SenderParty")("cac:PartyLegalEntity")("cbc:CompanyID").InnerText
            ElseIf xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty") IsNot Nothing Then
                If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PartyLegalEntity")("cbc:CompanyID") IsNot Nothing Then
                    p_oib = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PartyLegalEntity")("cbc:CompanyID").InnerText
                Else
                    p_oib = String.Empty
                End If
            End If
        Catch ex As Exception
            p_oib = String.Empty
        End Try
        Return p_oib
    End Function

    ''' <summary>
    ''' Takes RegistrationName from SenderParty, or else the text of the first child of
    ''' AccountingSupplierParty/PartyName. Missing intermediate elements give an empty string
    ''' through the Catch.
    ''' </summary>
    Private Function DajNazivPosiljatelj(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt As XmlNode) As String
        Dim p_naziv As String = String.Empty
        Try
            If xmlNodeAtt("cac:SenderParty")("cac:PartyLegalEntity")("cbc:RegistrationName") IsNot Nothing Then
                p_naziv = xmlNodeAtt("cac:SenderParty")("cac:PartyLegalEntity")("cbc:RegistrationName").InnerText
            ElseIf xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty") IsNot Nothing Then
                If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:PartyName").FirstChild IsNot Nothing Then
                    p_naziv = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:PartyName").FirstChild.InnerText
                Else
                    p_naziv = String.Empty
                End If
            End If
        Catch ex As Exception
            p_naziv = String.Empty
        End Try
        Return p_naziv
    End Function

    ''' <summary>
    ''' Mirror of DajNazivPosiljatelj for the receiver: ReceiverParty first, then
    ''' AccountingCustomerParty/PartyName.
    ''' </summary>
    Private Function DajNazivPrimatelj(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt As XmlNode) As String
        Dim p_naziv As String = String.Empty
        Try
            If xmlNodeAtt("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:RegistrationName") IsNot Nothing Then
                p_naziv = xmlNodeAtt("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:RegistrationName").InnerText
            ElseIf xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty") IsNot Nothing Then
                If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:PartyName").FirstChild IsNot Nothing Then
                    p_naziv = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:PartyName").FirstChild.InnerText
                Else
                    p_naziv = String.Empty
                End If
            End If
        Catch ex As Exception
            p_naziv = String.Empty
        End Try
        Return p_naziv
    End Function


    ''' <summary>
    ''' Reads only the invoice: Party/Contact/ElectronicMail first, then
    ''' AccountingContact/ElectronicMail. A missing Party or Contact throws before the second path
    ''' is tried, which gives an empty string.
    ''' </summary>
    Private Function DajMailPrimatelj(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt As XmlNode) As String
        Dim p_mail As String = String.Empty
        Try
            If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty") IsNot Nothing Then
                If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:Party")("cac:Contact")("cbc:ElectronicMail") IsNot Nothing Then
                    p_mail = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:Party")("cac:Contact")("cbc:ElectronicMail").InnerText
                ElseIf xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:AccountingContact")("cbc:ElectronicMail") IsNot Nothing Then
                    p_mail = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:AccountingContact")("cbc:ElectronicMail").InnerText
                Else
                    p_mail = String.Empty
                End If
            Else
                p_mail = String.Empty
            End If
        Catch ex As Exception
            p_mail = String.Empty
        End Try
        Return p_mail
    End Function

    ''' <summary>
    ''' Mirror of DajMailPrimatelj for the supplier side, with the same order and the same empty
    ''' result on a missing element.
    ''' </summary>
    Private Function DajMailPosiljatelj(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt As XmlNode) As String
        Dim p_mail As String = String.Empty
        Try
            If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty") IsNot Nothing Then
                If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:Contact")("cbc:ElectronicMail") IsNot Nothing Then
                    p_mail = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:Contact")("cbc:ElectronicMail").InnerText
                ElseIf xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:AccountingContact")("cbc:ElectronicMail") IsNot Nothing Then
                    p_mail = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:AccountingContact")("cbc:ElectronicMail").InnerText
                Else
                    p_mail = String.Empty
                End If
            Else
                p_mail = String.Empty
            End If
        Catch ex As Exception
            p_mail = String.Empty
        End Try
        Return p_mail
    End Function

    ''' <summary>
    ''' Checks three sources in order: the invoice's cbc:ID, OutgoingInvoice/SupplierInvoiceID, then
    ''' cbc:ID on the attached document. When InvoiceEnvelope or Invoice is missing, the first
    ''' lookup throws, the later sources are not reached, and the result is empty.
    ''' </summary>
    Private Function DajBrojRacuna(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt As XmlNode) As String
        Dim p_brojRacuna As String = String.Empty
        Try
            If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:ID") IsNot Nothing Then
                p_brojRacuna = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:ID").InnerText
            ElseIf xmlNode("OutgoingInvoice")("SupplierInvoiceID") IsNot Nothing Then
                p_brojRacuna = xmlNode("OutgoingInvoice")("SupplierInvoiceID").InnerText
            ElseIf xmlNodeAtt("cbc:ID") IsNot Nothing Then
                p_brojRacuna = xmlNodeAtt("cbc:ID").InnerText
            Else
                p_brojRacuna = String.Empty
            End If
        Catch ex As Exception
            p_brojRacuna = String.Empty
        End Try
        Return p_brojRacuna
    End Function

    ''' <summary>
    ''' Takes the invoice's IssueDate first, then the attached document's. The text is kept as found
    ''' and parsed only later by DajDatumDokumenta.
    ''' </summary>
    Private Function DajDatumRacuna(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt As XmlNode) As String
        Dim p_data As String = String.Empty
        Try
            If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:IssueDate") IsNot Nothing Then
                p_data = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:IssueDate").InnerText
            ElseIf xmlNodeAtt("cbc:IssueDate") IsNot Nothing Then
                p_data = xmlNodeAtt("cbc:IssueDate").InnerText
            Else
                p_data = String.Empty
            End If
        Catch ex As Exception
            p_data = String.Empty
        End Try
        Return p_data
    End Function

    ''' <summary>
    ''' Same order as DajDatumRacuna, for IssueTime; an empty time makes DajDatumDokumenta parse the
    ''' date alone.
    ''' </summary>
    Private Function DajVrijemeRacuna(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt As XmlNode) As String
        Dim p_vrijeme As String = String.Empty
        Try
            If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:IssueTime") IsNot Nothing Then
                p_vrijeme = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:IssueTime").InnerText
            ElseIf xmlNodeAtt("cbc:IssueTime") IsNot Nothing Then
                p_vrijeme = xmlNodeAtt("cbc:IssueTime").InnerText
            Else
                p_vrijeme = String.Empty
            End If
        Catch ex As Exception
            p_vrijeme = String.Empty
        End Try
        Return p_vrijeme
    End Function

    ''' <summary>
    ''' Reads the filename attribute of the first child of cac:Attachment. An empty result makes the
    ''' caller skip that main document or attachment.
    ''' </summary>
    Private Function DajFileName(ByVal xmlNodeAtt As XmlNode) As String
        Dim p_fileName As String = String.Empty
        Try
            If xmlNodeAtt("cac:Attachment").FirstChild.Attributes.GetNamedItem("filename") IsNot Nothing Then
                p_fileName = xmlNodeAtt("cac:Attachment").FirstChild.Attributes.GetNamedItem("filename").InnerText
            Else
                p_fileName = String.Empty
            End If
        Catch ex As Exception
            p_fileName = String.Empty
        End Try
        Return p_fileName
    End Function


    ''' <summary>
    ''' Creates the temp folder under the Personal folder if needed, and deletes the four result
    ''' files the external program may leave there. Both process-calling methods run this first.
    ''' Returns False after a critical message box when any step fails.
    ''' </summary>
    Public Function OcistiEDirektorij() As Boolean
        Try
            If Not System.IO.Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP") Then
                System.IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP")
            End If
            If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP\data.xml") Then
                System.IO.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP\data.xml")
            End If
            If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP\invoice.xml") Then
                System.IO.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP\invoice.xml")
            End If
            If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP\invoicearray.xml") Then
                System.IO.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP\invoicearray.xml")
            End If
            If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP\response.xml") Then
                System.IO.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\inFarkturiranje_TEMP\response.xml")
            End If
            Return True
        Catch ex As Exception
            MsgBox("Došlo je do greške kod čišćenja direktorija u kojem se sprema odgovor sa poslužitelja !" & vbCrLf & "Opis greške : " & Space(10) & ex.Message, MsgBoxStyle.Critical, "Greška")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the row's StatusDokumenta to every ERacuni row with the same ElectronicID. Returns
    ''' True when at least one row changed. Returns False when none matched, by reaching the end of
    ''' the function, or after a message box on error.
    ''' </summary>
    Private Function AzurirajStatusBaza(ByVal redak As DataRow) As Boolean
        Using connection As New SQLiteConnection(_ConnString)
            Try
                Dim sqlStr As String

                connection.Open()
                sqlStr = "UPDATE ERacuni SET StatusDokumenta = @StatusDokumenta WHERE ElectronicID = @ElectronicID"
                Dim sqlCom As New SQLiteCommand(sqlStr, connection)
                sqlCom.Parameters.AddWithValue("@StatusDokumenta", redak("StatusDokumenta"))
                sqlCom.Parameters.AddWithValue("@ElectronicID", redak("ElectronicID"))
                Dim linije_utjecaja As Integer = sqlCom.ExecuteNonQuery()
                If linije_utjecaja > 0 Then Return True
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            Finally
                connection.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Replaces the ERacuni row for the row's ElectronicID in one transaction: count, delete if
    ''' present, then insert. The new rowid from last_insert_rowid is written to the row's ID
    ''' column, and only then is the transaction committed. Any error rolls back, so the earlier
    ''' database row is kept.
    ''' </summary>
    Private Function DodajRedakRacun(ByVal redak As DataRow) As Boolean
        Using connection As New SQLiteConnection(_ConnString)
            Dim transaction As SQLiteTransaction = Nothing
            Try
                Dim sqlStr As String
                connection.Open()

                transaction = connection.BeginTransaction

                sqlStr = "SELECT COUNT(*) FROM ERacuni WHERE ElectronicID = @ElectronicID"
                Dim sqlCom As New SQLiteCommand(sqlStr, connection)
                ' The same command object is reused for the delete and the insert, so it stays
                ' bound to this transaction.
                sqlCom.Transaction = transaction
                sqlCom.Parameters.AddWithValue("@ElectronicID", redak("ElectronicID"))

                Dim _exist As Object = sqlCom.ExecuteScalar
                ' An existing row is deleted rather than updated, so a document received again
                ' gets a new rowid.
                If _exist IsNot Nothing AndAlso Not _exist.Equals(System.DBNull.Value) AndAlso CInt(_exist) > 0 Then
                    sqlStr = "DELETE FROM ERacuni WHERE ElectronicID = @ElectronicID"
                    sqlCom.CommandText = sqlStr
                    sqlCom.ExecuteNonQuery()

                End If

                sqlStr = "INSERT INTO ERacuni (IDDokument, VrstaDokumenta, NazivSender, OIBSender, MailSender, NazivPrimatelj, OIBPrimatelj, MailPrimatelj, BrojDokumenta, DatumDokumenta, FileName, ElectronicID, StatusDokumenta, DatumObrade, Privitci)" & _
                    " VALUES (@IDDokument, @VrstaDokumenta, @NazivSender, @OIBSender, @MailSender, @NazivPrimatelj, @OIBPrimatelj, @MailPrimatelj, @BrojDokumenta, @DatumDokumenta, @FileName, @ElectronicID, @StatusDokumenta, @DatumObrade, @Privitci);SELECT last_insert_rowid()"

                ' The count query's parameter is cleared because the insert adds its own full set,
                ' ElectronicID included.
                sqlCom.Parameters.Clear()
                With sqlCom.Parameters
                    .AddWithValue("@IDDokument", redak("IDDokument"))
                    .AddWithValue("@VrstaDokumenta", redak("VrstaDokumenta"))
                    .AddWithValue("@NazivSender", redak("NAZIV_SENDER"))
                    .AddWithValue("@OIBSender", redak("OIB_SENDER"))
                    .AddWithValue("@MailSender", redak("MAIL_SENDER"))
                    .AddWithValue("@NazivPrimatelj", redak("NAZIV_PRIMATELJ"))
                    .AddWithValue("@OIBPrimatelj", redak("OIB_PRIMATELJ"))
                    .AddWithValue("@MailPrimatelj", redak("MAIL_PRIMATELJ"))
                    .AddWithValue("@BrojDokumenta", redak("BROJ_RACUNA"))
                    ' The stored date is parsed again from the text columns rather than taken from
                    ' DatumDokumenta, which the callers set only after this insert.
                    .AddWithValue("@DatumDokumenta", DajDatumDokumenta(redak("DATUM_RACUNA").ToString, redak("VRIJEME_RACUNA").ToString))
                    .AddWithValue("@FileName", redak("FILE_NAME"))
                    .AddWithValue("@ElectronicID", redak("ElectronicID"))
                    .AddWithValue("@StatusDokumenta", redak("StatusDokumenta"))
                    .AddWithValue("@DatumObrade", redak("DatumObrade"))
                    .AddWithValue("@Privitci", redak("Privitci"))
                End With
                sqlCom.CommandText = sqlStr
                Dim lastID As Object = sqlCom.ExecuteScalar
                ' When no rowid comes back, the rollback also restores any row deleted above.
                If lastID IsNot Nothing AndAlso Not lastID.Equals(System.DBNull.Value) Then
                    redak("ID") = lastID
                    transaction.Commit()
                    Return True
                Else
                    transaction.Rollback()
                    Return False
                End If

            Catch ex As Exception
                If transaction IsNot Nothing Then transaction.Rollback()
                MsgBox(ex.Message)
                Return False
            Finally
                connection.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Removes every list row with the same ElectronicID and then adds the given row, so the list
    ''' holds one row per ElectronicID; it returns True in every case.
    ''' </summary>
    Private Function DodajRedakRacunTablica(ByVal redak As DataRow) As Boolean

        Dim red() As DataRow = _TablicaDokumenti.Select("ElectronicID = " & redak("ElectronicID").ToString)
        If red.Length > 0 Then
            For _delete_red = red.Length - 1 To 0 Step -1
                _TablicaDokumenti.Rows.Remove(red(_delete_red))
            Next
        End If

        _TablicaDokumenti.Rows.Add(redak)
        Return True
    End Function

    ''' <summary>
    ''' Finds the latest DatumObrade among ERacuni rows with VrstaDokumenta below -1, which includes
    ''' the -2 given to received rows. It stores that value in DatumZadnjePreuzimanje, or Nothing
    ''' when there is none, and moves PreuzimanjeDo to the current time. Fields are set directly, so
    ''' no PropertyChanged is raised; the result is always 1.
    ''' </summary>
    Public Function DajDatumZadnjegPreuzimanja() As Byte
        Using connection As New SQLiteConnection(_ConnString)
            Try
                connection.Open()
                Dim sqlStr As String = _
                      "SELECT MAX(DatumObrade)  FROM ERacuni WHERE VrstaDokumenta < -1"

                ' CommandBehavior.CloseConnection closes the connection as soon as the scalar is
                ' read.
                Dim _max_value As Object = New SQLiteCommand(sqlStr, connection).ExecuteScalar(CommandBehavior.CloseConnection)
                If _max_value IsNot Nothing AndAlso Not _max_value.Equals(System.DBNull.Value) Then
                    _DatumZadnjePreuzimanje = CDate(_max_value)
                Else
                    _DatumZadnjePreuzimanje = Nothing
                End If
                _PreuzimanjeDo = Now
            Catch ex As Exception
                MsgBox("Došlo je do greške kod popunjavanja baze !" & vbCrLf & "Opis greške : " & ex.Message)
            Finally
                connection.Close()
                _Popunjavam = False
            End Try
        End Using
        Return 1
    End Function

#Region "Pozivni procesi"
    ''' <summary>
    ''' Reloads TablicaDokumenti from ERacuniView. With the default -1 it applies the date range and
    ''' every active filter; any other value loads the single row with that ID and ignores all
    ''' filters. The list is cleared before the query, so after an error it is empty or partly
    ''' filled.
    ''' </summary>
    Public Sub Popuni(Optional ByVal _id_racun As Integer = -1)

        Using connection As New SQLiteConnection(_ConnString)
            Try
                Me._Popunjavam = True
                Me.TablicaDokumenti.Rows.Clear()
                connection.Open()
                Dim sqlStr As String = _
                       "SELECT * FROM [ERacuniView] "

                If _id_racun = -1 Then
                    ' The date range applies to DatumObrade, the processing time, not to the
                    ' document date.
                    sqlStr = sqlStr & "WHERE DatumObrade BETWEEN @DatumOd AND @DatumDo "

                    If _FilterPrimatelj.Length > 0 Then sqlStr = sqlStr & " AND KolonaNaziv LIKE @FilterPrimatelj"
                    If _FilterOIB.Length > 0 Then sqlStr = sqlStr & " AND KolonaOIB LIKE @FilterOIB"
                    If _FilterMail.Length > 0 Then sqlStr = sqlStr & " AND KolonaMail LIKE @FilterMail"
                    If _FilterElectronicID.Length > 0 Then sqlStr = sqlStr & " AND ElectronicID LIKE @FilterElectronicID"
                    ' The status and view conditions are built from integers, so they are appended
                    ' to the text without parameters.
                    If _FilterStatusDokumenta > -1 Then sqlStr = sqlStr & " AND StatusDokumenta =" & _FilterStatusDokumenta.ToString
                    If _VrstaPregled > -1 Then
                        ' 0 keeps VrstaDokumenta above -1; any other positive VrstaPregled keeps
                        ' negative values.
                        If _VrstaPregled = 0 Then
                            sqlStr = sqlStr & " AND VrstaDokumenta >-1 "
                        Else
                            sqlStr = sqlStr & " AND VrstaDokumenta <0 "
                        End If
                    End If
                Else
                    sqlStr = sqlStr & "WHERE ID = " & _id_racun.ToString
                End If


                Dim sqlCom As New SQLiteCommand(sqlStr, connection)
                If _id_racun = -1 Then
                    ' Only the date parts are used. For example, DatumOd at 00:00:01 and DatumDo
                    ' at 10:30 become midnight and 23:59:59 of their own days.
                    sqlCom.Parameters.AddWithValue("@DatumOd", New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    sqlCom.Parameters.AddWithValue("@DatumDo", New Date(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                    ' Percent signs typed by the user are removed and the text is wrapped in
                    ' percent signs, so entering 50% searches for values that contain 50.
                    If _FilterPrimatelj.Length > 0 Then sqlCom.Parameters.AddWithValue("@FilterPrimatelj", "%" & _FilterPrimatelj.Replace("%", "") & "%")
                    If _FilterOIB.Length > 0 Then sqlCom.Parameters.AddWithValue("@FilterOIB", "%" & _FilterOIB.Replace("%", "") & "%")
                    If _FilterMail.Length > 0 Then sqlCom.Parameters.AddWithValue("@FilterMail", "%" & _FilterMail.Replace("%", "") & "%")
                    If _FilterElectronicID.Length > 0 Then sqlCom.Parameters.AddWithValue("@FilterElectronicID", "%" & _FilterElectronicID.Replace("%", "") & "%")
                End If

                Dim red As DataRow = Nothing
                Dim reader As SQLiteDataReader = sqlCom.ExecuteReader(CommandBehavior.CloseConnection)
                While reader.Read
                    red = Me.TablicaDokumenti.NewRow()

                    For i = 0 To reader.FieldCount - 1
                        ' Fields are copied by position, so the view's column order must match
                        ' TablicaDokumenti. A view with more than 21 columns throws here, and the
                        ' Catch reports it.
                        red(i) = reader(i)
                    Next i
                    Me.TablicaDokumenti.Rows.Add(red)
                End While
                reader.Close()
            Catch ex As Exception
                MsgBox("Došlo je do greške kod popunjavanja baze !" & vbCrLf & "Opis greške : " & ex.Message)
            Finally
                connection.Close()
                Me._Popunjavam = False
            End Try
            Return
        End Using
    End Sub

    ''' <summary>
    ''' False when OIB, Mail, Adresa, Mjesto or Posta is empty, and True for a complete partner or a
    ''' Nothing row.
    ''' </summary>
    Public Function ProvijeraERacuniPartner(ByVal redak As DataRow) As Boolean
        If Not redak Is Nothing Then
            If redak("OIB").ToString.Length = 0 OrElse redak("Mail").ToString.Length = 0 OrElse redak("Adresa").ToString.Length = 0 OrElse redak("Mjesto").ToString.Length = 0 OrElse redak("Posta").ToString.Length = 0 Then
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns False once the row has any ElectronicID text. Returns True for Nothing, or for an
    ''' empty or DBNull ElectronicID, since DBNull.ToString is empty.
    ''' </summary>
    Public Function ProvijeraERacuniMozeStatus(ByVal redak As DataRow) As Boolean
        If Not redak Is Nothing Then
            If redak("ElectronicID").ToString.Length > 0 Then
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Looks the unit name up in kGlavna.TablaMjere with single quotes doubled for the filter, so
    ''' O'K becomes 'O''K'. Exactly one match with a non-empty XMLOznaka supplies unitCode; no
    ''' match, several matches or an empty code give H87. Returns True in every case.
    ''' </summary>
    Public Function EDokumentPopuniMjeru(ByVal RedakArtikal As DataRow, ByVal NazivMjera As String) As Boolean
        Dim _red_mjere() As DataRow = kGlavna.TablaMjere.Select("Naziv = '" & NazivMjera.Replace("'", "''") & "'")
        If _red_mjere.Length = 1 Then
            If _red_mjere(0)("XMLOznaka").ToString.Length > 0 Then
                RedakArtikal("unitCode") = _red_mjere(0)("XMLOznaka")
            Else
                RedakArtikal("unitCode") = "H87"
            End If
        Else
            RedakArtikal("unitCode") = "H87"
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fills a line's tax fields from the tax with ID IDPorez. It fails when the tax is not found
    ''' exactly once, has no XMLOznaka, is O or E without XMLReason, or has a code missing from
    ''' TablicaTaxType. CategoryID and POREZ_STOPA are written before the later checks, so a False
    ''' result can leave them set. For example, code S gives PDV, VAT and StandardRated.
    ''' </summary>
    Public Function EDokumentPopuniPorez(ByVal Redak As DataRow, ByVal IDPorez As Integer) As Boolean
        Dim OK As Boolean = True

        Dim _red_porez() As DataRow = kGlavna.TablaPorezi.Select("ID = " & IDPorez.ToString)
        If _red_porez.Length = 1 Then
            If _red_porez(0)("XMLOznaka").ToString.Length > 0 Then
                Redak("CategoryID") = _red_porez(0)("XMLOznaka")
                Redak("POREZ_STOPA") = _red_porez(0)("StopaUkupno")
                ' O and E need a reason text, which must come from XMLReason on the tax row.
                If Redak("CategoryID").ToString = "O" Or Redak("CategoryID").ToString = "E" Then
                    If _red_porez(0)("XMLReason").ToString.Length > 0 Then
                        Redak("XMLReason") = _red_porez(0)("XMLReason")
                        OK = True
                    Else
                        OK = False
                    End If
                Else
                    OK = True
                End If
            Else
                OK = False
            End If
        Else
            OK = False

        End If
        If OK Then
            ' Second lookup: the category letter selects the scheme values from TablicaTaxType,
            ' and the first match is used.
            _red_porez = TablicaTaxType.Select("CategoryID = '" & Redak("CategoryID").ToString & "'")
            If _red_porez.Length > 0 Then
                Redak("CategoryName") = _red_porez(0)("CategoryName")
                Redak("SchemeName") = _red_porez(0)("SchemeName")
                Redak("SchemeTaxTypeCode") = _red_porez(0)("SchemeTaxTypeCode")
            Else
                OK = False
            End If
        End If
        Return OK
    End Function

    Public Function EDokumentPopuniGTIN(ByVal RedakArtikalZaXML As DataRow, ByVal RedakArtikalZaPrintanje As DataRow) As Byte
        'Provjerit EAN podatak da li je vlasnički podatkak ili ID kolona
        Try
            ' For artikal values "0" and "1", copies the column named by
            ' kOpcijeTvrtka.eRacuniEANArtikliKolona into GTIN. Any other value gives an empty
            ' GTIN, and so does a column that cannot be read, through the Catch.
            Select Case RedakArtikalZaPrintanje("artikal").ToString
                Case "0"
                    RedakArtikalZaXML("GTIN") = RedakArtikalZaPrintanje(kOpcijeTvrtka.eRacuniEANArtikliKolona).ToString
                Case "1"
                    RedakArtikalZaXML("GTIN") = RedakArtikalZaPrintanje(kOpcijeTvrtka.eRacuniEANArtikliKolona).ToString
                Case Else
                    RedakArtikalZaXML("GTIN") = String.Empty
            End Select
        Catch ex As Exception
            RedakArtikalZaXML("GTIN") = String.Empty
        End Try
    End Function

#End Region

#Region "INotifyPropertyChanged Members"

    ''' <summary>
    ''' Raises PropertyChanged with the given name. Each setter passes its own property name, so
    ''' bound controls reread just that value; being public, it can be raised for any name.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(info))
    End Sub
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region
End Class
