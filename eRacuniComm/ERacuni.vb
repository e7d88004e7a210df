Imports System.IO
Imports System.Xml
Imports ERacunConnector
Imports Tipovi
Imports Baza
Imports System.Data.SQLite
Imports System.ComponentModel

Public Class ERacuni
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Raised only by the DatumOd, DatumDo and VrstaPregled setters, right after PropertyChanged.
    ''' The text filters and the status filter notify PropertyChanged alone, so a subscriber that
    ''' reloads on this event does not reload when they change. The class never calls Popuni in
    ''' response to this event itself; the subscriber has to.
    ''' </summary>
    Event FilterPromijenjen()
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Connection string for every database call in the class. Each method opens its own
    ''' SQLiteConnection from it and closes that connection in Finally, so no connection is kept
    ''' between calls. The constructor takes the value from the local options and PromijeniFirmu
    ''' replaces it, after which every later read and write goes to the other database.
    ''' </summary>
    Private _ConnString As String
    Private Property ConnString As String
        Get
            Return _ConnString
        End Get
        Set(value As String)
            _ConnString = value
        End Set
    End Property
    ''' <summary>
    ''' Start of the document-date filter. Popuni cuts it back to midnight of the same day, so a
    ''' value holding 14:30 still includes documents from 00:00:00 of that day. The setter raises
    ''' PropertyChanged and then FilterPromijenjen.
    ''' </summary>
    Public Property DatumOd As Date
    Get
        Return _DatumOd
    End Get
    Set(value As Date)
        _DatumOd = value
        NotifyPropertyChanged("DatumOd")
        RaiseEvent FilterPromijenjen()
    End Set
    End Property
    ''' <summary>
    ''' End of the document-date filter. Popuni moves it to 23:59:59 of its day, so the whole last
    ''' day is included whatever time the value carries. Like DatumOd, the setter raises
    ''' FilterPromijenjen as well as PropertyChanged.
    ''' </summary>
    Public Property DatumDo As Date
        Get
            Return _DatumDo
        End Get
        Set(value As Date)
            _DatumDo = value
            NotifyPropertyChanged("DatumDo")
            RaiseEvent FilterPromijenjen()

        End Set
    End Property
    ''' <summary>
    ''' Rows shown to the user. Its columns are defined in InicijalizirajTablice, and Popuni copies
    ''' ERacuniView fields into it by position, so the view's column order must match that list. The
    ''' download and status methods write to _TablicaDokumenti directly, so replacing the table
    ''' through this setter changes which table they update afterwards.
    ''' </summary>
    Public Property TablicaDokumenti As DataTable
        Get
            Return _TablicaDokumenti
        End Get
        Set(value As DataTable)
            _TablicaDokumenti = value
            NotifyPropertyChanged("TablicaDokumenti")
        End Set
    End Property
    ''' <summary>
    ''' Text filter on KolonaNaziv. An empty string turns it off. Any other value becomes a LIKE
    ''' pattern with % on both sides, after Popuni removes any % characters the user typed. Setting
    ''' it only notifies PropertyChanged and does not raise FilterPromijenjen.
    ''' </summary>
    Public Property FilterPrimatelj As String
        Get
            Return _FilterPrimatelj
        End Get
        Set(value As String)
            _FilterPrimatelj = value
            NotifyPropertyChanged("FilterPrimatelj")
        End Set
    End Property
    ''' <summary>
    ''' Text filter on KolonaOIB, matched as a substring in the same way as FilterPrimatelj; an
    ''' empty string means no OIB condition.
    ''' </summary>
    Public Property FilterOIB As String
        Get
            Return _FilterOIB
        End Get
        Set(value As String)
            _FilterOIB = value
            NotifyPropertyChanged("FilterOIB")
        End Set
    End Property
    ''' <summary>
    ''' Text filter on KolonaMail, matched as a substring; an empty string means no mail condition.
    ''' </summary>
    Public Property FilterMail As String
        Get
            Return _FilterMail
        End Get
        Set(value As String)
            _FilterMail = value
            NotifyPropertyChanged("FilterMail")
        End Set
    End Property
    ''' <summary>
    ''' Substring filter on ElectronicID itself, not on a Kolona column; an empty string means no
    ''' condition. CistiFilter empties it together with the other three text filters.
    ''' </summary>
    Public Property FilterElectronicID As String
        Get
            Return _FilterElectronicID
        End Get
        Set(value As String)
            _FilterElectronicID = value
            NotifyPropertyChanged("FilterElectronicID")
        End Set
    End Property
    ''' <summary>
    ''' Status code to filter on, or -1 for all. Popuni appends an equality on StatusDokumenta only
    ''' when the value is greater than -1. The values come from the ID column of
    ''' TablicaStatusDokumenta, whose -1 row stands for all documents. CistiFilter does not reset
    ''' this filter.
    ''' </summary>
    Public Property FilterStatusDokumenta As Integer
        Get
            Return _FilterStatusDokumenta
        End Get
        Set(value As Integer)
            _FilterStatusDokumenta = value
            NotifyPropertyChanged("FilterStatusDokumenta")
        End Set
    End Property
    ''' <summary>
    ''' Lookup for the status filter, with ID and Naziv columns, built in InicijalizirajTablice. Its
    ''' IDs are the same codes the download and refresh paths store in StatusDokumenta, so a chosen
    ''' row's ID can be assigned straight to FilterStatusDokumenta.
    ''' </summary>
    Public Property TablicaStatusDokumenta As DataTable
        Get
            Return _TablicaStatusDokumenta
        End Get
        Set(value As DataTable)
            _TablicaStatusDokumenta = value
            NotifyPropertyChanged("TablicaStatusDokumenta")
        End Set
    End Property
    ''' <summary>
    ''' Lookup of the article column that may hold an EAN code, with Kolona and Naziv columns; the
    ''' NO row stands for having no such column.
    ''' </summary>
    Public Property TablicaEANKolona As DataTable
        Get
            Return _TablicaEANKolona
        End Get
        Set(value As DataTable)
            _TablicaEANKolona = value
            NotifyPropertyChanged("TablicaEANKolona")
        End Set
    End Property

    ''' <summary>
    ''' Unit-of-measure codes, each with a display name that starts with the code. The table starts
    ''' with the fixed rows from InicijalizirajTablice. It then gains every XMLOznaka from kGlavna's
    ''' measures that it lacks, through PopuniNedostajuceQuantityCodeIzMjera.
    ''' </summary>
    Public Property TablicaQuantityCode As DataTable
        Get
            Return _TablicaQuantityCode
        End Get
        Set(value As DataTable)
            _TablicaQuantityCode = value
            NotifyPropertyChanged("TablicaQuantityCode")
        End Set
    End Property

    ''' <summary>
    ''' Lookup of document kinds by VrstaDokumenta. Negative IDs are the received kinds written by
    ''' the download paths: -2 for invoices and general documents and -4 for credit notes. Popuni's
    ''' VrstaPregled filter splits rows on the sign, so kind 0 falls into the non-negative group.
    ''' </summary>
    Public Property TablicaVrstaDokumenta As DataTable
        Get
            Return _TablicaVrstaDokumenta
        End Get
        Set(value As DataTable)
            _TablicaVrstaDokumenta = value
            NotifyPropertyChanged("TablicaVrstaDokumenta")
        End Set
    End Property
    ''' <summary>
    ''' Choices for VrstaPregled: -1 for all, 0 for sent and 1 for received, matching the branches
    ''' Popuni takes.
    ''' </summary>
    Public Property TablicaVrstaPregled As DataTable
        Get
            Return _TablicaVrstaPregled
        End Get
        Set(value As DataTable)
            _TablicaVrstaPregled = value
            NotifyPropertyChanged("TablicaVrstaPregled")

        End Set
    End Property
    ''' <summary>
    ''' View filter. A value of -1 or below adds no condition, 0 keeps VrstaDokumenta greater than
    ''' -1, and any higher value keeps VrstaDokumenta below 0. The setter raises FilterPromijenjen
    ''' along with PropertyChanged, so a subscriber can reload at once.
    ''' </summary>
    Public Property VrstaPregled As Integer
        Get
            Return _VrstaPregled
        End Get
        Set(value As Integer)
            _VrstaPregled = value
            NotifyPropertyChanged("VrstaPregled")
            RaiseEvent FilterPromijenjen()

        End Set
    End Property
    ''' <summary>
    ''' Set False at the start of PreuzmiDokumente and AzurirajDokumente. PreuzmiDokumente sets it
    ''' True only when the download call returned a list and the loop over that list ran to its end.
    ''' Both methods write the backing field, so no PropertyChanged is raised while they run; read
    ''' the property after the call.
    ''' </summary>
    Public Property PreuzeoDokumente As Boolean
        Get
            Return _PreuzeoDokumente
        End Get
        Set(value As Boolean)
            _PreuzeoDokumente = value
            NotifyPropertyChanged("PreuzeoDokumente")

        End Set
    End Property
    ''' <summary>
    ''' Number of documents stored during the last download, counted in PreuzmiDokumente,
    ''' ObradiOutgoingDocumentsData and ObradiOutgoingInvoicesData. PreuzmiDokumente and
    ''' ObradiPreuzimanjeDokumenata reset it at their start through the backing field, so neither
    ''' the reset nor the counting raises PropertyChanged.
    ''' </summary>
    Public Property UkupnoPreuzetoDokumenata As Integer
        Get
            Return _UkupnoPreuzetoDokumenata
        End Get
        Set(value As Integer)
            _UkupnoPreuzetoDokumenata = value
            NotifyPropertyChanged("UkupnoPreuzetoDokumenata")
        End Set
    End Property
    ''' <summary>
    ''' Latest DatumObrade among rows with VrstaDokumenta below 1. Only DajDatumZadnjegPreuzimanja
    ''' fills it, and it is Nothing when there are no such rows.
    ''' </summary>
    Public Property DatumZadnjePreuzimanje As Date?
        Get
            Return _DatumZadnjePreuzimanje
        End Get
        Set(value As Date?)
            _DatumZadnjePreuzimanje = value
            NotifyPropertyChanged("DatumZadnjePreuzimanje")
        End Set
    End Property
    ''' <summary>
    ''' Start date passed to ReceiveInvoicesAsync when PreuzmiDokumente is called without an
    ''' ElectronicID. The constructor sets it to the DatumOd default, one second past midnight on
    ''' the first day of the current year.
    ''' </summary>
    Public Property PreuzimanjeOd As Date
        Get
            Return _PreuzimanjeOd
        End Get
        Set(value As Date)
            _PreuzimanjeOd = value
            NotifyPropertyChanged("PreuzimanjeOd")
        End Set
    End Property
    ''' <summary>
    ''' Root folder for document files; provjeriDirektorij makes the OUT and In subfolders below it.
    ''' Only the constructor and PromijeniFirmu set the backing field, so the property has no
    ''' setter.
    ''' </summary>
    Public ReadOnly Property PutDoRootDirektorija As String
        Get
            Return _PutDoRootDirektorija
        End Get
    End Property
    ''' <summary>
    ''' True while Popuni is filling TablicaDokumenti. Popuni and DajDatumZadnjegPreuzimanja clear
    ''' the backing field in Finally, so it is False again after any exit. Popuni writes the field
    ''' directly, so its own toggling raises no PropertyChanged.
    ''' </summary>
    Public Property Popunjavam As Boolean
        Get
            Return _Popunjavam
        End Get
        Set(value As Boolean)
            _Popunjavam = value
            NotifyPropertyChanged("Popunjavam")
        End Set
    End Property
    ''' <summary>
    ''' Switches to another company's database and file root. The folder is checked first, unit
    ''' codes are merged again, and Popuni without an argument reloads the full filtered list from
    ''' the new database. Codes merged for the previous company stay in TablicaQuantityCode, because
    ''' the merge only adds rows. kOpcijeTvrtka is not replaced, so the provider and the options
    ''' used by validation stay those given at construction. The function has no Return, so it gives
    ''' the default Byte 0.
    ''' </summary>
    Public Function PromijeniFirmu(ByVal m_ConnString As String, ByVal m_dataPathString As String) As Byte
        _ConnString = m_ConnString
        _PutDoRootDirektorija = m_dataPathString
        provjeriDirektorij()
        PopuniNedostajuceQuantityCodeIzMjera()
        Popuni()
    End Function

    ''' <summary>
    ''' Builds the lookup tables first, because Popuni fills _TablicaDokumenti and the unit-code
    ''' merge reads _TablicaQuantityCode. The default filters cover the current year up to the end
    ''' of today, with no text, status or view condition. The constructor ends by loading the rows
    ''' that match those defaults.
    ''' </summary>
    Public Sub New(ByVal bGlavna As Baza.Glavna, ByVal bOpcijeTvrtka As Tipovi.OpcijeTvrtka, ByVal bOpcijeOperater As Tipovi.OpcijeOperater, ByVal bOpcijeLokalno As Tipovi.OpcijeLokalno)
       InicijalizirajTablice()
        _VrstaPregled = -1
        ' One second past midnight; Popuni truncates this to 00:00:00 anyway, so only the day
        ' matters for the filter.
        _DatumOd = New DateTime(Now().Year, 1, 1, 0, 0, 1)
        ' End of today, so documents dated later today are still inside the default range.
        _DatumDo = New DateTime(Now().Year, Now().Month, Now().Day, 23, 59, 59)
        _PreuzimanjeOd = _DatumOd
        _ConnString = bOpcijeLokalno.ConnectionString
        _FilterElectronicID = String.Empty
        _FilterMail = String.Empty
        _FilterOIB = String.Empty
        _FilterPrimatelj = String.Empty
        _FilterStatusDokumenta = -1
        ' Files live under a MojERacun folder inside the company's database directory;
        ' provjeriDirektorij creates it further down in this constructor when it is missing.
        _PutDoRootDirektorija = bOpcijeLokalno.DatabaseTvrtkaDirectory & "\MojERacun"

        kGlavna = bGlavna
        kOpcijeTvrtka = bOpcijeTvrtka
        kOpcijeLokalno = bOpcijeLokalno
        kOpcijeOperater = bOpcijeOperater
        ' Must follow the kGlavna assignment above, because the merge does nothing while kGlavna
        ' is Nothing.
        PopuniNedostajuceQuantityCodeIzMjera()
        provjeriDirektorij()
        Popuni()

    End Sub

    ''' <summary>
    ''' Reads the newest DatumObrade among rows with VrstaDokumenta below 1, which covers the
    ''' negative received kinds and also kind 0. The result goes into DatumZadnjePreuzimanje through
    ''' its backing field, so no PropertyChanged is raised. On a database error a message is shown
    ''' and the previous value stays. The function always returns 1, so its result says nothing
    ''' about success.
    ''' </summary>
    Public Function DajDatumZadnjegPreuzimanja() As Byte
        Using db_connection As New SQLiteConnection(_ConnString)
            Try
                db_connection.Open()
                Dim _strSQL As String = "SELECT MAX(DatumObrade)  FROM ERacuni WHERE VrstaDokumenta < 1"
                ' CommandBehavior.CloseConnection closes the connection once the scalar is read;
                ' the Close in Finally is then a second Close on a closed connection, which is
                ' allowed.
                Dim res = New SQLiteCommand(_strSQL, db_connection).ExecuteScalar(CommandBehavior.CloseConnection)
                ' MAX over no matching rows gives NULL, which arrives as DBNull. An empty table
                ' therefore leaves DatumZadnjePreuzimanje as Nothing instead of failing in CDate.
                If Not res Is Nothing AndAlso Not res.Equals(DBNull.Value) Then
                    _DatumZadnjePreuzimanje = CDate(res)
                Else
                    _DatumZadnjePreuzimanje = Nothing
                End If
            Catch ex As Exception
                MsgBox("Došlo je do greške kod popunjavanja baze !" & vbCrLf &
                       "Opis greške : " & ex.Message)
            Finally
                db_connection.Close()
                _Popunjavam = False
            End Try

            '--------------------------------------------------------------------------------------
        End Using
        Return 1
    End Function

    ''' <summary>
    ''' Makes sure the root folder and its OUT and In subfolders exist, creating only what is
    ''' missing, so calling it again is harmless. It returns True when all three exist afterwards.
    ''' It returns False after showing the error when a folder cannot be created, for example
    ''' without write rights. Paths are joined with a forward slash here, which Windows path
    ''' handling accepts in place of a backslash.
    ''' </summary>
    Public Function provjeriDirektorij() As Boolean
        Try
            If Not Directory.Exists(PutDoRootDirektorija) Then
                Directory.CreateDirectory(PutDoRootDirektorija)
                Directory.CreateDirectory(PutDoRootDirektorija & "/OUT")
                Directory.CreateDirectory(PutDoRootDirektorija & "/In")

                Return True
            Else
                If Not Directory.Exists(PutDoRootDirektorija & "/OUT") Then
                    Directory.CreateDirectory(PutDoRootDirektorija & "/OUT")
                End If
                If Not Directory.Exists(PutDoRootDirektorija & "/In") Then
                    Directory.CreateDirectory(PutDoRootDirektorija & "/In")
                End If
                Return True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

    End Function



    ''' <summary>
    ''' Returns a path that does not exist yet, so a new file does not overwrite an old one. A free
    ''' path is returned unchanged. Otherwise the loop tries name(1).ext, name(2).ext and so on in
    ''' the same folder. Example: with a.pdf and a(1).pdf present, it returns the folder plus
    ''' /a(2).pdf. If every number up to 10000 is taken, the original path is returned and the
    ''' caller overwrites that file.
    ''' </summary>
    Public Function provjeriFileName(ByVal _file_name_in As String) As String
        Dim _pomString As String = _file_name_in
        If File.Exists(_file_name_in) Then
            Dim _p_filename As String = Path.GetFileNameWithoutExtension(_file_name_in)
            Dim _p_filextension As String = Path.GetExtension(_file_name_in)
            Dim _p_directory As String = Directory.GetParent(_file_name_in).FullName
            For i = 1 To 10000
                If Not File.Exists(_p_directory & "/" & _p_filename & "(" & i.ToString & ")" & _p_filextension) Then
                    _pomString = _p_directory & "/" & _p_filename & "(" & i.ToString & ")" & _p_filextension
                    Exit For
                End If
            Next
        End If

        Return _pomString

    End Function

    ''' <summary>
    ''' Empties the four text filters through their properties, so PropertyChanged fires once for
    ''' each. The dates, status filter and view filter are left as they are, and nothing is
    ''' reloaded; call Popuni afterwards. It always returns 0.
    ''' </summary>
    Public Function CistiFilter() As Byte
        FilterElectronicID = String.Empty
        FilterMail = String.Empty
        FilterOIB = String.Empty
        FilterPrimatelj = String.Empty
        Return 0
    End Function
    ''' <summary>
    ''' Creates every table the class binds to. The Dokumenti column order is a contract with
    ''' Popuni, which copies ERacuniView columns by index, so add or move columns here only together
    ''' with the view. The other tables are fixed lookups that get their rows here. The function
    ''' always returns 1.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        _TablicaDokumenti = New DataTable("Dokumenti")
        With _TablicaDokumenti.Columns
            .Add("ID", GetType(Integer))
            .Add("IDDokument", GetType(Integer))
            .Add("VrstaDokumenta", GetType(Integer))
            .Add("StatusDokumenta", GetType(Integer))
            .Add("DatumObrade", GetType(Date))
            .Add(New DataColumn("NAZIV_SENDER", GetType(String)))
            .Add(New DataColumn("OIB_SENDER", GetType(String)))
            .Add(New DataColumn("MAIL_SENDER", GetType(String)))
            .Add(New DataColumn("NAZIV_PRIMATELJ", GetType(String)))
            .Add(New DataColumn("OIB_PRIMATELJ", GetType(String)))
            .Add(New DataColumn("MAIL_PRIMATELJ", GetType(String)))
            .Add(New DataColumn("BROJ_RACUNA", GetType(String)))
            .Add(New DataColumn("DATUM_RACUNA", GetType(String)))
            .Add(New DataColumn("VRIJEME_RACUNA", GetType(String)))
            .Add(New DataColumn("FILE_NAME", GetType(String)))
            .Add(New DataColumn("ElectronicID", GetType(String)))
            .Add(New DataColumn("Privitci", GetType(String)))
            .Add("DatumDokumenta", GetType(Date))
            .Add(New DataColumn("KolonaNaziv", GetType(String)))
            .Add(New DataColumn("KolonaOIB", GetType(String)))
            .Add(New DataColumn("KolonaMail", GetType(String)))
            .Add("Iznos", GetType(Decimal))
            .Add("Valuta", GetType(String))
            .Add("CopyIndicator", GetType(Integer))
        End With
        ' TablicaAzurirani gets the columns VrstaDokument, IDDokument and StatusDokument; no rows
        ' are added here.
        _TablicaAzurirani = New DataTable("TablicaAzurirani")
        With _TablicaAzurirani.Columns
            .Add("VrstaDokument", GetType(Integer))
            .Add("IDDokument", GetType(Integer))
            .Add("StatusDokument", GetType(Integer))
        End With


        _TablicaVrstaPregled = New DataTable("TablicaVrstaPregled")
        With _TablicaVrstaPregled.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With
        ' IDs -1, 0 and 1 are the values VrstaPregled understands. Popuni adds no condition for
        ' -1, keeps the non-negative kinds for 0 and keeps the negative kinds for 1.
        _TablicaVrstaPregled.Rows.Add(-1, "Svi dokumenti")
        _TablicaVrstaPregled.Rows.Add(0, "Poslani dokumenti")
        _TablicaVrstaPregled.Rows.Add(1, "Primljeni dokumenti")

        _TablicaStatusDokumenta = New DataTable("TablicaStatusDokumenta")

        '10=U pripremi
        '20 = Priprema_Slanje
        '30=Poslan
        '40 = Dostavljen
        '50=Neuspjelo slanje
        '60 = Storniran
        With _TablicaStatusDokumenta.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With
        ' -1 is the all-documents row. FilterStatusDokumenta treats -1 as no filter, so choosing
        ' this row turns the status condition off.
        _TablicaStatusDokumenta.Rows.Add(-1, "Svi dokumenti")
        ' The status IDs come from the connector's InvoiceStatusMapper constants, the same ones
        ' the download and status-refresh paths store, so the combo values match what those paths
        ' write.
        _TablicaStatusDokumenta.Rows.Add(ERacunConnector.Models.InvoiceStatusMapper.InPreparation, "U pripremi")
        _TablicaStatusDokumenta.Rows.Add(ERacunConnector.Models.InvoiceStatusMapper.Sent, "Poslan")
        _TablicaStatusDokumenta.Rows.Add(ERacunConnector.Models.InvoiceStatusMapper.Delivered, "Dostavljen")
        _TablicaStatusDokumenta.Rows.Add(ERacunConnector.Models.InvoiceStatusMapper.Printed, "Ispisan")
        _TablicaStatusDokumenta.Rows.Add(ERacunConnector.Models.InvoiceStatusMapper.Failed, "Neuspjelo slanje")
        _TablicaStatusDokumenta.Rows.Add(ERacunConnector.Models.InvoiceStatusMapper.Canceled, "Storniran")

        _TablicaVrstaDokumenta = New DataTable("TablicaVrstaDokumenta")
        With _TablicaVrstaDokumenta.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With
        ' Negative kinds are the received ones: UblXmltoDataRow and the envelope paths store -2,
        ' and UblCreditNoteToDataRow stores -4. The sign matters to Popuni's view filter and to
        ' DajDatumZadnjegPreuzimanja, which selects VrstaDokumenta below 1.
        _TablicaVrstaDokumenta.Rows.Add(-4, "Ulazno odobrenje")
        _TablicaVrstaDokumenta.Rows.Add(-3, "Ulazni dokument - račun")
        _TablicaVrstaDokumenta.Rows.Add(-2, "Ulazni dokument")
        _TablicaVrstaDokumenta.Rows.Add(-1, "Nepoznato")
        _TablicaVrstaDokumenta.Rows.Add(0, "Ulazni račun")
        _TablicaVrstaDokumenta.Rows.Add(1, "Izlazni račun")
        _TablicaVrstaDokumenta.Rows.Add(2, "Izlazni račun (maloprodaja)")
        _TablicaVrstaDokumenta.Rows.Add(3, "Račun za primljeni predujam")
        _TablicaVrstaDokumenta.Rows.Add(4, "Ponuda")
        _TablicaVrstaDokumenta.Rows.Add(5, "Otpremnice")
        _TablicaVrstaDokumenta.Rows.Add(6, "Otpremnice (maloprodaja)")
        _TablicaVrstaDokumenta.Rows.Add(7, "Narudžbenice")
        _TablicaVrstaDokumenta.Rows.Add(8, "Izlazni dokument")

        ' Starting unit codes of the kind used in the unitCode attributes of UBL quantities. Naziv
        ' repeats the code before the name so the code stays visible in a drop-down.
        ' PopuniNedostajuceQuantityCodeIzMjera adds rows in the same shape.
        _TablicaQuantityCode = New DataTable("TablicaQuantityCode")
        With _TablicaQuantityCode.Columns
            .Add("Code", GetType(String))
            .Add("Naziv", GetType(String))
        End With
        _TablicaQuantityCode.Rows.Add("H87", "H87 Komad")
        _TablicaQuantityCode.Rows.Add("PR", "PR Par")
        _TablicaQuantityCode.Rows.Add("GRM", "GRM Gram")
        _TablicaQuantityCode.Rows.Add("KGM", "KGM Kilogram")
        _TablicaQuantityCode.Rows.Add("TNE", "TNE Tona")
        _TablicaQuantityCode.Rows.Add("MTR", "MTR Metar")
        _TablicaQuantityCode.Rows.Add("KMT", "KMT Kilometar")
        _TablicaQuantityCode.Rows.Add("LTR", "LTR Litra")
        _TablicaQuantityCode.Rows.Add("MTK", "MTK m2 (kvadratni metar)")
        _TablicaQuantityCode.Rows.Add("MTQ", "MTQ m3 (kubični metar)")
        _TablicaQuantityCode.Rows.Add("MIN", "MIN Minuta")
        _TablicaQuantityCode.Rows.Add("HUR", "HUR Sat")
        _TablicaQuantityCode.Rows.Add("DAY", "DAY Dan")
        _TablicaQuantityCode.Rows.Add("MON", "MON Mjesec")
        _TablicaQuantityCode.Rows.Add("ANN", "ANN Godina")

        InicijalizirajTablicuTaxType()

        _TablicaEANKolona = New DataTable("TablicaEANKolona")
        With _TablicaEANKolona.Columns
            .Add("Kolona", GetType(String))
            .Add("Naziv", GetType(String))
        End With

        ' NO is the key for having no EAN column. The other keys are article column names such as
        ' Sifra and Dodatno, which PopuniRedakUlazniRacun also fills.
        _TablicaEANKolona.Rows.Add("NO", "Nema podatak")
        _TablicaEANKolona.Rows.Add("Sifra", "Šifra")
        _TablicaEANKolona.Rows.Add("Dodatno", "Dodatni podatak")
        _TablicaEANKolona.Rows.Add("Kataloski", "Kataloški broj")

        Return 1

    End Function

    ''' <summary>
    ''' Refreshes statuses from the provider. With an empty argument the candidates are the
    ''' ElectronicIDs that ERacuniZaAzuriranje reads from the database; otherwise only the given one
    ''' is used. Each ID whose provider status maps to a positive code is written to the matching
    ''' loaded row and the database, or to the database only. It returns the list it worked through,
    ''' skipped IDs included. It returns an empty array when that list was empty or an error stopped
    ''' the loop.
    ''' </summary>
    Public Function AzurirajDokumente(ByVal ElectronicID As String) As String()
        Using DijagnostikaERacuna.Pocni("ERacuni.AzurirajDokumente", "")
            _PreuzeoDokumente = False

            Dim _ids() As String
            If String.IsNullOrEmpty(ElectronicID) Then
                _ids = ERacuniZaAzuriranje()
            Else
                _ids = {ElectronicID}
            End If

            ' ERacuniZaAzuriranje returns an empty array after a database error, so this check
            ' also covers that case without calling the provider.
            If _ids Is Nothing OrElse _ids.Length = 0 Then Return Array.Empty(Of String)()

            Try
                For Each itemElektronId In _ids
                    ' Blank IDs from the database are skipped rather than sent to the provider.
                    If String.IsNullOrWhiteSpace(itemElektronId) Then Continue For

                    Dim statusResult = DohvatiStatusZaElectronicId(itemElektronId)
                    ' DohvatiStatusZaElectronicId has already shown its own message when it
                    ' returns Nothing, so one failed request only skips that ID and the loop goes
                    ' on.
                    If statusResult Is Nothing Then Continue For

                    Dim noviStatus = MapirajUnifiedStatus(statusResult.Status)
                    ' Unmapped statuses come back as -1 and are skipped, so the stored status
                    ' stays as it was. Example: a provider status with no unified code leaves a
                    ' row at 30 unchanged.
                    If noviStatus <= 0 Then Continue For

                    ' Single quotes are doubled for the DataTable.Select literal, so an ID such as
                    ' ab'c becomes 'ab''c' and cannot end the string early.
                    Dim redak() = _TablicaDokumenti.Select($"ElectronicID = '{itemElektronId.Replace("'", "''")}'")
                    ' With exactly one loaded row, the row and the database are updated together,
                    ' so the grid shows the new status without a reload. With no loaded row, or
                    ' with several rows sharing the ID, only the database is updated by
                    ' ElectronicID, which changes every stored row with that ID.
                    If redak.Length = 1 Then
                        redak(0)("StatusDokumenta") = noviStatus
                        AzurirajStatusBaza(redak(0))
                    Else
                        AzurirajStatusBaza(itemElektronId, noviStatus)
                    End If
                Next
            Catch ex As Exception
                DijagnostikaERacuna.Greska(ex)
                MsgBox("Došlo je do greške kod ažuriranja statusa eRačuna!" & vbCrLf &
                   "Opis greške : " & ex.Message)
                ' An exception here aborts the remaining IDs. Statuses already written for earlier
                ' IDs stay written.
                Return Array.Empty(Of String)()
            End Try

            Return _ids
        End Using
    End Function

    ''' <summary>
    ''' This asks the current provider for one document's status, through the connector that
    ''' KreirajConnectorZaTrenutnogProvidera builds. On any error, including an unsupported
    ''' provider, it shows a message and returns Nothing.
    ''' </summary>
    Private Function DohvatiStatusZaElectronicId(ByVal electronicId As String) As ERacunConnector.Models.InvoiceStatusResult
        ' The .Result call blocks the calling thread until the HTTP request finishes, and a new
        ' CancellationToken can never be cancelled. A slow provider therefore holds the caller for
        ' as long as the connector waits. A failure inside the task arrives wrapped in an
        ' AggregateException, and the box shows that exception's Message.
        Using DijagnostikaERacuna.Pocni("ERacuni.DohvatiStatusZaElectronicId", "")
            Dim statusResult As ERacunConnector.Models.InvoiceStatusResult = Nothing
            Try
                ' A new connector is built for every ID, so a loop in AzurirajDokumente builds one
                ' connector per document.
                Dim _connector = KreirajConnectorZaTrenutnogProvidera()
                statusResult = DijagnostikaERacuna.Izmjeri(Of ERacunConnector.Models.InvoiceStatusResult)(
                    "ERacuni.DohvatiStatusZaElectronicId.http",
                    Function() _connector.GetInvoiceStatusAsync(electronicId, New Threading.CancellationToken()).Result,
                    "")
            Catch ex As Exception
                DijagnostikaERacuna.Greska(ex)
                MsgBox("Greška kod dohvaćanja statusa dokumenta!" & vbCrLf &
                       "ElectronicID: " & electronicId & vbCrLf &
                       "Opis greške: " & ex.Message)
            End Try
            Return statusResult
        End Using
    End Function

    ''' <summary>
    ''' Gives the stored status code for an ElectronicID, or -1. A loaded row is used when exactly
    ''' one matches; otherwise the database is queried. A missing row, a NULL status and a database
    ''' error all give -1, so callers cannot tell them apart. electronicId must not be Nothing,
    ''' because Replace is called on it before any Try.
    ''' </summary>
    Public Function StatusElectronicID(ByVal electronicId As String) As Integer
        Using DijagnostikaERacuna.Pocni("ERacuni.StatusElectronicID", "")
            Dim redoviDokumenta() = _TablicaDokumenti.Select($"ElectronicID = '{electronicId.Replace("'", "''")}'")
            If redoviDokumenta.Length = 1 Then
                Return CInt(redoviDokumenta(0)("StatusDokumenta"))
            End If
            Using db_connection As New SQLiteConnection(_ConnString)
                Try
                    DijagnostikaERacuna.Izvrsi("ERacuni.StatusElectronicID.db.Open", Sub() db_connection.Open(), DijagnostikaERacuna.Baza(db_connection.ConnectionString))
                    Dim _strSQL As String = "SELECT StatusDokumenta FROM ERacuni WHERE ElectronicID = @ElectronicID"
                    Dim sqlCmd = New SQLiteCommand(_strSQL, db_connection)
                    sqlCmd.Parameters.AddWithValue("@ElectronicID", electronicId)
                    Dim rezultat = DijagnostikaERacuna.Izmjeri(Of Object)("ERacuni.StatusElectronicID.db.ExecuteScalar.1", Function() sqlCmd.ExecuteScalar, "")
                    If rezultat IsNot Nothing AndAlso Not rezultat.Equals(DBNull.Value) Then
                        Return CInt(rezultat)
                    End If
                    Return -1
                Catch ex As Exception
                    DijagnostikaERacuna.Greska(ex)
                    MsgBox("Greška kod dohvaćanja statusa dokumenta iz baze!" & vbCrLf &
                           "ElectronicID: " & electronicId & vbCrLf &
                           "Opis greške: " & ex.Message)
                    Return -1
                Finally
                    db_connection.Close()
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The connector's own mapping, the codes the send path stores: Pending maps to 30 "Poslan",
    ''' Delivered to 40 "Dostavljen", Accepted to 45 and Rejected to 50 "Neuspjelo slanje".
    ''' Everything else gives -1, which AzurirajDokumente treats as "leave unchanged".
    ''' </summary>
    Private Function MapirajUnifiedStatus(ByVal status As ERacunConnector.Models.InvoiceStatus) As Integer
        ' ToUnifiedStatusCode returns a nullable code; GetValueOrDefault(-1) turns Nothing into -1
        ' so the caller can compare the result with 0.
        Return ERacunConnector.Models.InvoiceStatusMapper.ToUnifiedStatusCode(status).GetValueOrDefault(-1)
    End Function

    ''' <summary>
    ''' Writes a status by ElectronicID alone; AzurirajDokumente uses it when no single loaded row
    ''' matches. Every stored row with that ElectronicID receives the new status. It returns True
    ''' when at least one row changed. It returns False when none matched, or after showing a
    ''' message when an error occurred.
    ''' </summary>
    Private Function AzurirajStatusBaza(ByVal electronicId As String, ByVal noviStatus As Integer) As Boolean
        Using DijagnostikaERacuna.Pocni("ERacuni.AzurirajStatusBaza", "")
            Using db_connection As New SQLiteConnection(_ConnString)
                Try
                    DijagnostikaERacuna.Izvrsi("ERacuni.AzurirajStatusBaza.db.Open", Sub() db_connection.Open(), DijagnostikaERacuna.Baza(db_connection.ConnectionString))
                    Dim _strSQL As String = "UPDATE ERacuni SET StatusDokumenta = @StatusDokumenta WHERE ElectronicID = @ElectronicID"
                    Dim sqlCmd = New SQLiteCommand(_strSQL, db_connection)
                    sqlCmd.Parameters.AddWithValue("@StatusDokumenta", noviStatus)
                    sqlCmd.Parameters.AddWithValue("@ElectronicID", electronicId)
                    Dim _bIzmjena As Boolean
                    ' ExecuteNonQuery returns the number of rows the UPDATE touched; zero means no
                    ' stored document has this ElectronicID.
                    If DijagnostikaERacuna.Izmjeri(Of Integer)("ERacuni.AzurirajStatusBaza.db.ExecuteNonQuery.1", Function() sqlCmd.ExecuteNonQuery, "") > 0 Then
                        _bIzmjena = True
                    End If
                    Return _bIzmjena
                Catch ex As Exception
                    DijagnostikaERacuna.Greska(ex)
                    MsgBox(ex.Message)
                    Return False
                Finally
                    db_connection.Close()
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Builds, through ConnectorFactory, a connector for the provider configured in kOpcijeTvrtka;
    ''' download and status calls go through it. kOpcijeTvrtka is set only in the constructor, so
    ''' PromijeniFirmu does not change the provider.
    ''' </summary>
    Public Function KreirajConnectorZaTrenutnogProvidera() As ERacunConnector.ERacunConnector
        Return ConnectorFactory.KreirajKonektor(kOpcijeTvrtka)
    End Function

    ''' <summary>
    ''' Reads a UBL Invoice into an EURacun, copying each supported part only when it is present.
    ''' Empty or whitespace input gives Nothing. XML that does not parse throws from LoadXml, and
    ''' XML without an Invoice element throws InvalidOperationException. xmlString is ByRef and is
    ''' replaced at the end by the Invoice element's own XML. A caller that saves the string
    ''' afterwards therefore saves only that element, without any envelope or XML declaration.
    ''' </summary>
    Private Shared Function DeserializeEURacun(ByRef xmlString As String) As EURacun
        If String.IsNullOrWhiteSpace(xmlString) Then Return Nothing

        Dim _xmlDoc As New XmlDocument()
        ' PreserveWhitespace keeps the original layout, so the OuterXml written back into
        ' xmlString keeps its indentation and line breaks.
        _xmlDoc.PreserveWhitespace = True
        _xmlDoc.LoadXml(xmlString)

        ' These prefixes exist only for the XPath queries below. The document may use any prefixes
        ' of its own, because matching is done by namespace URI.
        Dim _ns As New XmlNamespaceManager(_xmlDoc.NameTable)
        _ns.AddNamespace("inv", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")
        _ns.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        _ns.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        _ns.AddNamespace("ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")

        ' The Invoice element is looked for in three steps. The first searches anywhere in the
        ' document for the UBL Invoice namespace, so it also finds an Invoice nested inside an
        ' envelope. The second accepts a document element named Invoice in any letter case with
        ' that namespace. The third accepts an un-namespaced /Invoice root.
        Dim _invoiceRoot As XmlElement = TryCast(_xmlDoc.SelectSingleNode("//*[local-name()='Invoice' and namespace-uri()='urn:oasis:names:specification:ubl:schema:xsd:Invoice-2']"), XmlElement)
        If _invoiceRoot Is Nothing Then
            Dim _documentElement = _xmlDoc.DocumentElement
            If _documentElement IsNot Nothing AndAlso String.Equals(_documentElement.LocalName, "Invoice", StringComparison.OrdinalIgnoreCase) AndAlso _documentElement.NamespaceURI = "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2" Then
                _invoiceRoot = _documentElement
            End If
        End If
        If _invoiceRoot Is Nothing Then
            _invoiceRoot = TryCast(_xmlDoc.SelectSingleNode("/Invoice"), XmlElement)
        End If

        If _invoiceRoot Is Nothing Then
            ' This exception is not caught here. PreuzmiDokumente catches it per document, so one
            ' bad payload does not stop the others.
            Throw New InvalidOperationException("XML ne sadrži UBL 'Invoice' čvor potreban za deserializaciju eRačuna.")
        End If

        Dim _invoice As New EURacun()

        Dim _node As XmlNode

        ' Each simple field is set only if its element exists, so a missing element leaves the
        ' EURacun default rather than an empty string.
        _node = _invoiceRoot.SelectSingleNode("cbc:ID", _ns)
        If _node IsNot Nothing Then _invoice.ID = _node.InnerText

        _node = _invoiceRoot.SelectSingleNode("cbc:CopyIndicator", _ns)
        ' CBool accepts true and false in any letter case and numeric text such as 1 or 0. Any
        ' other text throws InvalidCastException and aborts the whole parse.
        If _node IsNot Nothing Then _invoice.CopyIndicator = CBool(_node.InnerText)

        _node = _invoiceRoot.SelectSingleNode("cbc:IssueDate", _ns)
        If _node IsNot Nothing Then _invoice.IssueDateString = _node.InnerText

        _node = _invoiceRoot.SelectSingleNode("cbc:IssueTime", _ns)
        If _node IsNot Nothing Then _invoice.IssueTimeString = _node.InnerText

        _node = _invoiceRoot.SelectSingleNode("cbc:DueDate", _ns)
        If _node IsNot Nothing Then _invoice.DueDateString = _node.InnerText

        _node = _invoiceRoot.SelectSingleNode("cbc:TaxPointDate", _ns)
        If _node IsNot Nothing Then _invoice.TaxPointDateString = _node.InnerText

        _node = _invoiceRoot.SelectSingleNode("cbc:InvoiceTypeCode", _ns)
        If _node IsNot Nothing Then _invoice.InvoiceTypeCode = _node.InnerText

        _node = _invoiceRoot.SelectSingleNode("cbc:DocumentCurrencyCode", _ns)
        If _node IsNot Nothing Then _invoice.DocumentCurrencyCode = _node.InnerText

        _node = _invoiceRoot.SelectSingleNode("cbc:TaxCurrencyCode", _ns)
        If _node IsNot Nothing Then _invoice.TaxCurrencyCode = _node.InnerText

        _node = _invoiceRoot.SelectSingleNode("cbc:BuyerReference", _ns)
        If _node IsNot Nothing Then _invoice.BuyerReference = _node.InnerText

        ' Each document reference keeps only its first cbc:ID, and the reference object is created
        ' only when that ID is present.
        Dim _projektReference As XmlElement = TryCast(_invoiceRoot.SelectSingleNode("cac:ProjectReference", _ns), XmlElement)
        If _projektReference IsNot Nothing Then
            Dim _idNode = _projektReference.SelectSingleNode("cbc:ID", _ns)
            If _idNode IsNot Nothing Then _invoice.ProjectReference = New ProjectReference With {.ID = _idNode.InnerText}
        End If

        Dim _orderReference As XmlElement = TryCast(_invoiceRoot.SelectSingleNode("cac:OrderReference", _ns), XmlElement)
        If _orderReference IsNot Nothing Then
            Dim _idNode = _orderReference.SelectSingleNode("cbc:ID", _ns)
            If _idNode IsNot Nothing Then _invoice.OrderReference = New OrderReference With {.ID = _idNode.InnerText}
        End If

        Dim _despatchDocumentReference As XmlElement = TryCast(_invoiceRoot.SelectSingleNode("cac:DespatchDocumentReference", _ns), XmlElement)
        If _despatchDocumentReference IsNot Nothing Then
            Dim _idNode = _despatchDocumentReference.SelectSingleNode("cbc:ID", _ns)
            If _idNode IsNot Nothing Then _invoice.DespatchDocumentReference = New DespatchDocumentReference With {.ID = _idNode.InnerText}
        End If

        Dim _receiptDocumentReference As XmlElement = TryCast(_invoiceRoot.SelectSingleNode("cac:ReceiptDocumentReference", _ns), XmlElement)
        If _receiptDocumentReference IsNot Nothing Then
            Dim _idNode = _receiptDocumentReference.SelectSingleNode("cbc:ID", _ns)
            If _idNode IsNot Nothing Then _invoice.ReceiptDocumentReference = New ReceiptDocumentReference With {.ID = _idNode.InnerText}
        End If

        Dim _originatorDocumentReference As XmlElement = TryCast(_invoiceRoot.SelectSingleNode("cac:OriginatorDocumentReference", _ns), XmlElement)
        If _originatorDocumentReference IsNot Nothing Then
            Dim _idNode = _originatorDocumentReference.SelectSingleNode("cbc:ID", _ns)
            If _idNode IsNot Nothing Then _invoice.OriginatorDocumentReference = New OriginatorDocumentReference With {.ID = _idNode.InnerText}
        End If

        Dim _contractDocumentReference As XmlElement = TryCast(_invoiceRoot.SelectSingleNode("cac:ContractDocumentReference", _ns), XmlElement)
        If _contractDocumentReference IsNot Nothing Then
            Dim _idNode = _contractDocumentReference.SelectSingleNode("cbc:ID", _ns)
            If _idNode IsNot Nothing Then _invoice.ContractDocumentReference = New ContractDocumentReference With {.ID = _idNode.InnerText}
        End If

        ' Every AdditionalDocumentReference is kept in document order. When there is none, the
        ' list stays Nothing rather than empty, so callers test for Nothing before looping.
        Dim _additionalDocumentReferences As XmlNodeList = _invoiceRoot.SelectNodes("cac:AdditionalDocumentReference", _ns)
        If _additionalDocumentReferences IsNot Nothing AndAlso _additionalDocumentReferences.Count > 0 Then
            _invoice.AdditionalDocumentReference = New List(Of AdditionalDocumentReference)()
            For Each additionalRefNode As XmlElement In _additionalDocumentReferences
                Dim _additionalDocumentReference As New AdditionalDocumentReference()

                _node = additionalRefNode.SelectSingleNode("cbc:ID", _ns)
                If _node IsNot Nothing Then _additionalDocumentReference.ID = _node.InnerText

                _node = additionalRefNode.SelectSingleNode("cbc:DocumentDescription", _ns)
                If _node IsNot Nothing Then _additionalDocumentReference.DocumentDescription = _node.InnerText

                ' Only an embedded binary attachment is read. A reference without one is still
                ' added, with Attachment left Nothing.
                Dim _attachmentNode As XmlElement = TryCast(additionalRefNode.SelectSingleNode("cac:Attachment/cbc:EmbeddedDocumentBinaryObject", _ns), XmlElement)
                If _attachmentNode IsNot Nothing Then
                    Dim _embeddedObject As New EmbeddedDocumentBinaryObject()
                    ' The value stays base64 text until UblXmltoDataRow decodes it while writing
                    ' the file. MimeCode and Filename are Nothing, not empty strings, when their
                    ' attributes are absent.
                    _embeddedObject.Value = _attachmentNode.InnerText
                    _embeddedObject.MimeCode = GetAttributeValue(_attachmentNode, "mimeCode")
                    _embeddedObject.Filename = GetAttributeValue(_attachmentNode, "filename")

                    _additionalDocumentReference.Attachment = New Attachment With {
                        .EmbeddedDocumentBinaryObject = _embeddedObject
                    }
                End If

                _invoice.AdditionalDocumentReference.Add(_additionalDocumentReference)
            Next
        End If

        ' The supplier party always gets a Party object. Its sub-objects are created only when at
        ' least one of their own elements is found, so callers can test each one for Nothing.
        Dim _accountingSupplierPartyNode As XmlElement = TryCast(_invoiceRoot.SelectSingleNode("cac:AccountingSupplierParty", _ns), XmlElement)
        If _accountingSupplierPartyNode IsNot Nothing Then
            Dim _accountingSupplierParty As New AccountingSupplierParty With {
                .Party = New Party()
            }

            _node = _accountingSupplierPartyNode.SelectSingleNode("cac:Party/cbc:EndpointID", _ns)
            If _node IsNot Nothing Then
                _accountingSupplierParty.Party.EndpointID = New EndpointID() With {
                    .SchemeID = GetAttributeValue(TryCast(_node, XmlElement), "schemeID"),
                    .Value = _node.InnerText
                }
            End If

            _node = _accountingSupplierPartyNode.SelectSingleNode("cac:Party/cac:PartyName/cbc:Name", _ns)
            If _node IsNot Nothing Then
                _accountingSupplierParty.Party.PartyName = New PartyName() With {
                    .Name = _node.InnerText
                }
            End If


            ' PartyLegalEntity holds the registration name and company ID that UblXmltoDataRow
            ' later copies into the sender name and OIB columns.
            Dim _registrationNameNode = _accountingSupplierPartyNode.SelectSingleNode("cac:Party/cac:PartyLegalEntity/cbc:RegistrationName", _ns)
            Dim _companyIdSupplierNode = _accountingSupplierPartyNode.SelectSingleNode("cac:Party/cac:PartyLegalEntity/cbc:CompanyID", _ns)

            If _registrationNameNode IsNot Nothing OrElse _companyIdSupplierNode IsNot Nothing Then
                _accountingSupplierParty.Party.PartyLegalEntity = New PartyLegalEntity()

                If _registrationNameNode IsNot Nothing Then
                    _accountingSupplierParty.Party.PartyLegalEntity.RegistrationName = _registrationNameNode.InnerText
                End If
                If _companyIdSupplierNode IsNot Nothing Then
                    _accountingSupplierParty.Party.PartyLegalEntity.CompanyID = _companyIdSupplierNode.InnerText
                End If
            End If

            ' A PartyTaxScheme element creates the object even when both of its children are
            ' missing.
            Dim _partyTaxSchemeSupplierNode As XmlNode = _accountingSupplierPartyNode.SelectSingleNode("cac:Party/cac:PartyTaxScheme", _ns)
            If _partyTaxSchemeSupplierNode IsNot Nothing Then
                Dim _partyCompanyIdNode = _partyTaxSchemeSupplierNode.SelectSingleNode("cbc:CompanyID", _ns)
                Dim _taxSchemeIdNode = _partyTaxSchemeSupplierNode.SelectSingleNode("cac:TaxScheme/cbc:ID", _ns)

                _accountingSupplierParty.Party.PartyTaxScheme = New PartyTaxScheme()
                If _partyCompanyIdNode IsNot Nothing Then _accountingSupplierParty.Party.PartyTaxScheme.CompanyID = _partyCompanyIdNode.InnerText
                If _taxSchemeIdNode IsNot Nothing Then _accountingSupplierParty.Party.PartyTaxScheme.TaxScheme = New TaxScheme() With {.ID = _taxSchemeIdNode.InnerText}
            End If


            Dim _streetNameSupplierNode As XmlNode = _accountingSupplierPartyNode.SelectSingleNode("cac:Party/cac:PostalAddress/cbc:StreetName", _ns)
            Dim _buildingNumberSupplierNode As XmlNode = _accountingSupplierPartyNode.SelectSingleNode("cac:Party/cac:PostalAddress/cbc:BuildingNumber", _ns)
            Dim _cityNameSupplierNode As XmlNode = _accountingSupplierPartyNode.SelectSingleNode("cac:Party/cac:PostalAddress/cbc:CityName", _ns)
            Dim _postalZoneSupplierNode As XmlNode = _accountingSupplierPartyNode.SelectSingleNode("cac:Party/cac:PostalAddress/cbc:PostalZone", _ns)
            Dim _addressLineNode As XmlNode = _accountingSupplierPartyNode.SelectSingleNode("cac:Party/cac:PostalAddress/cac:AddressLine/cbc:Line", _ns)
            Dim _countryIdentificationCodeSupplierNode As XmlNode = _accountingSupplierPartyNode.SelectSingleNode("cac:Party/cac:PostalAddress/cac:Country/cbc:IdentificationCode", _ns)

            ' PostalAddress is created only when a street, city or postal zone is present. A
            ' building number, address line or country on its own is not kept.
            If _streetNameSupplierNode IsNot Nothing OrElse _cityNameSupplierNode IsNot Nothing OrElse _postalZoneSupplierNode IsNot Nothing Then
                _accountingSupplierParty.Party.PostalAddress = New PostalAddress()

                If _streetNameSupplierNode IsNot Nothing Then
                    _accountingSupplierParty.Party.PostalAddress.StreetName = _streetNameSupplierNode.InnerText

                End If

                If _buildingNumberSupplierNode IsNot Nothing Then
                    _accountingSupplierParty.Party.PostalAddress.BuildingNumber = _buildingNumberSupplierNode.InnerText
                End If

                If _cityNameSupplierNode IsNot Nothing Then
                    _accountingSupplierParty.Party.PostalAddress.CityName = _cityNameSupplierNode.InnerText
                End If

                If _postalZoneSupplierNode IsNot Nothing Then
                    _accountingSupplierParty.Party.PostalAddress.PostalZone = _postalZoneSupplierNode.InnerText
                End If

                If _addressLineNode IsNot Nothing Then
                    _accountingSupplierParty.Party.PostalAddress.AddressLine = New AddressLine() With {.Line = _addressLineNode.InnerText}
                End If


                If _countryIdentificationCodeSupplierNode IsNot Nothing Then
                    _accountingSupplierParty.Party.PostalAddress.Country = New Country() With {.IdentificationCode = _countryIdentificationCodeSupplierNode.InnerText}
                End If
            End If


            Dim _supplierContactNameNode As XmlNode = _accountingSupplierPartyNode.SelectSingleNode("cac:Party/cac:Contact/cbc:Name", _ns)
            Dim _electronicMailNode As XmlNode = _accountingSupplierPartyNode.SelectSingleNode("cac:Party/cac:Contact/cbc:ElectronicMail", _ns)

            If _supplierContactNameNode IsNot Nothing OrElse _electronicMailNode IsNot Nothing Then
                _accountingSupplierParty.Party.Contact = New Contact()

                If _supplierContactNameNode IsNot Nothing Then
                    _accountingSupplierParty.Party.Contact.Name = _supplierContactNameNode.InnerText
                End If

                If _electronicMailNode IsNot Nothing Then
                    _accountingSupplierParty.Party.Contact.ElectronicMail = _electronicMailNode.InnerText
                End If
            End If


            ' AccountingContact is read directly under AccountingSupplierParty, beside Party, and
            ' stored as SellerContact.
            Dim _sellerContactIDNode As XmlNode = _accountingSupplierPartyNode.SelectSingleNode("cac:AccountingContact/cbc:ID", _ns)
            Dim _sellerContactNameNode As XmlNode = _accountingSupplierPartyNode.SelectSingleNode("cac:AccountingContact/cbc:Name", _ns)

            If _sellerContactIDNode IsNot Nothing OrElse _sellerContactNameNode IsNot Nothing Then
                _accountingSupplierParty.SellerContact = New SellerContact()

                If _sellerContactIDNode IsNot Nothing Then
                    _accountingSupplierParty.SellerContact.ID = _sellerContactIDNode.InnerText
                End If

                If _sellerContactNameNode IsNot Nothing Then
                    _accountingSupplierParty.SellerContact.Name = _sellerContactNameNode.InnerText
                End If
            End If

            _invoice.AccountingSupplierParty = _accountingSupplierParty
        End If

        ' The customer party follows the same pattern as the supplier, but without PartyTaxScheme
        ' and SellerContact.
        Dim _accountingCustomerPartyNode As XmlElement = TryCast(_invoiceRoot.SelectSingleNode("cac:AccountingCustomerParty", _ns), XmlElement)
        If _accountingCustomerPartyNode IsNot Nothing Then
            Dim _accountingCustomerParty As New AccountingCustomerParty With {
                .Party = New Party()
            }

            _node = _accountingCustomerPartyNode.SelectSingleNode("cac:Party/cbc:EndpointID", _ns)
            If _node IsNot Nothing Then
                _accountingCustomerParty.Party.EndpointID = New EndpointID() With {
                    .SchemeID = GetAttributeValue(TryCast(_node, XmlElement), "schemeID"),
                    .Value = _node.InnerText
                }
            End If

            _node = _accountingCustomerPartyNode.SelectSingleNode("cac:Party/cac:PartyName/cbc:Name", _ns)
            If _node IsNot Nothing Then
                _accountingCustomerParty.Party.PartyName = New PartyName() With {
                    .Name = _node.InnerText
                }
            End If

            Dim _registrationNameCustomerNode = _accountingCustomerPartyNode.SelectSingleNode("cac:Party/cac:PartyLegalEntity/cbc:RegistrationName", _ns)
            Dim _companyIdCustomerNode = _accountingCustomerPartyNode.SelectSingleNode("cac:Party/cac:PartyLegalEntity/cbc:CompanyID", _ns)

            If _registrationNameCustomerNode IsNot Nothing OrElse _companyIdCustomerNode IsNot Nothing Then
                _accountingCustomerParty.Party.PartyLegalEntity = New PartyLegalEntity()

                If _registrationNameCustomerNode IsNot Nothing Then
                    _accountingCustomerParty.Party.PartyLegalEntity.RegistrationName = _registrationNameCustomerNode.InnerText
                End If
                If _companyIdCustomerNode IsNot Nothing Then
                    _accountingCustomerParty.Party.PartyLegalEntity.CompanyID = _companyIdCustomerNode.InnerText
                End If
            End If
            Dim _streetNameCustomerNode As XmlNode = _accountingCustomerPartyNode.SelectSingleNode("cac:Party/cac:PostalAddress/cbc:StreetName", _ns)
            Dim _buildingNumberCustomerNode As XmlNode = _accountingCustomerPartyNode.SelectSingleNode("cac:Party/cac:PostalAddress/cbc:BuildingNumber", _ns)
            Dim _cityNameCustomerNode As XmlNode = _accountingCustomerPartyNode.SelectSingleNode("cac:Party/cac:PostalAddress/cbc:CityName", _ns)
            Dim _postalZoneCustomerNode As XmlNode = _accountingCustomerPartyNode.SelectSingleNode("cac:Party/cac:PostalAddress/cbc:PostalZone", _ns)
            Dim _addressLineCustomerNode As XmlNode = _accountingCustomerPartyNode.SelectSingleNode("cac:Party/cac:PostalAddress/cac:AddressLine/cbc:Line", _ns)
            Dim _countryIdentificationCodeCustomerNode As XmlNode = _accountingCustomerPartyNode.SelectSingleNode("cac:Party/cac:PostalAddress/cac:Country/cbc:IdentificationCode", _ns)

            If _streetNameCustomerNode IsNot Nothing OrElse _cityNameCustomerNode IsNot Nothing OrElse _postalZoneCustomerNode IsNot Nothing Then
                _accountingCustomerParty.Party.PostalAddress = New PostalAddress()

                If _streetNameCustomerNode IsNot Nothing Then
                    _accountingCustomerParty.Party.PostalAddress.StreetName = _streetNameCustomerNode.InnerText
                End If

                If _buildingNumberCustomerNode IsNot Nothing Then
                    _accountingCustomerParty.Party.PostalAddress.BuildingNumber = _buildingNumberCustomerNode.InnerText
                End If
                If _cityNameCustomerNode IsNot Nothing Then
                    _accountingCustomerParty.Party.PostalAddress.CityName = _cityNameCustomerNode.InnerText
                End If

                If _postalZoneCustomerNode IsNot Nothing Then
                    _accountingCustomerParty.Party.PostalAddress.PostalZone = _postalZoneCustomerNode.InnerText
                End If

                If _addressLineCustomerNode IsNot Nothing Then
                    _accountingCustomerParty.Party.PostalAddress.AddressLine = New AddressLine() With {.Line = _addressLineCustomerNode.InnerText}
                End If
                If _countryIdentificationCodeCustomerNode IsNot Nothing Then
                    _accountingCustomerParty.Party.PostalAddress.Country = New Country() With {.IdentificationCode = _countryIdentificationCodeCustomerNode.InnerText}
                End If
            End If

            ' The customer's e-mail is taken from AccountingContact under AccountingCustomerParty,
            ' not from Party/Contact, and stored in Party.Contact. UblXmltoDataRow's
            ' MAIL_PRIMATELJ therefore comes from this AccountingContact element.
            Dim _electronicMailCustomerNode As XmlNode = _accountingCustomerPartyNode.SelectSingleNode("cac:AccountingContact/cbc:ElectronicMail", _ns)
            If _electronicMailCustomerNode IsNot Nothing Then
                _accountingCustomerParty.Party.Contact = New Contact() With {.ElectronicMail = _electronicMailCustomerNode.InnerText}
            End If

            _invoice.AccountingCustomerParty = _accountingCustomerParty
        End If

        ' Only the first Delivery element is read, and its date and time are kept as text.
        Dim _deliveryNode As XmlElement = TryCast(_invoiceRoot.SelectSingleNode("cac:Delivery", _ns), XmlElement)
        If _deliveryNode IsNot Nothing Then
            Dim _delivery As New Delivery()

            Dim _actualDeliveryDateNode As XmlNode = _deliveryNode.SelectSingleNode("cbc:ActualDeliveryDate", _ns)
            Dim _actualDeliveryTimeNode As XmlNode = _deliveryNode.SelectSingleNode("cbc:ActualDeliveryTime", _ns)
            If _actualDeliveryDateNode IsNot Nothing Then _delivery.ActualDeliveryDate = _actualDeliveryDateNode.InnerText
            If _actualDeliveryTimeNode IsNot Nothing Then _delivery.ActualDeliveryTime = _actualDeliveryTimeNode.InnerText

            Dim _deliveryPartyNameNode As XmlNode = _deliveryNode.SelectSingleNode("cac:DeliveryParty/cac:PartyName/cbc:Name", _ns)
            If _deliveryPartyNameNode IsNot Nothing Then
                _delivery.DeliveryParty = New DeliveryParty() With {
                    .PartyName = New PartyName() With {.Name = _deliveryPartyNameNode.InnerText}
                }
            End If

            Dim _deliveryLocationIDNode As XmlNode = _deliveryNode.SelectSingleNode("cac:DeliveryLocation/cbc:ID", _ns)
            If _deliveryLocationIDNode IsNot Nothing Then
                _delivery.DeliveryLocation = New DeliveryLocation() With {.ID = _deliveryLocationIDNode.InnerText}
            End If

            _invoice.Delivery = _delivery
        End If

        ' Only the first PaymentMeans is read, and its codes, dates and references stay as text.
        ' PayeeFinancialAccount is created whenever its element exists.
        Dim _paymentMeansNode As XmlElement = TryCast(_invoiceRoot.SelectSingleNode("cac:PaymentMeans", _ns), XmlElement)
        If _paymentMeansNode IsNot Nothing Then
            Dim _paymentMeans As New PaymentMeans()

            Dim _paymentMeansCodeNode As XmlNode = _paymentMeansNode.SelectSingleNode("cbc:PaymentMeansCode", _ns)
            Dim _paymentDueDateNode As XmlNode = _paymentMeansNode.SelectSingleNode("cbc:PaymentDueDate", _ns)
            Dim _paymentInstructionIDNode As XmlNode = _paymentMeansNode.SelectSingleNode("cbc:InstructionID", _ns)
            Dim _paymentIDNode As XmlNode = _paymentMeansNode.SelectSingleNode("cbc:PaymentID", _ns)
            Dim _instructionNoteNode As XmlNode = _paymentMeansNode.SelectSingleNode("cbc:InstructionNote", _ns)

            If _paymentMeansCodeNode IsNot Nothing Then _paymentMeans.PaymentMeansCode = _paymentMeansCodeNode.InnerText
            If _paymentDueDateNode IsNot Nothing Then _paymentMeans.PaymentDueDate = _paymentDueDateNode.InnerText
            If _paymentInstructionIDNode IsNot Nothing Then _paymentMeans.InstructionID = _paymentInstructionIDNode.InnerText
            If _paymentIDNode IsNot Nothing Then _paymentMeans.PaymentID = _paymentIDNode.InnerText
            If _instructionNoteNode IsNot Nothing Then _paymentMeans.InstructionNote = _instructionNoteNode.InnerText

            Dim _payeeFinancialAccountNode As XmlNode = _paymentMeansNode.SelectSingleNode("cac:PayeeFinancialAccount", _ns)
            If _payeeFinancialAccountNode IsNot Nothing Then
                Dim _accountIDNode As XmlNode = _payeeFinancialAccountNode.SelectSingleNode("cbc:ID", _ns)
                Dim _accountCurrencyCodeNode As XmlNode = _payeeFinancialAccountNode.SelectSingleNode("cbc:CurrencyCode", _ns)

                _paymentMeans.PayeeFinancialAccount = New PayeeFinancialAccount()

                If _accountIDNode IsNot Nothing Then _paymentMeans.PayeeFinancialAccount.ID = _accountIDNode.InnerText
                If _accountCurrencyCodeNode IsNot Nothing Then _paymentMeans.PayeeFinancialAccount.CurrencyCode = _accountCurrencyCodeNode.InnerText
            End If

            _invoice.PaymentMeans = _paymentMeans
        End If

        ' ReadAmount gives Nothing for a missing, empty or unparseable amount. Any of the four
        ' totals may therefore be Nothing even when LegalMonetaryTotal exists, which is why
        ' UblXmltoDataRow checks PayableAmount.
        Dim _legalMonetaryTotalNode As XmlElement = TryCast(_invoiceRoot.SelectSingleNode("cac:LegalMonetaryTotal", _ns), XmlElement)
        If _legalMonetaryTotalNode IsNot Nothing Then
            Dim _legalMonetaryTotal As New LegalMonetaryTotal()
            _legalMonetaryTotal.LineExtensionAmount = ReadAmount(_legalMonetaryTotalNode, "cbc:LineExtensionAmount", _ns)
            _legalMonetaryTotal.TaxExclusiveAmount = ReadAmount(_legalMonetaryTotalNode, "cbc:TaxExclusiveAmount", _ns)
            _legalMonetaryTotal.TaxInclusiveAmount = ReadAmount(_legalMonetaryTotalNode, "cbc:TaxInclusiveAmount", _ns)
            _legalMonetaryTotal.PayableAmount = ReadAmount(_legalMonetaryTotalNode, "cbc:PayableAmount", _ns)
            _invoice.LegalMonetaryTotal = _legalMonetaryTotal
        End If

        ' Only the first TaxTotal is read. Its TaxSubtotal list is created even when there are no
        ' subtotals, unlike the Nothing used for missing lists elsewhere.
        Dim _taxTotalNode As XmlElement = TryCast(_invoiceRoot.SelectSingleNode("cac:TaxTotal", _ns), XmlElement)
        If _taxTotalNode IsNot Nothing Then
            Dim _taxTotal As New TaxTotal()
            _taxTotal.TaxAmount = ReadAmount(_taxTotalNode, "cbc:TaxAmount", _ns)
            _taxTotal.TaxSubtotal = New List(Of TaxSubtotal)()

            For Each _taxSubtotalNode As XmlElement In _taxTotalNode.SelectNodes("cac:TaxSubtotal", _ns)
                Dim _taxSubtotal As New TaxSubtotal()
                _taxSubtotal.TaxableAmount = ReadAmount(_taxSubtotalNode, "cbc:TaxableAmount", _ns)
                _taxSubtotal.TaxAmount = ReadAmount(_taxSubtotalNode, "cbc:TaxAmount", _ns)

                Dim _taxCategoryNode As XmlElement = TryCast(_taxSubtotalNode.SelectSingleNode("cac:TaxCategory", _ns), XmlElement)
                If _taxCategoryNode IsNot Nothing Then
                    Dim _taxCategory As New TaxCategory()
                    Dim _taxCategoryIDNode As XmlNode = _taxCategoryNode.SelectSingleNode("cbc:ID", _ns)
                    Dim _taxCategoryNameNode As XmlNode = _taxCategoryNode.SelectSingleNode("cbc:Name", _ns)
                    Dim _taxCategoryPercentNode As XmlNode = _taxCategoryNode.SelectSingleNode("cbc:Percent", _ns)
                    Dim _taxExemptionReasonNodeCategory As XmlNode = _taxCategoryNode.SelectSingleNode("cbc:TaxExemptionReason", _ns)

                    If _taxCategoryIDNode IsNot Nothing Then _taxCategory.ID = _taxCategoryIDNode.InnerText
                    If _taxCategoryNameNode IsNot Nothing Then _taxCategory.Name = _taxCategoryNameNode.InnerText

                    Dim _taxCategoryPercent As Decimal
                    ' Percent is parsed with the invariant culture and without thousands
                    ' separators: 25.00 gives 25.00, while 25,00 fails and leaves Percent unset.
                    If _taxCategoryPercentNode IsNot Nothing AndAlso Decimal.TryParse(_taxCategoryPercentNode.InnerText, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, _taxCategoryPercent) Then
                        _taxCategory.Percent = _taxCategoryPercent
                    End If
                    If _taxExemptionReasonNodeCategory IsNot Nothing Then _taxCategory.TaxExemptionReason = _taxExemptionReasonNodeCategory.InnerText

                    Dim _taxSchemeNodeCategory As XmlNode = _taxCategoryNode.SelectSingleNode("cac:TaxScheme", _ns)
                    If _taxSchemeNodeCategory IsNot Nothing Then
                        Dim _taxSchemeIDNodeCategory As XmlNode = _taxSchemeNodeCategory.SelectSingleNode("cbc:ID", _ns)
                        Dim _taxSchemeCategory As New TaxScheme()
                        If _taxSchemeIDNodeCategory IsNot Nothing Then _taxSchemeCategory.ID = _taxSchemeIDNodeCategory.InnerText
                        _taxCategory.TaxScheme = _taxSchemeCategory
                    End If

                    _taxSubtotal.TaxCategory = _taxCategory
                End If

                _taxTotal.TaxSubtotal.Add(_taxSubtotal)
            Next

            _invoice.TaxTotal = _taxTotal
        End If

        ' Each InvoiceLine becomes an InvoiceLine object, in document order; with no lines the
        ' list stays Nothing.
        Dim _invoiceLinesNode As XmlNodeList = _invoiceRoot.SelectNodes("cac:InvoiceLine", _ns)
        If _invoiceLinesNode IsNot Nothing AndAlso _invoiceLinesNode.Count > 0 Then
            _invoice.InvoiceLine = New List(Of InvoiceLine)()

            For Each _invoiceLineNode As XmlElement In _invoiceLinesNode
                Dim _invoiceLine As New InvoiceLine()

                Dim _lineIDNode As XmlNode = _invoiceLineNode.SelectSingleNode("cbc:ID", _ns)
                If _lineIDNode IsNot Nothing Then _invoiceLine.ID = _lineIDNode.InnerText

                Dim _invoicedQuantityNode As XmlNode = _invoiceLineNode.SelectSingleNode("cbc:InvoicedQuantity", _ns)
                If _invoicedQuantityNode IsNot Nothing Then
                    Dim _invoicedQuantity As Decimal
                    ' A quantity that does not parse leaves InvoicedQuantity as Nothing, so its
                    ' unitCode is dropped as well.
                    If Decimal.TryParse(_invoicedQuantityNode.InnerText, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, _invoicedQuantity) Then
                        _invoiceLine.InvoicedQuantity = New InvoicedQuantity() With {
                            .UnitCode = GetAttributeValue(TryCast(_invoicedQuantityNode, XmlElement), "unitCode"),
                            .Value = _invoicedQuantity
                        }
                    End If
                End If

                ' LineExtensionAmount goes through ReadAmount, so it is Nothing for a line without
                ' a readable amount.
                _invoiceLine.LineExtensionAmount = ReadAmount(_invoiceLineNode, "cbc:LineExtensionAmount", _ns)

                Dim _itemNode As XmlElement = TryCast(_invoiceLineNode.SelectSingleNode("cac:Item", _ns), XmlElement)
                If _itemNode IsNot Nothing Then
                    Dim _item As New Item()

                    Dim _itemNameNode As XmlNode = _itemNode.SelectSingleNode("cbc:Name", _ns)
                    If _itemNameNode IsNot Nothing Then _item.Name = _itemNameNode.InnerText

                    Dim _itemClassificationCodeContainerNode As XmlNode = _itemNode.SelectSingleNode("cac:CommodityClassification/cbc:ItemClassificationCode", _ns)
                    If _itemClassificationCodeContainerNode IsNot Nothing Then
                        _item.CommodityClassification = New CommodityClassification() With {
                            .ItemClassificationCode = New ItemClassificationCode() With {
                                .ListID = GetAttributeValue(TryCast(_itemClassificationCodeContainerNode, XmlElement), "listID"),
                                .Value = _itemClassificationCodeContainerNode.InnerText
                            }
                        }
                    End If

                    Dim _classifiedTaxCategoryNode As XmlElement = TryCast(_itemNode.SelectSingleNode("cac:ClassifiedTaxCategory", _ns), XmlElement)
                    If _classifiedTaxCategoryNode IsNot Nothing Then
                        Dim _classifiedTaxCategory As New TaxCategory()

                        Dim _classifiedIDNode As XmlNode = _classifiedTaxCategoryNode.SelectSingleNode("cbc:ID", _ns)
                        Dim _classifiedNameNode As XmlNode = _classifiedTaxCategoryNode.SelectSingleNode("cbc:Name", _ns)
                        Dim _classifiedPercentNode As XmlNode = _classifiedTaxCategoryNode.SelectSingleNode("cbc:Percent", _ns)
                        Dim _classifiedExemptionReasonNode As XmlNode = _classifiedTaxCategoryNode.SelectSingleNode("cbc:TaxExemptionReason", _ns)

                        If _classifiedIDNode IsNot Nothing Then _classifiedTaxCategory.ID = _classifiedIDNode.InnerText
                        If _classifiedNameNode IsNot Nothing Then _classifiedTaxCategory.Name = _classifiedNameNode.InnerText

                        Dim _classifiedPercent As Decimal
                        If _classifiedPercentNode IsNot Nothing AndAlso Decimal.TryParse(_classifiedPercentNode.InnerText, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, _classifiedPercent) Then
                            _classifiedTaxCategory.Percent = _classifiedPercent
                        End If

                        If _classifiedExemptionReasonNode IsNot Nothing Then _classifiedTaxCategory.TaxExemptionReason = _classifiedExemptionReasonNode.InnerText

                        Dim _classifiedTaxSchemeNode As XmlNode = _classifiedTaxCategoryNode.SelectSingleNode("cac:TaxScheme", _ns)
                        If _classifiedTaxSchemeNode IsNot Nothing Then
                            Dim _classifiedTaxSchemeIDNode As XmlNode = _classifiedTaxSchemeNode.SelectSingleNode("cbc:ID", _ns)
                            Dim _classifiedTaxScheme As New TaxScheme()
                            If _classifiedTaxSchemeIDNode IsNot Nothing Then _classifiedTaxScheme.ID = _classifiedTaxSchemeIDNode.InnerText
                            _classifiedTaxCategory.TaxScheme = _classifiedTaxScheme
                        End If

                        _item.ClassifiedTaxCategory = _classifiedTaxCategory
                    End If

                    _invoiceLine.Item = _item
                End If

                Dim _priceNode As XmlElement = TryCast(_invoiceLineNode.SelectSingleNode("cac:Price", _ns), XmlElement)
                If _priceNode IsNot Nothing Then
                    ' PriceAmount copies the currency and value from the Amount that ReadAmount
                    ' returns; BaseQuantity reuses the InvoicedQuantity type.
                    Dim _priceAmount As Amount = ReadAmount(_priceNode, "cbc:PriceAmount", _ns)
                    Dim _priceAmountElement As PriceAmount = Nothing
                    If _priceAmount IsNot Nothing Then
                        _priceAmountElement = New PriceAmount() With {
                            .currencyID = _priceAmount.currencyID,
                            .Value = _priceAmount.Value
                        }
                    End If

                    Dim _baseQuantityNode As XmlNode = _priceNode.SelectSingleNode("cbc:BaseQuantity", _ns)
                    Dim _baseQuantityElement As InvoicedQuantity = Nothing
                    If _baseQuantityNode IsNot Nothing Then
                        Dim _baseQuantityValue As Decimal
                        If Decimal.TryParse(_baseQuantityNode.InnerText, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, _baseQuantityValue) Then
                            _baseQuantityElement = New InvoicedQuantity() With {
                                .UnitCode = GetAttributeValue(TryCast(_baseQuantityNode, XmlElement), "unitCode"),
                                .Value = _baseQuantityValue
                            }
                        End If
                    End If

                    ' Price is created whenever the Price element exists, even when neither the
                    ' amount nor the base quantity could be read.
                    _invoiceLine.Price = New Price() With {
                        .PriceAmount = _priceAmountElement,
                        .BaseQuantity = _baseQuantityElement
                    }
                End If

                Dim _lineTaxTotalNode As XmlElement = TryCast(_invoiceLineNode.SelectSingleNode("cac:TaxTotal", _ns), XmlElement)
                If _lineTaxTotalNode IsNot Nothing Then
                    Dim _lineTaxTotal As New TaxTotal()
                    _lineTaxTotal.TaxAmount = ReadAmount(_lineTaxTotalNode, "cbc:TaxAmount", _ns)
                    _lineTaxTotal.TaxSubtotal = New List(Of TaxSubtotal)()
                    For Each _lineTaxSubtotalNode As XmlElement In _lineTaxTotalNode.SelectNodes("cac:TaxSubtotal", _ns)
                        Dim _lineTaxSubtotal As New TaxSubtotal()
                        _lineTaxSubtotal.TaxableAmount = ReadAmount(_lineTaxSubtotalNode, "cbc:TaxableAmount", _ns)
                        _lineTaxSubtotal.TaxAmount = ReadAmount(_lineTaxSubtotalNode, "cbc:TaxAmount", _ns)

                        Dim _lineTaxCategoryNode As XmlElement = TryCast(_lineTaxSubtotalNode.SelectSingleNode("cac:TaxCategory", _ns), XmlElement)
                        If _lineTaxCategoryNode IsNot Nothing Then
                            Dim _lineTaxCategory As New TaxCategory()
                            Dim _lineCategoryIDNode As XmlNode = _lineTaxCategoryNode.SelectSingleNode("cbc:ID", _ns)
                            Dim _lineCategoryNameNode As XmlNode = _lineTaxCategoryNode.SelectSingleNode("cbc:Name", _ns)
                            Dim _lineCategoryPercentNode As XmlNode = _lineTaxCategoryNode.SelectSingleNode("cbc:Percent", _ns)
                            Dim _lineCategoryExemptionReasonNode As XmlNode = _lineTaxCategoryNode.SelectSingleNode("cbc:TaxExemptionReason", _ns)

                            If _lineCategoryIDNode IsNot Nothing Then _lineTaxCategory.ID = _lineCategoryIDNode.InnerText
                            If _lineCategoryNameNode IsNot Nothing Then _lineTaxCategory.Name = _lineCategoryNameNode.InnerText

                            Dim _lineCategoryPercent As Decimal
                            If _lineCategoryPercentNode IsNot Nothing AndAlso Decimal.TryParse(_lineCategoryPercentNode.InnerText, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, _lineCategoryPercent) Then
                                _lineTaxCategory.Percent = _lineCategoryPercent
                            End If

                            If _lineCategoryExemptionReasonNode IsNot Nothing Then _lineTaxCategory.TaxExemptionReason = _lineCategoryExemptionReasonNode.InnerText

                            Dim _lineTaxSchemeNode As XmlNode = _lineTaxCategoryNode.SelectSingleNode("cac:TaxScheme", _ns)
                            If _lineTaxSchemeNode IsNot Nothing Then
                                Dim _lineTaxSchemeIDNode As XmlNode = _lineTaxSchemeNode.SelectSingleNode("cbc:ID", _ns)
                                Dim _lineTaxScheme As New TaxScheme()
                                If _lineTaxSchemeIDNode IsNot Nothing Then _lineTaxScheme.ID = _lineTaxSchemeIDNode.InnerText
                                _lineTaxCategory.TaxScheme = _lineTaxScheme
                            End If

                            _lineTaxSubtotal.TaxCategory = _lineTaxCategory
                        End If

                        _lineTaxTotal.TaxSubtotal.Add(_lineTaxSubtotal)
                    Next

                    _invoiceLine.TaxTotal = _lineTaxTotal
                End If

                ' Only the first line-level AllowanceCharge is kept, and its ChargeIndicator stays
                ' as text.
                Dim _allowanceChargeNode As XmlElement = TryCast(_invoiceLineNode.SelectSingleNode("cac:AllowanceCharge", _ns), XmlElement)
                If _allowanceChargeNode IsNot Nothing Then
                    Dim _allowanceCharge As New AllowanceCharge()
                    Dim _chargeIndicatorNode As XmlNode = _allowanceChargeNode.SelectSingleNode("cbc:ChargeIndicator", _ns)
                    Dim _amountContainer As Amount = ReadAmount(_allowanceChargeNode, "cbc:Amount", _ns)
                    Dim _baseAmountContainer As Amount = ReadAmount(_allowanceChargeNode, "cbc:BaseAmount", _ns)

                    If _chargeIndicatorNode IsNot Nothing Then _allowanceCharge.ChargeIndicator = _chargeIndicatorNode.InnerText
                    _allowanceCharge.Amount = _amountContainer
                    _allowanceCharge.BaseAmount = _baseAmountContainer

                    _invoiceLine.AllowanceCharge = _allowanceCharge
                End If

                _invoice.InvoiceLine.Add(_invoiceLine)
            Next
        End If

        ' Writes the Invoice element back through the ByRef parameter. This is what makes
        ' UblXmltoDataRow save only the Invoice element as Invoice.xml.
        xmlString = _invoiceRoot.OuterXml

        Return _invoice
    End Function

    ''' <summary>
    ''' Reads one amount element together with its currencyID. Example: the text 1234.50 with spaces
    ''' around it and currencyID EUR gives Value 1234.50 and currencyID EUR. A missing element,
    ''' empty text, or text the invariant parse rejects gives Nothing. 1,234.50 is rejected because
    ''' thousands separators are not allowed.
    ''' </summary>
    Private Shared Function ReadAmount(ByVal parent As XmlElement, ByVal xpath As String, ByVal nsmgr As XmlNamespaceManager) As Amount
        Dim _node As XmlElement = TryCast(parent.SelectSingleNode(xpath, nsmgr), XmlElement)
        If _node Is Nothing Then Return Nothing

        Dim _textValue As String = _node.InnerText?.Trim()
        If String.IsNullOrEmpty(_textValue) Then Return Nothing

        Dim _parsedValue As Decimal
        If Not Decimal.TryParse(_textValue, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, _parsedValue) Then
            Return Nothing
        End If

        Return New Amount() With {
            .currencyID = GetAttributeValue(_node, "currencyID"),
            .Value = _parsedValue
        }
    End Function

    ''' <summary>
    ''' Returns Nothing when the element is Nothing, as happens after a failed TryCast to
    ''' XmlElement, or when the attribute is absent. An attribute that exists but is empty gives an
    ''' empty string.
    ''' </summary>
    Private Shared Function GetAttributeValue(ByVal el As XmlElement, ByVal attrName As String) As String
        If el Is Nothing OrElse Not el.HasAttribute(attrName) Then
            Return Nothing
        End If
        Return el.GetAttribute(attrName)
    End Function


    ''' <summary>
    ''' Downloads received documents through the provider's connector and stores each one as a row
    ''' plus files. Without an ElectronicID, every document since PreuzimanjeOd is requested; with
    ''' one, only that document. GetAwaiter().GetResult blocks and rethrows the task's own
    ''' exception, not an AggregateException. A request error shows a message and stores nothing. An
    ''' error while storing one document shows a message and moves on to the next. It always returns
    ''' 1, so success is read from PreuzeoDokumente and UkupnoPreuzetoDokumenata.
    ''' </summary>
    Public Function PreuzmiDokumente(ByVal ElectronicId As String) As Byte
        Using DijagnostikaERacuna.Pocni("ERacuni.PreuzmiDokumente", "")
            _PreuzeoDokumente = False
            _UkupnoPreuzetoDokumenata = 0
            Try
                Dim eRacunCon As ERacunConnector.ERacunConnector = KreirajConnectorZaTrenutnogProvidera()
                Dim primljeniRacuni As IReadOnlyList(Of ERacunConnector.Models.ReceivedInvoice)
                If String.IsNullOrWhiteSpace(ElectronicId) Then
                    primljeniRacuni = DijagnostikaERacuna.Izmjeri(Of IReadOnlyList(Of ERacunConnector.Models.ReceivedInvoice))("ERacuni.PreuzmiDokumente.http", Function() eRacunCon.ReceiveInvoicesAsync(_PreuzimanjeOd, New Threading.CancellationToken()).GetAwaiter.GetResult, "")
                Else
                    primljeniRacuni = DijagnostikaERacuna.Izmjeri(Of IReadOnlyList(Of ERacunConnector.Models.ReceivedInvoice))("ERacuni.PreuzmiDokumente.http", Function() eRacunCon.ReceiveInvoiceAsync(ElectronicId, New Threading.CancellationToken()).GetAwaiter.GetResult, "")
                End If

                ' A Nothing result ends the method with PreuzeoDokumente still False, the same as
                ' a failed download.
                If primljeniRacuni Is Nothing Then Return 1
                For Each item In primljeniRacuni
                    Try
                        Dim payloadXml = item.PayloadXml
                        ' Documents without a payload or an ElectronicID are skipped silently.
                        ' UblXmltoDataRow's own fallback for an empty ElectronicID is therefore
                        ' never reached from here.
                        If String.IsNullOrWhiteSpace(payloadXml) Then Continue For
                        Dim electronicIdLocal = DajString(item.ElectronicId)
                        If String.IsNullOrWhiteSpace(electronicIdLocal) Then Continue For
                        ' UblXmltoDataRow writes the files, updates TablicaDokumenti and replaces
                        ' the database row. A Nothing result means the payload gave no document,
                        ' and it is not counted.
                        Dim redakZapis = UblXmltoDataRow(payloadXml, electronicIdLocal)
                        If redakZapis Is Nothing Then Continue For
                        _UkupnoPreuzetoDokumenata += 1
                    Catch ex As Exception
                        DijagnostikaERacuna.Greska(ex)
                        MsgBox("Greška kod obrade preuzetog eRačuna: " & ex.Message)
                    End Try
                Next
                ' Set even when some documents failed inside the loop, because their errors were
                ' caught there.
                _PreuzeoDokumente = True

            Catch ex As Exception
                DijagnostikaERacuna.Greska(ex)
                MsgBox("Došlo je do greške kod preuzimanja ulaznih eRačuna!" & vbCrLf &
                      "Opis greške : " & ex.Message)
            End Try
        End Using
        Return 1
    End Function

    ''' <summary>
    ''' Turns one UBL document into a row of TablicaDokumenti, writes its XML and embedded
    ''' attachments under IN in a folder named by the ElectronicID, and stores it through
    ''' DodajRedakRacun. A CreditNote root goes to UblCreditNoteToDataRow; anything else is read as
    ''' an Invoice. A loaded row with the same ElectronicID is edited in place when it is the only
    ''' one; otherwise a new row is added. Parse and file errors go to the caller. The row is
    ''' returned even when the database write failed.
    ''' </summary>
    Public Function UblXmltoDataRow(ByVal rawXml As String, ByVal electronicIdLocal As String) As DataRow
        Using DijagnostikaERacuna.Pocni("ERacuni.UblXmltoDataRow", "")
            Dim _xmlDoc As New XmlDocument()
            _xmlDoc.PreserveWhitespace = True
            _xmlDoc.LoadXml(rawXml)

            Dim _documentElement = _xmlDoc.DocumentElement
            ' Only a document element named CreditNote in the UBL CreditNote namespace takes this
            ' path. A credit note nested inside an envelope falls through to DeserializeEURacun,
            ' which throws unless the document also holds a UBL Invoice.
            If _documentElement IsNot Nothing AndAlso String.Equals(_documentElement.LocalName, "CreditNote", StringComparison.OrdinalIgnoreCase) AndAlso _documentElement.NamespaceURI = "urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2" Then
                Return UblCreditNoteToDataRow(_xmlDoc, rawXml, electronicIdLocal)
            End If

            Dim _redakZapis As DataRow = Nothing

            ' rawXml is passed ByRef and comes back as the Invoice element alone; that text is
            ' what is later saved as Invoice.xml.
            Dim racun = DeserializeEURacun(rawXml)
            If (racun Is Nothing) Then
                Return _redakZapis
            End If

            ' electronicIdLocal must not be Nothing, because Replace is called on it here. The
            ' empty-ID fallback further down only handles empty or whitespace strings.
            Dim _redakZapisi() As DataRow = _TablicaDokumenti.Select($"ElectronicID = '{electronicIdLocal.Replace("'", "''")}'")

            Dim bUrediZapis As Boolean

            ' With exactly one match, the row is edited in place so the grid keeps its position.
            ' With no match, or with several copies sharing the ID, a new row is created and
            ' added.
            If _redakZapisi.Length = 1 Then
                _redakZapis = _redakZapisi(0)
                _redakZapis.BeginEdit()
                bUrediZapis = True
            Else
                _redakZapis = _TablicaDokumenti.NewRow()
            End If

            ' -1 means the row is not linked to a local document. Kind -2 with the Delivered
            ' status marks a received document, and DatumObrade records when it was stored.
            _redakZapis("IDDokument") = -1
            _redakZapis("VrstaDokumenta") = -2
            _redakZapis("StatusDokumenta") = ERacunConnector.Models.InvoiceStatusMapper.Delivered
            _redakZapis("DatumObrade") = Now()

            Dim _accountingSupplierParty = racun.AccountingSupplierParty
            Dim _party = _accountingSupplierParty?.Party
            Dim _partyLegalEntity = _party?.PartyLegalEntity
            Dim _contact = _party?.Contact

            ' The sender name and OIB come from PartyLegalEntity, not PartyName, so a supplier
            ' that gives only PartyName leaves NAZIV_SENDER empty. DajString turns Nothing into an
            ' empty string, so these columns never hold DBNull.
            _redakZapis("NAZIV_SENDER") = DajString(_partyLegalEntity?.RegistrationName)
            _redakZapis("OIB_SENDER") = DajString(_partyLegalEntity?.CompanyID)
            _redakZapis("MAIL_SENDER") = DajString(_contact?.ElectronicMail)
            ' The Kolona columns are what Popuni's text filters search; for received documents
            ' they repeat the sender values.
            _redakZapis("KolonaNaziv") = _redakZapis("NAZIV_SENDER")
            _redakZapis("KolonaOIB") = _redakZapis("OIB_SENDER")
            _redakZapis("KolonaMail") = _redakZapis("MAIL_SENDER")


            Dim _accountingCustomerParty = racun.AccountingCustomerParty
            Dim _partyCustomer = _accountingCustomerParty?.Party
            Dim _partyLegalEntityCustomer = _partyCustomer?.PartyLegalEntity
            Dim _contactCustomer = _partyCustomer?.Contact

            _redakZapis("NAZIV_PRIMATELJ") = DajString(_partyLegalEntityCustomer?.RegistrationName)
            _redakZapis("OIB_PRIMATELJ") = DajString(_partyLegalEntityCustomer?.CompanyID)
            _redakZapis("MAIL_PRIMATELJ") = DajString(_contactCustomer?.ElectronicMail)

            _redakZapis("BROJ_RACUNA") = DajString(racun.ID)
            _redakZapis("DATUM_RACUNA") = DajString(racun.IssueDateString)
            _redakZapis("VRIJEME_RACUNA") = DajString(racun.IssueTimeString)

            Dim _legalMonetaryTotal = racun.LegalMonetaryTotal
            ' Iznos takes the payable amount with its own currencyID. Without a readable payable
            ' amount, Iznos becomes 0 and the currency falls back to DocumentCurrencyCode.
            If (_legalMonetaryTotal IsNot Nothing AndAlso _legalMonetaryTotal.PayableAmount IsNot Nothing) Then
                _redakZapis("Iznos") = _legalMonetaryTotal.PayableAmount.Value
                _redakZapis("Valuta") = DajString(_legalMonetaryTotal.PayableAmount.currencyID)

            Else
                _redakZapis("Iznos") = Decimal.Zero
                _redakZapis("Valuta") = DajString(racun.DocumentCurrencyCode)
            End If

            ' CopyIndicator is set only when the parsed copy flag is true; otherwise the column
            ' keeps its current value, which is DBNull on a new row. DodajRedakRacun skips its
            ' DELETE for a value of 1, so a copy is inserted beside the stored row with the same
            ' ElectronicID instead of replacing it.
            If racun.CopyIndicator.HasValue AndAlso racun.CopyIndicatorValue Then
                _redakZapis("CopyIndicator") = 1
            End If

            ' Fallback key made from the invoice number, sender OIB, date and time, then shortened
            ' by CompressElectronicId. Example: a 30-character combination becomes the first 12
            ' hex characters of its SHA-256 hash, while a combination of 12 characters or fewer is
            ' used as it is.
            If String.IsNullOrWhiteSpace(electronicIdLocal) Then
                electronicIdLocal = CompressElectronicId(DajString(racun.ID) & _redakZapis("OIB_SENDER").ToString & DajString(racun.IssueDateString) & DajString(racun.IssueTimeString))
            End If
            _redakZapis("ElectronicID") = electronicIdLocal
            ' DajPutanjuDokumenta throws if the ID would resolve outside the IN folder, before
            ' anything is deleted or written.
            Dim putanjaFolder As String = DajPutanjuDokumenta(electronicIdLocal)
            ' The folder is first removed with everything in it, so attachments from an earlier
            ' download of the same ElectronicID do not remain beside the new ones.
            If Directory.Exists(putanjaFolder) Then
                Directory.Delete(putanjaFolder, True)
            End If
            Directory.CreateDirectory(putanjaFolder)
            ' Encoding.UTF8 writes a byte-order mark before the text.
            File.WriteAllText(Path.Combine(putanjaFolder, "Invoice.xml"), rawXml, System.Text.Encoding.UTF8)
            ' Only the file name is stored; the folder is derived again from the ElectronicID
            ' through DajPutanjuDokumenta whenever it is needed.
            _redakZapis("FILE_NAME") = "Invoice.xml"

            Dim privitci = ""
            If racun.AdditionalDocumentReference IsNot Nothing Then
                For Each referenca In racun.AdditionalDocumentReference
                    If referenca.Attachment IsNot Nothing AndAlso referenca.Attachment.EmbeddedDocumentBinaryObject IsNot Nothing Then
                        Dim embeddedFile = referenca.Attachment.EmbeddedDocumentBinaryObject
                        ' The sanitized name is written back into the attachment object and used
                        ' both for the file on disk and for the Privitci list, so the two match.
                        embeddedFile.Filename = SanitizeFileName(embeddedFile.Filename)
                        Dim targetFile = Path.Combine(putanjaFolder, embeddedFile.Filename)
                        ' Invalid base64 throws FormatException. That ends this method after
                        ' Invoice.xml is already written but before the row is saved to the
                        ' database; PreuzmiDokumente catches it for that document.
                        Dim fileBytes = Convert.FromBase64String(embeddedFile.Value)
                        File.WriteAllBytes(targetFile, fileBytes)

                        ' Attachment names are joined with CRLF in Privitci; the envelope path in
                        ' ObradiOutgoingInvoicesData joins them with a semicolon instead.
                        If privitci.Length > 0 Then
                            privitci &= vbCrLf
                        End If
                        privitci &= embeddedFile.Filename
                    End If
                Next
            End If
            _redakZapis("Privitci") = privitci

            ' The row goes into TablicaDokumenti before the database write, so it is visible even
            ' if DodajRedakRacun then fails.
            If bUrediZapis Then
                _redakZapis.EndEdit()
            Else
                _TablicaDokumenti.Rows.Add(_redakZapis)
            End If

            ' DodajRedakRacun deletes any stored row with this ElectronicID, inserts this one and
            ' writes the new database ID into the row. DatumDokumenta is filled only after that
            ' succeeds, by joining DATUM_RACUNA and VRIJEME_RACUNA with a space before CDate.
            If DodajRedakRacun(_redakZapis) Then
                If _redakZapis("DATUM_RACUNA").ToString.Length > 0 Then
                    _redakZapis("DatumDokumenta") = DajDatumDokumenta(_redakZapis("DATUM_RACUNA").ToString, _redakZapis("VRIJEME_RACUNA").ToString)
                End If
            End If
            Return _redakZapis
        End Using
    End Function

    ''' <summary>
    ''' Stores a UBL CreditNote the same way UblXmltoDataRow stores an Invoice, but reads the values
    ''' directly with XPath instead of building an object model. The row gets kind -4, and the XML
    ''' is saved unchanged as CreditNote.xml. Attachments that are empty, unnamed or not valid
    ''' base64 are skipped without a message.
    ''' </summary>
    Private Function UblCreditNoteToDataRow(ByVal xmlDocument As XmlDocument, ByVal rawXml As String, ByVal electronicIdLocal As String) As DataRow
        Dim _redakZapis As DataRow = Nothing
        Dim _redakZapisi() As DataRow = _TablicaDokumenti.Select($"ElectronicID = '{electronicIdLocal.Replace("'", "''")}'")

        Dim bUrediZapis As Boolean
        If _redakZapisi.Length = 1 Then
            _redakZapis = _redakZapisi(0)
            _redakZapis.BeginEdit()
            bUrediZapis = True
        Else
            _redakZapis = _TablicaDokumenti.NewRow()
        End If

        Dim _ns As New XmlNamespaceManager(xmlDocument.NameTable)
        _ns.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        _ns.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")

        Dim _root As XmlElement = xmlDocument.DocumentElement
        ' DajTekstXmlCvor gives an empty string for a missing node, so these variables are never
        ' Nothing and their Length can be read later.
        Dim broj As String = DajTekstXmlCvor(_root.SelectSingleNode("cbc:ID", _ns))
        Dim datum As String = DajTekstXmlCvor(_root.SelectSingleNode("cbc:IssueDate", _ns))
        Dim vrijeme As String = DajTekstXmlCvor(_root.SelectSingleNode("cbc:IssueTime", _ns))
        Dim legalMonetaryNode As XmlElement = TryCast(_root.SelectSingleNode("cac:LegalMonetaryTotal/cbc:PayableAmount", _ns), XmlElement)
        ' Decimal Nothing is 0, and a failed TryParse also leaves 0, so a missing or unreadable
        ' amount is stored as 0. NumberStyles.Number allows thousands separators here, so 1,234.50
        ' reads as 1234.50, unlike the invoice path.
        Dim iznos As Decimal = Nothing
        If legalMonetaryNode IsNot Nothing Then
            Decimal.TryParse(legalMonetaryNode.InnerText, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, iznos)
        End If

        _redakZapis("IDDokument") = -1
        ' -4 is the Ulazno odobrenje kind in TablicaVrstaDokumenta; the Delivered status and the
        ' DatumObrade timestamp follow the invoice path.
        _redakZapis("VrstaDokumenta") = -4
        _redakZapis("StatusDokumenta") = ERacunConnector.Models.InvoiceStatusMapper.Delivered
        _redakZapis("DatumObrade") = Now()
        _redakZapis("NAZIV_SENDER") = DajTekstXmlCvor(_root.SelectSingleNode("cac:AccountingSupplierParty/cac:Party/cac:PartyLegalEntity/cbc:RegistrationName", _ns))
        _redakZapis("OIB_SENDER") = DajTekstXmlCvor(_root.SelectSingleNode("cac:AccountingSupplierParty/cac:Party/cac:PartyLegalEntity/cbc:CompanyID", _ns))
        _redakZapis("MAIL_SENDER") = DajTekstXmlCvor(_root.SelectSingleNode("cac:AccountingSupplierParty/cac:Party/cac:Contact/cbc:ElectronicMail", _ns))
        _redakZapis("KolonaNaziv") = _redakZapis("NAZIV_SENDER")
        _redakZapis("KolonaOIB") = _redakZapis("OIB_SENDER")
        _redakZapis("KolonaMail") = _redakZapis("MAIL_SENDER")
        _redakZapis("NAZIV_PRIMATELJ") = DajTekstXmlCvor(_root.SelectSingleNode("cac:AccountingCustomerParty/cac:Party/cac:PartyLegalEntity/cbc:RegistrationName", _ns))
        _redakZapis("OIB_PRIMATELJ") = DajTekstXmlCvor(_root.SelectSingleNode("cac:AccountingCustomerParty/cac:Party/cac:PartyLegalEntity/cbc:CompanyID", _ns))
        _redakZapis("MAIL_PRIMATELJ") = DajTekstXmlCvor(_root.SelectSingleNode("cac:AccountingCustomerParty/cac:Party/cac:Contact/cbc:ElectronicMail", _ns))
        _redakZapis("BROJ_RACUNA") = broj
        _redakZapis("DATUM_RACUNA") = datum
        _redakZapis("VRIJEME_RACUNA") = vrijeme
        _redakZapis("Iznos") = iznos
        ' When a PayableAmount element exists, the currency comes from its currencyID attribute,
        ' and a missing attribute gives an empty string rather than the document currency. Without
        ' the element, DocumentCurrencyCode is used.
        _redakZapis("Valuta") = If(legalMonetaryNode Is Nothing, DajTekstXmlCvor(_root.SelectSingleNode("cbc:DocumentCurrencyCode", _ns)), DajString(legalMonetaryNode.GetAttribute("currencyID")))

        Dim copyIndicator As String = DajTekstXmlCvor(_root.SelectSingleNode("cbc:CopyIndicator", _ns))
        ' The copy flag counts as set for true in any letter case or for 1; any other value leaves
        ' the column as it was.
        If String.Equals(copyIndicator, "true", StringComparison.OrdinalIgnoreCase) OrElse copyIndicator = "1" Then
            _redakZapis("CopyIndicator") = 1
        End If

        ' Same fallback key as for invoices: number, sender OIB, date and time, shortened when
        ' longer than 12 characters.
        If String.IsNullOrWhiteSpace(electronicIdLocal) Then
            electronicIdLocal = CompressElectronicId(broj & _redakZapis("OIB_SENDER").ToString & datum & vrijeme)
        End If
        _redakZapis("ElectronicID") = electronicIdLocal
        Dim putanjaFolder As String = DajPutanjuDokumenta(electronicIdLocal)
        If Directory.Exists(putanjaFolder) Then
            Directory.Delete(putanjaFolder, True)
        End If
        Directory.CreateDirectory(putanjaFolder)
        ' rawXml is written exactly as received, including any declaration, unlike the Invoice
        ' path, which writes only the Invoice element.
        File.WriteAllText(Path.Combine(putanjaFolder, "CreditNote.xml"), rawXml, System.Text.Encoding.UTF8)
        _redakZapis("FILE_NAME") = "CreditNote.xml"

        Dim attachments As New List(Of String)()
        ' This XPath collects the embedded objects from every AdditionalDocumentReference, in
        ' document order.
        For Each embeddedNode As XmlElement In _root.SelectNodes("cac:AdditionalDocumentReference/cac:Attachment/cbc:EmbeddedDocumentBinaryObject", _ns)
            If String.IsNullOrWhiteSpace(embeddedNode.InnerText) Then Continue For

            Dim imeDatoteke = SanitizeFileName(embeddedNode.GetAttribute("filename"))
            ' An attachment without a usable file name is skipped, since there is no name to write
            ' it under.
            If String.IsNullOrWhiteSpace(imeDatoteke) Then Continue For

            ' A FormatException from bad base64 skips only that attachment; other errors, such as
            ' a failed write, leave the method.
            Try
                File.WriteAllBytes(Path.Combine(putanjaFolder, imeDatoteke), Convert.FromBase64String(embeddedNode.InnerText))
                attachments.Add(imeDatoteke)
            Catch ex As FormatException
            End Try
        Next
        ' Joined with CRLF, the same separator as in UblXmltoDataRow; an empty list gives an empty
        ' string.
        _redakZapis("Privitci") = String.Join(vbCrLf, attachments)

        If bUrediZapis Then
            _redakZapis.EndEdit()
        Else
            _TablicaDokumenti.Rows.Add(_redakZapis)
        End If

        ' As for invoices, DatumDokumenta is set only after the database write succeeds, and only
        ' when an issue date was found.
        If DodajRedakRacun(_redakZapis) Then
            If datum.Length > 0 Then
                _redakZapis("DatumDokumenta") = DajDatumDokumenta(datum, vrijeme)
            End If
        End If
        Return _redakZapis
    End Function

    ''' <summary>
    ''' Turns a missing node into an empty string, so callers can store and measure the result
    ''' without checking for Nothing.
    ''' </summary>
    Private Shared Function DajTekstXmlCvor(ByVal cvor As XmlNode) As String
        If cvor Is Nothing Then Return String.Empty
        Return cvor.InnerText
    End Function

    ''' <summary>
    ''' Builds one document's folder as the full path of PutDoRootDirektorija, then IN, then
    ''' electronicId, and refuses any ID that leaves that folder. Example: ab12 resolves inside IN
    ''' and is returned. A path that climbs from IN into the root's OUT folder throws. An absolute
    ''' path used as the ID replaces the whole combination in Path.Combine, so it also throws unless
    ''' it points inside IN.
    ''' </summary>
    Private Function DajPutanjuDokumenta(ByVal electronicId As String) As String
        ' GetFullPath normalises the base, and trailing separators are trimmed so that the prefix
        ' check below adds exactly one.
        Dim baza As String = Path.GetFullPath(Path.Combine(PutDoRootDirektorija, "IN")).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim putanja As String = Path.GetFullPath(Path.Combine(baza, electronicId))
        ' Requiring a separator after the base also rejects IDs that resolve to IN itself, such as
        ' a dot or an empty string, so callers' recursive deletes do not target the IN folder. The
        ' prefix check ignores letter case.
        If Not putanja.StartsWith(baza & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Neispravan ElectronicID: " & electronicId)
        End If
        Return putanja
    End Function

    ''' <summary>
    ''' Shortens long fallback keys. Whitespace or Nothing is returned as given. Otherwise the text
    ''' is trimmed and kept when it has 12 characters or fewer. Longer text is replaced by the first
    ''' 12 characters of its SHA-256 hash in uppercase hex. Different inputs can share those 12
    ''' characters, and they then map to the same folder and row.
    ''' </summary>
    Private Shared Function CompressElectronicId(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return value

        value = value.Trim()
        If value.Length <= 12 Then Return value

        Dim bytes = System.Text.Encoding.UTF8.GetBytes(value)
        Using sha = Security.Cryptography.SHA256.Create()
            ' BitConverter writes byte pairs separated by dashes; removing the dashes leaves 64
            ' hex characters for a SHA-256 hash.
            Dim hash = BitConverter.ToString(sha.ComputeHash(bytes)).Replace("-", "")
            If hash.Length < 12 Then
                hash = hash.PadRight(12, "0"c)
            End If
            Return hash.Substring(0, 12)
        End Using
    End Function
    Private _TablicaAzurirani As DataTable
    Private _DatumOd As Date
    Private _DatumDo As Date
    Private _TablicaDokumenti As DataTable
    Private _FilterPrimatelj As String = String.Empty
    Private _FilterOIB As String = String.Empty
    Private _FilterMail As String = String.Empty
    Private _FilterElectronicID As String = String.Empty
    Private _FilterStatusDokumenta As Integer = -1
    Private _TablicaStatusDokumenta As DataTable
    Private _TablicaEANKolona As DataTable
    Private _TablicaQuantityCode As DataTable
    Private _TablicaVrstaDokumenta As DataTable
    Private _TablicaVrstaPregled As DataTable
    Private _VrstaPregled As Integer = -1
    Private _PreuzeoDokumente As Boolean
    Private _UkupnoPreuzetoDokumenata As Integer
    Private _DatumZadnjePreuzimanje As Date?
    Private _PreuzimanjeOd As Date
    Private _PutDoRootDirektorija As String
    Private _Popunjavam As Boolean
    ''' <summary>
    ''' AttachedDocument node of the envelope last handled by ObradiOutgoingInvoicesData; the field
    ''' keeps it after that call returns.
    ''' </summary>
    Private xmlNodeAtt As XmlNode
    ''' <summary>
    ''' Exposes the table that InicijalizirajTablice builds with the VrstaDokument, IDDokument and
    ''' StatusDokument columns; the setter notifies PropertyChanged like the others.
    ''' </summary>
    Public Property TablicaAzurirani As DataTable
        Get
            Return _TablicaAzurirani
        End Get
        Set(value As DataTable)
            _TablicaAzurirani = value
            NotifyPropertyChanged("TablicaAzurirani")
        End Set
    End Property

    ''' <summary>
    ''' Processes an envelope document whose root is ArrayOfInvoices, handing each child to the
    ''' matching handler by element name and ignoring other names. The root must exist: a missing
    ''' root gives Nothing and the loop throws. An exception from a handler, such as the missing-ID
    ''' error in ObradiOutgoingInvoicesData, stops the loop and reaches the caller.
    ''' </summary>
    Public Sub ObradiPreuzimanjeDokumenata(ByVal xmlDokument As XmlDocument)
        _UkupnoPreuzetoDokumenata = 0
        Dim tag_invoices As XmlNode = xmlDokument.Item("ArrayOfInvoices")
        For i = 0 To tag_invoices.ChildNodes.Count - 1
            Select Case tag_invoices.ChildNodes.Item(i).Name
                Case "OutgoingDocumentsData"
                    ObradiOutgoingDocumentsData(tag_invoices.ChildNodes.Item(i))
                Case "OutgoingInvoicesData"
                    ObradiOutgoingInvoicesData(tag_invoices.ChildNodes.Item(i))
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Stores one OutgoingDocumentsData entry, a GeneralDocument or ResponseDocument, as a received
    ''' row with its attachment file. Inside the Try, a missing element anywhere in the long lookup
    ''' chains throws, and the empty Catch skips the document without a message. It returns False
    ''' for a duplicate and gives the default False otherwise.
    ''' </summary>
    Public Function ObradiOutgoingDocumentsData(ByVal xmlNode As XmlNode) As Boolean
        ' Checked before the Try, so an entry without Receipt/ElectronicID throws to the caller
        ' instead of being skipped.
        If ImaElectronicId(xmlNode("Receipt")("ElectronicID").InnerText) Then
            Return False
        End If
        Try
            Dim _redakZapis As DataRow = _TablicaDokumenti.NewRow

            Dim nazivDokumenta = "GeneralDocument"
            ' The kind is chosen by a substring test on the inner XML. When neither name occurs, a
            ' message is shown and ResponseDocument is still used; because that element is
            ' missing, the lookups below then throw into the empty Catch.
            If Not xmlNode.InnerXml.Contains(nazivDokumenta) Then
                nazivDokumenta = "ResponseDocument"
                If Not xmlNode.InnerXml.Contains(nazivDokumenta) Then MsgBox("Nova vrsta")
            End If
            _redakZapis("IDDokument") = -1
            _redakZapis("VrstaDokumenta") = -2
            _redakZapis("StatusDokumenta") = ERacunConnector.Models.InvoiceStatusMapper.Delivered
            _redakZapis("DatumObrade") = Now()
            _redakZapis("ElectronicID") = xmlNode("Receipt")("ElectronicID").InnerText
            ' The names are read by position, FirstChild twice below the document element, and
            ' then by qualified names with the cac and cbc prefixes, so the source must use
            ' exactly those prefixes.
            _redakZapis("NAZIV_SENDER") = xmlNode(nazivDokumenta).FirstChild.FirstChild("cac:SenderParty")("cac:PartyLegalEntity")("cbc:RegistrationName").InnerText
            ' The OIB and both mail addresses come from the Header, not from the document body.
            _redakZapis("OIB_SENDER") = xmlNode("Header")("Sender")("cbc:CompanyID").InnerText
            _redakZapis("MAIL_SENDER") = xmlNode("Header")("Sender")("cbc:ElectronicMail").InnerText

            _redakZapis("NAZIV_PRIMATELJ") = xmlNode(nazivDokumenta).FirstChild.FirstChild("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:RegistrationName").InnerText
            _redakZapis("OIB_PRIMATELJ") = xmlNode(nazivDokumenta).FirstChild.FirstChild("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:CompanyID").InnerText
            _redakZapis("MAIL_PRIMATELJ") = xmlNode("Header")("Recipient")("cbc:ElectronicMail").InnerText

            _redakZapis("BROJ_RACUNA") = xmlNode("Header")("DocumentWorkflow")("DocumentID").InnerText
            _redakZapis("DATUM_RACUNA") = xmlNode(nazivDokumenta).FirstChild.FirstChild("cbc:IssueDate").InnerText
            _redakZapis("VRIJEME_RACUNA") = xmlNode(nazivDokumenta).FirstChild.FirstChild("cbc:IssueTime").InnerText

            Dim putanjaFolder As String = DajPutanjuDokumenta(_redakZapis("ElectronicID").ToString)
            If Directory.Exists(putanjaFolder) Then
                Directory.Delete(putanjaFolder, True)
        End If
            Directory.CreateDirectory(putanjaFolder)
            ' FILE_NAME briefly holds the full target path so NapraviDatoteku can write to it. The
            ' characters slash, backslash, colon, double quote, pipe, question mark and asterisk
            ' in the attachment name become underscores, so x/y:z.pdf becomes x_y_z.pdf.
            _redakZapis("FILE_NAME") = putanjaFolder & "/" & xmlNode(nazivDokumenta).FirstChild.FirstChild("cac:Attachment").FirstChild.Attributes.GetNamedItem("filename").InnerText.Replace("/", "_").Replace("\", "_").Replace(":", "_").Replace("""", "_").Replace("|", "_").Replace("?", "_").Replace("*", "_")
            ' Nothing is stored when the file cannot be written; NapraviDatoteku has already shown
            ' the error.
            If NapraviDatoteku(xmlNode(nazivDokumenta).FirstChild.FirstChild("cac:Attachment").FirstChild.InnerText, _redakZapis("FILE_NAME").ToString) = True Then
                ' After writing, only the file name is kept, as in the other download paths.
                _redakZapis("FILE_NAME") = Path.GetFileName(_redakZapis("FILE_NAME").ToString)

                ' The database row is written before the row joins TablicaDokumenti, so a failed
                ' insert leaves memory unchanged, and the count rises only for stored documents.
                If DodajRedakRacun(_redakZapis) = True Then
                    If _redakZapis("DATUM_RACUNA").ToString.Length > 0 Then
                        _redakZapis("DatumDokumenta") = DajDatumDokumenta(_redakZapis("DATUM_RACUNA").ToString, _redakZapis("VRIJEME_RACUNA").ToString)
                    End If
                    _TablicaDokumenti.Rows.Add(_redakZapis)
                    _UkupnoPreuzetoDokumenata += 1
                End If
            End If

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Joins the date and time with a space and converts them with CDate, which follows the current
    ''' culture. An empty date, or text that does not convert, gives Nothing: the function either
    ''' ends without a value or the Catch swallows the error.
    ''' </summary>
    Private Function DajDatumDokumenta(ByVal strDatum As String, ByVal strVrijeme As String) As Date?
        Try
            If strDatum.Length > 0 Then
                If strVrijeme.Length > 0 Then
                    Return CDate(strDatum & " " & strVrijeme)
                Else
                    Return CDate(strDatum)
                End If
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Turns any value into text without failing. Nothing gives an empty string, DBNull gives an
    ''' empty string through its ToString, and an exception from ToString is swallowed and also
    ''' gives an empty string.
    ''' </summary>
    Private Function DajString(ByVal objekt As Object) As String
        Dim _pomString As String = String.Empty
        Try
            If Not objekt Is Nothing Then
                _pomString = objekt.ToString
            End If
        Catch ex As Exception

        End Try
        Return _pomString
    End Function

    ''' <summary>
    ''' Decodes base64 and writes the bytes to m_filename; FileMode.Create truncates any existing
    ''' file. It returns True after the stream is closed. It returns False after showing the error,
    ''' for instance for invalid base64 or a missing folder.
    ''' </summary>
    Private Function NapraviDatoteku(ByVal m_base64 As String, ByVal m_filename As String) As Boolean
        Using DijagnostikaERacuna.Pocni("ERacuni.NapraviDatoteku", DijagnostikaERacuna.Putanja(m_filename))
            Try
                Dim bytes() As Byte = Convert.FromBase64String(m_base64)
                Dim fs = DijagnostikaERacuna.Izmjeri(Of IO.FileStream)("Preuzimanje.fs.Open", Function() New IO.FileStream(m_filename, IO.FileMode.Create), DijagnostikaERacuna.Putanja(m_filename))
                DijagnostikaERacuna.Izvrsi("Preuzimanje.fs.Write", Sub() fs.Write(bytes, 0, bytes.Length), "bytes=" & bytes.Length.ToString)
                DijagnostikaERacuna.Izvrsi("Preuzimanje.fs.Close", Sub() fs.Close(), "")
                Return True
            Catch ex As Exception
                DijagnostikaERacuna.Greska(ex)
                MsgBox(ex.Message)
                Return False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Finds the supplier partner of an incoming invoice or creates one. xmlNode must be the Root
    ''' element of the wrapper that DodajUlazniRacun builds, because the Daj* helpers navigate from
    ''' OutgoingInvoice/InvoiceEnvelope/Invoice. The OIB is tried first, then the exact name. A new
    ''' partner is added only when both lookups fail and a name exists. The result is the partner
    ''' ID, or -1 when there is no name.
    ''' </summary>
    Private Function DodajUlazniRacunDodajPartnera(ByVal xmlNode As XmlNode) As Integer
        Dim _idPartner As Integer = -1
        Dim OIBPosiljatelja As String = DajOIBPosiljatelj(xmlNode, Nothing)
        Dim NazivPosiljatelja As String = DajNazivPosiljatelj(xmlNode, Nothing)
        If Not String.IsNullOrEmpty(OIBPosiljatelja) Then
            ' DajParametarPartneri returns the ID as text. A value that is not an integer counts
            ' as not found, and the next lookup is tried.
            Dim idPartner = kGlavna.DajParametarPartneri("OIB", OIBPosiljatelja, "ID")
            If Not idPartner Is Nothing Then
                If Integer.TryParse(idPartner, _idPartner) Then
                    Return _idPartner
                Else
                    _idPartner = -1
                End If
            End If
        End If
        ' Each later step runs only while no partner has been found; a successful lookup has
        ' already returned.
        If _idPartner = -1 Then
            If Not String.IsNullOrEmpty(NazivPosiljatelja) Then
                Dim idPartner = kGlavna.DajParametarPartneri("Naziv", NazivPosiljatelja, "ID")
                If Not idPartner Is Nothing Then
                    If Integer.TryParse(idPartner, _idPartner) Then
                        Return _idPartner
                    Else
                        _idPartner = -1
                    End If
                End If
            End If
        End If
        If _idPartner = -1 Then
            Dim MailPosiljatelj As String = DajMailPosiljatelj(xmlNode)
            Dim KontaktPosiljatelja As String = DajKontaktPosiljatelj(xmlNode)

            Dim StrPosta As String
            Dim StrMjesto As String
            ' DajAdresaPosiljatelj sets the post code and place through ByRef. When the street
            ' element is missing it throws internally, and its Catch leaves both unassigned; that
            ' is why they are turned into empty strings below.
            Dim StrAdresa As String = DajAdresaPosiljatelj(xmlNode, StrPosta, StrMjesto)
            Dim StrIBAN As String = DajIBANPosiljatelj(xmlNode)

            If NazivPosiljatelja.Length > 0 Then
                ' ZapocniObraduPartnera and ZavrsiObraduPartnera bracket the insert, and the
                ' Finally makes sure the closing call runs even if adding the row throws.
                kGlavna.ZapocniObraduPartnera(False)

                Try
                    ' Using empty strings instead of Nothing keeps every text column of the new
                    ' partner non-null.
                    If String.IsNullOrEmpty(MailPosiljatelj) Then MailPosiljatelj = String.Empty
                    If String.IsNullOrEmpty(StrAdresa) Then StrAdresa = String.Empty
                    If String.IsNullOrEmpty(StrMjesto) Then StrMjesto = String.Empty
                    If String.IsNullOrEmpty(StrPosta) Then StrPosta = String.Empty
                    If String.IsNullOrEmpty(KontaktPosiljatelja) Then KontaktPosiljatelja = String.Empty
                    If String.IsNullOrEmpty(StrIBAN) Then StrIBAN = String.Empty
                    kGlavna.Popunjavam = False
                    Dim redakPartner As DataRow = kGlavna.TablaPartneri.NewRow
                    redakPartner("Naziv") = NazivPosiljatelja
                    redakPartner("Adresa") = StrAdresa
                    redakPartner("Mjesto") = StrMjesto
                    redakPartner("Posta") = StrPosta
                    redakPartner("Kontakt") = KontaktPosiljatelja
                    redakPartner("OIB") = OIBPosiljatelja
                    redakPartner("IBAN") = StrIBAN
                    redakPartner("Mail") = MailPosiljatelj
                    redakPartner("EracunMail") = MailPosiljatelj
                    redakPartner("GDRP") = 0
                    redakPartner("Aktivan") = 1
                    redakPartner("IsCompany") = 1
                    ' The ID is read right after Rows.Add, so the ID column must already hold a
                    ' value by then; DBNull would make CInt throw.
                    kGlavna.TablaPartneri.Rows.Add(redakPartner)

                    If KontaktPosiljatelja.Length > 0 Then
                        Dim _KlasaKontakti As New KlasaKontakti
                        _KlasaKontakti.IDPartner = CInt(redakPartner("ID"))
                        _KlasaKontakti.TablicaKontakti.Rows.Add(Nothing, KontaktPosiljatelja, MailPosiljatelj, String.Empty)
                    End If
                    _idPartner = CInt(redakPartner("ID"))
                Finally
                    kGlavna.ZavrsiObraduPartnera(False)
                End Try
            End If
        End If
        Return _idPartner
    End Function

    ''' <summary>
    ''' Fills one article row of a NovaUFaktura from an InvoiceLine element. Elements are found with
    ''' the XmlNode indexer, which matches qualified names, so the invoice must use the cac and cbc
    ''' prefixes literally. cac:Item, cbc:InvoicedQuantity, cbc:LineExtensionAmount and cbc:ID must
    ''' exist on the line, because they are dereferenced without a null check. The function always
    ''' returns True.
    ''' </summary>
    Private Function PopuniRedakUlazniRacun(ByVal xmlLineNode As XmlNode, ByVal redakArtikal As DataRow) As Boolean
        Dim _eanArtikla As String = String.Empty
        Dim _idArtikla As Integer

        ' The article code comes from AdditionalItemIdentification when it has non-blank text,
        ' else from SellersItemIdentification. A missing element makes the ?. chain give Nothing,
        ' which the If treats as false.
        If xmlLineNode("cac:Item")("cac:AdditionalItemIdentification")?("cbc:ID")?.InnerText.Trim.Length > 0 Then
            _eanArtikla = xmlLineNode("cac:Item")("cac:AdditionalItemIdentification")("cbc:ID").InnerText.Trim()
        ElseIf xmlLineNode("cac:Item")("cac:SellersItemIdentification")?("cbc:ID")?.InnerText.Trim.Length > 0 Then
            _eanArtikla = xmlLineNode("cac:Item")("cac:SellersItemIdentification")("cbc:ID").InnerText.Trim()
        End If
        If _eanArtikla.Length > 0 Then
            redakArtikal("Sifra") = _eanArtikla
            ' The code is matched against Sifra in the article list. With exactly one match, the
            ' article's ID, measure, group, tax, warehouse and prices are copied. Otherwise
            ' ID_Artikla is set to 0, the default of _idArtikla, and the other article columns
            ' stay empty.
            Dim redoviArtikla = kGlavna.SifrarnikArtikli.Select("Sifra ='" & _eanArtikla.Replace("'", "''") & "'")
            If redoviArtikla.Length = 1 Then
                _idArtikla = CInt(redoviArtikla(0)("ID"))
                redakArtikal("ID_Artikla") = _idArtikla
                redakArtikal("Mjera") = redoviArtikla(0)("IDMjera")
                redakArtikal("Grupa") = redoviArtikla(0)("IDGrupa")
                redakArtikal("TBP") = redoviArtikla(0)("IDPorez")
                redakArtikal("IDSkladiste") = redoviArtikla(0)("IDSkladiste")
                redakArtikal("Cijena") = redoviArtikla(0)("Cijena")
                redakArtikal("MaloprodajnaCijena") = redoviArtikla(0)("MaloprodajnaCijena")
            Else
                redakArtikal("ID_Artikla") = _idArtikla
            End If
        End If

        redakArtikal("Naziv") = xmlLineNode("cac:Item")("cbc:Name")?.InnerText
        redakArtikal("Dodatno") = xmlLineNode("cac:Item")("cbc:Description")?.InnerText
        Dim _kolicina As Decimal

        ' The quantity is parsed with the invariant culture. When parsing fails, _kolicina stays 0
        ' and the Kolicina column is left unset.
        If Decimal.TryParse(xmlLineNode("cbc:InvoicedQuantity").InnerText, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, _kolicina) Then
            redakArtikal("Kolicina") = _kolicina
        End If
        Dim _jedMjere As String
        ' When the article gave no measure, the unitCode attribute is matched to XMLOznaka in
        ' kGlavna's measures. The attribute must then be present, since its Length is read
        ' directly. When several measures share the code, the first one is used.
        If redakArtikal("Mjera").ToString.Length = 0 Then
            _jedMjere = xmlLineNode("cbc:InvoicedQuantity").Attributes("unitCode")?.InnerText
            If _jedMjere.Length > 0 Then
                Dim redoviMjera = kGlavna.TablaMjere.Select("XMLOznaka = '" & _jedMjere & "'")
                If redoviMjera.Length > 0 Then
                    redakArtikal("Mjera") = redoviMjera(0)("ID")
                End If
            End If
        End If

        ' _rabat holds the allowance amount for the price sums below and stays 0 when the line has
        ' no AllowanceCharge.
        Dim _rabat As Decimal = 0
        Dim _Osnovica_ As Decimal
        Dim _rabat_posto As Decimal
        Dim _porez As Decimal
        Dim _ukupno As Decimal
        redakArtikal("Rabat") = 0
        redakArtikal("RabatPosto") = 0
        redakArtikal("RabatUkupno") = 0
        redakArtikal("Ovisni") = 0
        ' LineExtensionAmount is the net line amount used as the purchase base; whether it parsed
        ' decides if Iznos is written.
        Dim iznosBezPorezaProcitan As Boolean = Decimal.TryParse(xmlLineNode("cbc:LineExtensionAmount").InnerText, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, _Osnovica_)

        If Not xmlLineNode("cac:AllowanceCharge") Is Nothing Then
            Dim allowanceCharge As XmlElement = xmlLineNode("cac:AllowanceCharge")
            Dim _rabatBaseAmount As Decimal
            Dim _rabatAmount As Decimal

            ' MultiplierFactorNumeric goes to SkontoPosto and Amount goes to Skonto. This block
            ' does not read ChargeIndicator.
            If Decimal.TryParse(allowanceCharge("cbc:MultiplierFactorNumeric")?.InnerText, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, _rabat_posto) Then
                redakArtikal("SkontoPosto") = _rabat_posto
            End If
            If Decimal.TryParse(allowanceCharge("cbc:Amount")?.InnerText, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, _rabat) Then
                redakArtikal("Skonto") = _rabat
            End If


            ' The base amount and the allowance amount are read again for the check below; missing
            ' values give 0.
            Decimal.TryParse(allowanceCharge("cbc:BaseAmount")?.InnerText, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, _rabatBaseAmount)
            Decimal.TryParse(allowanceCharge("cbc:Amount")?.InnerText, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, _rabatAmount)

            'LineExtensionAmount (BEZ RABATA)
            If iznosBezPorezaProcitan = True Then
                ' When LineExtensionAmount equals BaseAmount, it is taken as the amount before the
                ' allowance and reduced by it. Example: LineExtensionAmount 100, BaseAmount 100
                ' and Amount 10 give a base of 90. With LineExtensionAmount already 90 and
                ' BaseAmount 100, the 90 is kept as it is.
                If _rabatBaseAmount > 0 Then
                    If _rabatBaseAmount = _Osnovica_ Then
                        _Osnovica_ = _rabatBaseAmount - _rabatAmount
                    End If
                End If
            End If
        Else
            redakArtikal("Skonto") = 0
            redakArtikal("SkontoPosto") = 0
    End If

        If iznosBezPorezaProcitan Then
            redakArtikal("Iznos") = _Osnovica_
        End If
        ' Adding the allowance back gives the amount before discount; in the example, 90 + 10
        ' gives an IznosSkonto of 100.00.
        redakArtikal("IznosSkonto") = Math.Round(_Osnovica_ + _rabat, 2, MidpointRounding.AwayFromZero)

        If _Osnovica_ <> 0 Then
            ' Kupovna is the unit purchase price before discount, and nabCijena is the net unit
            ' price after it. With base 90, allowance 10 and quantity 4, Kupovna is 25.00 and
            ' nabCijena is 22.5. A non-zero base with a quantity of 0, including a quantity that
            ' failed to parse, makes the Decimal division throw.
            redakArtikal("Kupovna") = Math.Round((_Osnovica_ + _rabat) / _kolicina, 2, MidpointRounding.AwayFromZero)
            redakArtikal("nabCijena") = _Osnovica_ / _kolicina
        Else
            redakArtikal("Kupovna") = 0
            redakArtikal("nabCijena") = 0
        End If
        redakArtikal("KupovnaUkupno") = Math.Round(_Osnovica_ + _rabat, 2, MidpointRounding.AwayFromZero)
        Dim xmlTaxCategory As System.Xml.XmlNode
        ' The line's ClassifiedTaxCategory is preferred. Otherwise the first TaxCategory of the
        ' line's first TaxSubtotal is used, which needs a line-level TaxTotal with a TaxSubtotal,
        ' or the chain throws.
        If xmlLineNode("cac:Item")("cac:ClassifiedTaxCategory") IsNot Nothing Then
            xmlTaxCategory = xmlLineNode("cac:Item")("cac:ClassifiedTaxCategory")
        Else
            xmlTaxCategory = xmlLineNode("cac:TaxTotal")("cac:TaxSubtotal")("cac:TaxCategory")
        End If
        If Not xmlTaxCategory Is Nothing Then
            Dim _porezStopa As Decimal = 0
            Dim xmlTaxPercent As System.Xml.XmlNode = xmlTaxCategory("cbc:Percent")
            If Not xmlTaxPercent Is Nothing Then
                ' A parsed Percent is stored as PorezStopaNabava and becomes the rate used to look
                ' up the tax row and to compute the tax.
                If Decimal.TryParse(xmlTaxPercent.InnerText, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, _rabat_posto) Then
                    redakArtikal("PorezStopaNabava") = _rabat_posto
                End If
                _porezStopa = _rabat_posto
            End If
            ' Tax rows are matched on XMLOznaka and StopaUkupno. The rate is formatted with the
            ' invariant culture, so 13.5 is written with a dot and never with a comma that the
            ' filter expression could not read.
            Dim redoviPoreza = kGlavna.TablaPorezi.Select("XMLOznaka = '" & xmlTaxCategory("cbc:ID").InnerText & "' AND StopaUkupno = " & _porezStopa.ToString(Globalization.CultureInfo.InvariantCulture.NumberFormat))
            ' Exactly one match is used. With no match, or with several, a new tax row is created.
            ' Its name is cbc:Name, or PDV followed by the rate with two decimals in the current
            ' culture's format. Any error while adding it is swallowed, and TBPNabava then stays
            ' unset.
            If redoviPoreza.Length = 1 Then
                redakArtikal("TBPNabava") = redoviPoreza(0)("ID")
        Else
                kGlavna.Popunjavam = False
                Dim nazivPoreza As String = xmlTaxCategory("cbc:Name")?.InnerText
                If nazivPoreza Is Nothing Then nazivPoreza = "PDV " & Format(_porezStopa, "N2")
                Try
                    Dim _redakPorez As DataRow = kGlavna.TablaPorezi.NewRow
                    _redakPorez("Naziv") = nazivPoreza
                    _redakPorez("Stopa") = _porezStopa
                    _redakPorez("XMLOznaka") = xmlTaxCategory("cbc:ID").InnerText

                    kGlavna.TablaPorezi.Rows.Add(_redakPorez)
                    redakArtikal("TBPNabava") = _redakPorez("ID")
                Catch ex As Exception
                End Try
            End If
            ' Tax is the base times the rate over 100, rounded half away from zero. Example: a
            ' base of 90 at 25 percent gives 22.50 and an UkupnoNabava of 112.50.
            If _porezStopa > 0 AndAlso _Osnovica_ <> 0 Then
                _porez = Math.Round((_Osnovica_ * _porezStopa) / 100, 2, MidpointRounding.AwayFromZero)
            Else
                _porez = 0
            End If
        End If
        redakArtikal("PorezNabava") = _porez
        ' Math.Round with two arguments rounds half to even, unlike the other sums here, so 0.125
        ' becomes 0.12 where AwayFromZero would give 0.13.
        _ukupno = Math.Round(_Osnovica_ + _porez, 2)
        redakArtikal("UkupnoNabava") = _ukupno

        ' Ukupno is the local selling total, computed from the matched article's Cijena rather
        ' than from the invoice. It stays unset when no article matched.
        If redakArtikal("Cijena").ToString.Length > 0 Then
            redakArtikal("Ukupno") = Math.Round(CDec(redakArtikal("Cijena")) * _kolicina, 2, MidpointRounding.AwayFromZero)
        End If

        ' The line's classification code is stored as KPD2025 when present.
        If Not xmlLineNode("cac:Item")("cac:CommodityClassification")?("cbc:ItemClassificationCode") Is Nothing Then
            redakArtikal("KPD2025") = xmlLineNode("cac:Item")("cac:CommodityClassification")("cbc:ItemClassificationCode").InnerText
        End If

        ' rbr follows the line's cbc:ID when it is numeric. Otherwise it is one more than the rows
        ' already in the article table. The current row has not been added yet, so with three rows
        ' already added it gets 4.
        If IsNumeric(xmlLineNode("cbc:ID").InnerText) Then
            redakArtikal("rbr") = CInt(xmlLineNode("cbc:ID").InnerText)
        Else
            redakArtikal("rbr") = redakArtikal.Table.Rows.Count + 1
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds a NovaUFaktura, an incoming invoice with article rows and extra costs, from UBL
    ''' Invoice XML. The Invoice element is found and copied into a wrapper for the Daj* helpers.
    ''' Its supplier is found or created as a partner. Then the header values, lines and
    ''' document-level allowances or charges are read. IssueDate must be present and readable by
    ''' CDate, or building the object throws. The object is returned after its totals are
    ''' calculated; nothing is written to the ERacuni table here.
    ''' </summary>
    Public Function DodajUlazniRacun(ByVal xmlNode As XmlNode, ByVal inElectronicId As String) As Baza.NovaUFaktura

        Dim invoiceElement As XmlElement = TryCast(xmlNode, XmlElement)
        ' A node that is not itself an element named Invoice, in any letter case, is searched for
        ' a descendant Invoice in the UBL namespace; if none is found, the method throws.
        If invoiceElement Is Nothing OrElse Not String.Equals(invoiceElement.LocalName, "Invoice", StringComparison.OrdinalIgnoreCase) Then
            invoiceElement = TryCast(xmlNode.SelectSingleNode("//*[local-name()='Invoice' and namespace-uri()='urn:oasis:names:specification:ubl:schema:xsd:Invoice-2']"), XmlElement)
        End If
        If invoiceElement Is Nothing Then Throw New Exception("DodajUlazniRacun: XML ne sadrži UBL Invoice čvor.")

        Dim _nsmgr As New XmlNamespaceManager(invoiceElement.OwnerDocument.NameTable)
        _nsmgr.AddNamespace(String.Empty, "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")
        _nsmgr.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        _nsmgr.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        _nsmgr.AddNamespace("cct", "urn:un:unece:uncefact:data:specification:CoreComponentTypeSchemaModule:2")
        _nsmgr.AddNamespace("ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
        _nsmgr.AddNamespace("hrextac", "urn:mfin.gov.hr:schema:xsd:HRExtensionAggregateComponents-1")

        Dim electronicId As String = inElectronicId
        Dim xmlOmotnica As New XmlDocument
        xmlOmotnica.LoadXml("<Root>" &
                      "  <OutgoingInvoice>" &
                      "    <InvoiceEnvelope>" &
                      "      <Invoice></Invoice>" &
                      "    </InvoiceEnvelope>" &
                      "  </OutgoingInvoice>" &
                      "</Root>")

        ' The copied Invoice is placed at Root/OutgoingInvoice/InvoiceEnvelope/Invoice because
        ' every Daj* helper navigates from that path. This is why they are handed
        ' xmlOmotnica.DocumentElement and not invoiceElement.
        Dim prazanInvoice As XmlElement = xmlOmotnica.SelectSingleNode("/Root/OutgoingInvoice/InvoiceEnvelope/Invoice")
        ' ImportNode makes a deep copy owned by the wrapper document. The original invoiceElement
        ' is not moved or changed, and the queries further down still run on it.
        Dim newInvoice = xmlOmotnica.ImportNode(invoiceElement, True)
        prazanInvoice.ParentNode.ReplaceChild(newInvoice, prazanInvoice)

        Dim idPartner As Integer = DodajUlazniRacunDodajPartnera(xmlOmotnica.DocumentElement)
        ' Without a given ID, the sender OIB and the invoice number are joined without hashing, so
        ' OIB 123 and number R-7 give 123R-7. This key differs from the shortened keys that
        ' CompressElectronicId makes.
        If String.IsNullOrEmpty(electronicId) Then
            electronicId = DajOIBPosiljatelj(xmlOmotnica.DocumentElement, Nothing) & DajBrojRacuna(xmlOmotnica.DocumentElement, Nothing)
        End If
        Dim eDatum As String = String.Empty
        Dim eVrijeme As String = String.Empty
        Dim eDatumDoospejca As String = String.Empty

        invoiceElement.SelectSingleNode("cbc:PaymentMeansCode/..", _nsmgr)
        Dim eIssueDateNode As XmlNode = invoiceElement.SelectSingleNode("cbc:IssueDate", _nsmgr)
        Dim eIssueTimeNode As XmlNode = invoiceElement.SelectSingleNode("cbc:IssueTime", _nsmgr)
        Dim eDueDateNode As XmlNode = invoiceElement.SelectSingleNode("cbc:DueDate", _nsmgr)
        If Not eIssueDateNode Is Nothing Then eDatum = eIssueDateNode.InnerText
        If Not eIssueTimeNode Is Nothing Then eVrijeme = eIssueTimeNode.InnerText
        If Not eDueDateNode Is Nothing Then eDatumDoospejca = eDueDateNode.InnerText

        Dim eModel As String = String.Empty
        Dim ePoziv As String = String.Empty
        Dim _xml_paymentMeans As System.Xml.XmlElement = TryCast(invoiceElement.SelectSingleNode("cac:PaymentMeans", _nsmgr), XmlElement)
        If Not _xml_paymentMeans Is Nothing Then
            Dim pomPaymentID = _xml_paymentMeans.SelectSingleNode("cbc:PaymentID", _nsmgr)
            Dim pomInstructionID = _xml_paymentMeans.SelectSingleNode("cbc:InstructionID", _nsmgr)
            If Not pomPaymentID Is Nothing Then eModel = pomPaymentID.InnerText
            If Not pomInstructionID Is Nothing Then ePoziv = pomInstructionID.InnerText
            ' When there is no InstructionID but PaymentID is longer than four characters, the
            ' first four characters are taken as the model and the rest as the reference. Example:
            ' PaymentID HR01 123-456 gives reference 123-456 and model HR01 with a trailing space,
            ' because Replace removes only the reference text.
            If ePoziv.Length = 0 AndAlso eModel.Length > 4 Then
                ePoziv = eModel.Substring(4).Trim()
                If Not String.IsNullOrEmpty(ePoziv) Then
                    eModel = eModel.Replace(ePoziv, String.Empty)
            End If
        End If
        End If

        ' The supplier's own invoice number comes from cbc:ID, or from the wrapper through
        ' DajBrojRacuna when that element is missing.
        Dim SupplierInvoiceID As String = String.Empty
        Dim SupplierInvoiceIDNode As XmlNode = invoiceElement.SelectSingleNode("cbc:ID", _nsmgr)
        If Not SupplierInvoiceIDNode Is Nothing Then
            SupplierInvoiceID = SupplierInvoiceIDNode.InnerText
        Else
            SupplierInvoiceID = DajBrojRacuna(xmlOmotnica.DocumentElement, Nothing)
        End If

        ' The date and time are joined and trimmed, so a missing time leaves only the date for
        ' CDate. The model and reference fall back to the wrapper copy of PaymentID and
        ' InstructionID when the values read above are empty. Mjenjam is True while rows are added
        ' and is set to False before the totals are calculated.
        Dim _klasaUfaktura As New NovaUFaktura With
            {
            .Datum = CDate((eDatum & " " & eVrijeme).Trim),
            .Model = If(String.IsNullOrEmpty(eModel), DajModelPlacanja(xmlOmotnica.DocumentElement), eModel),
            .PozivNaBroj = If(String.IsNullOrEmpty(ePoziv), DajPozivNaBroj(xmlOmotnica.DocumentElement), ePoziv),
            .PartnerID = idPartner,
            .BrojDobavljaca = SupplierInvoiceID,
            .ElectronicID = electronicId,
            .Mjenjam = True
            }

        Dim nodeList As XmlNodeList
        ' AutoIncrement is turned off on rbr, so the numbers that PopuniRedakUlazniRacun takes
        ' from each line's cbc:ID are kept.
        _klasaUfaktura.TablaArtikli.Columns("rbr").AutoIncrement = False

        nodeList = invoiceElement.SelectNodes("cac:InvoiceLine", _nsmgr)
        If Not nodeList Is Nothing Then

            For Each childNode As XmlNode In nodeList
                Dim redakArtikal As DataRow = _klasaUfaktura.TablaArtikli.NewRow
                ' PopuniRedakUlazniRacun always returns True, so every InvoiceLine becomes a row;
                ' an exception inside it stops the whole method.
                If PopuniRedakUlazniRacun(childNode, redakArtikal) = True Then
                    _klasaUfaktura.TablaArtikli.Rows.Add(redakArtikal)
                End If
            Next
        End If

        ' Only AllowanceCharge elements directly under Invoice are read here; line-level ones were
        ' handled in PopuniRedakUlazniRacun. Each becomes a DodatniTroskovi row, numbered from 1.
        Dim xmlNodeDodatniTroskovi As XmlNodeList = invoiceElement.SelectNodes("cac:AllowanceCharge", _nsmgr)
        If Not xmlNodeDodatniTroskovi Is Nothing Then
            Dim _rbr As Integer = 1
            For Each childNodeDodatniTroskovi As XmlNode In xmlNodeDodatniTroskovi

                Dim _vrsta As Boolean = False
                Dim _iznos As Decimal = 0
                Dim _osnovica As Decimal = 0
                Dim _postotak As Decimal = 0
                Dim _pdvStopa As Decimal = 0
                Dim _pdvIznos As Decimal = 0

                ' ChargeIndicator true, in any letter case, makes Vrsta 1; false, a missing
                ' element or any other text gives 0.
                Boolean.TryParse(childNodeDodatniTroskovi.SelectSingleNode("cbc:ChargeIndicator", _nsmgr)?.InnerText, _vrsta)
                ' NumberStyles.Any with the invariant culture also accepts thousands separators
                ' and currency symbols, unlike the line parsing. Missing values stay 0.
                Decimal.TryParse(childNodeDodatniTroskovi.SelectSingleNode("cbc:Amount", _nsmgr)?.InnerText, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, _iznos)
                Decimal.TryParse(childNodeDodatniTroskovi.SelectSingleNode("cbc:BaseAmount", _nsmgr)?.InnerText, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, _osnovica)
                Decimal.TryParse(childNodeDodatniTroskovi.SelectSingleNode("cbc:MultiplierFactorNumeric", _nsmgr)?.InnerText, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, _postotak)
                Decimal.TryParse(childNodeDodatniTroskovi.SelectSingleNode("cac:TaxCategory/cbc:Percent", _nsmgr)?.InnerText, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, _pdvStopa)
                ' The extra cost's VAT is its amount times the rate over 100, rounded half away
                ' from zero: 50 at 13 percent gives 6.50.
                _pdvIznos = System.Math.Round((_iznos * _pdvStopa) / 100, 2, MidpointRounding.AwayFromZero)
                Dim _idPorez As Integer = -1

                Dim _porezSifra As String = If(childNodeDodatniTroskovi.SelectSingleNode("cac:TaxCategory/cbc:ID", _nsmgr)?.InnerText, String.Empty)

                ' IDPorez is set only when exactly one tax row has this code and rate; otherwise
                ' it stays -1. Unlike PopuniRedakUlazniRacun, this loop creates no tax row.
                Dim _pomNadjiPorez = kGlavna.TablaPorezi.Select("XMLOznaka = '" & _porezSifra.Replace("'", "''") & "' AND StopaUkupno = " & _pdvStopa.ToString(Globalization.CultureInfo.InvariantCulture.NumberFormat))
                If _pomNadjiPorez.Length = 1 Then
                    _idPorez = CInt(_pomNadjiPorez(0)("ID"))
                End If


                ' Each row records Izvor 1, is excluded from the purchase price, and takes its
                ' currency from the invoice's DodatniTroskoviIDValuta.
                Dim _RedakDodatniTrošak As DataRow = _klasaUfaktura.DodatniTroskovi.NewRow
                _RedakDodatniTrošak("Rbr") = _rbr
                _RedakDodatniTrošak("Vrsta") = If(_vrsta = True, 1, 0)
                _RedakDodatniTrošak("Razlog") = If(childNodeDodatniTroskovi.SelectSingleNode("cbc:AllowanceChargeReason", _nsmgr)?.InnerText, String.Empty)
                _RedakDodatniTrošak("SifraRazloga") = If(childNodeDodatniTroskovi.SelectSingleNode("cbc:AllowanceChargeReasonCode", _nsmgr)?.InnerText, String.Empty)
                _RedakDodatniTrošak("Iznos") = _iznos
                _RedakDodatniTrošak("Osnovica") = _osnovica
                _RedakDodatniTrošak("Postotak") = _postotak
                _RedakDodatniTrošak("IDPorez") = _idPorez
                _RedakDodatniTrošak("PdvStopa") = _pdvStopa
                _RedakDodatniTrošak("PdvIznos") = _pdvIznos
                _RedakDodatniTrošak("IDValuta") = _klasaUfaktura.DodatniTroskoviIDValuta
                _RedakDodatniTrošak("Izvor") = 1
                _RedakDodatniTrošak("UkljuciUNabavnuCijenu") = False
                _klasaUfaktura.DodatniTroskovi.Rows.Add(_RedakDodatniTrošak)
                _rbr += 1
            Next


        End If
        ' Mjenjam goes back to False before TablaArtikliCalculate. OsvjeziOvisniIzDodatnihTroskova
        ' runs only after the line totals have been calculated and all extra costs are in place.
        _klasaUfaktura.Mjenjam = False
        _klasaUfaktura.TablaArtikliCalculate()
        _klasaUfaktura.OsvjeziOvisniIzDodatnihTroskova()

        Return _klasaUfaktura
    End Function

    ''' <summary>
    ''' Stores one OutgoingInvoicesData entry, an invoice inside an envelope with attached
    ''' documents. The ElectronicID comes from the envelope or is built from the sender OIB, number
    ''' and date. A document that is already stored is skipped with False. The main attachment,
    ''' further attachments under ATT and the whole entry as OutgoingInvoice.xml are written. Then
    ''' the row is stored in the database and added to TablicaDokumenti. Lookup and parse errors are
    ''' not caught here and reach the caller.
    ''' </summary>
    Public Function ObradiOutgoingInvoicesData(ByVal xmlNode As XmlNode) As Boolean
        Dim electronicId As String

        ' The ?. gives Nothing when ElectronicID is missing, which leads to the built key below.
        electronicId = xmlNode("OutgoingInvoice")("ElectronicID")?.InnerText
        ' OutgoingInvoice, AttachedDocumentEnvelope and AttachedDocument must all be present: the
        ' indexer gives Nothing for a missing one and the next step throws. The node is kept in
        ' the xmlNodeAtt field.
        xmlNodeAtt = xmlNode("OutgoingInvoice")("AttachedDocumentEnvelope")("AttachedDocument")
        If String.IsNullOrEmpty(electronicId) Then
            electronicId = DajOIBPosiljatelj(xmlNode, xmlNodeAtt) & DajBrojRacuna(xmlNode, xmlNodeAtt) & DajDatumRacuna(xmlNode, xmlNodeAtt)
        End If
        ' The Daj* helpers return empty strings rather than Nothing, so when they find nothing the
        ' built key is empty. This exception then reaches the caller and stops
        ' ObradiPreuzimanjeDokumenata's loop.
        If electronicId.Length = 0 Then Throw New Exception("Dokument nije u ispravnom formatu !!!")

        ' An ElectronicID already present in ERacuniView is skipped before any folder is touched.
        If ImaElectronicId(electronicId) Then
            Return False
        End If
        Dim _redakZapis As DataRow = _TablicaDokumenti.NewRow

        Dim nazivDokumenta = "OutgoingInvoice"
        If Not xmlNode.InnerXml.Contains(nazivDokumenta) Then
            nazivDokumenta = "ResponseDocument"
            If Not xmlNode.InnerXml.Contains(nazivDokumenta) Then MsgBox("Nova vrsta")
        End If

        _redakZapis("IDDokument") = -1
        _redakZapis("VrstaDokumenta") = -2
        _redakZapis("StatusDokumenta") = ERacunConnector.Models.InvoiceStatusMapper.Delivered
        _redakZapis("DatumObrade") = Now()
        _redakZapis("ElectronicID") = electronicId
        _redakZapis("NAZIV_SENDER") = DajNazivPosiljatelj(xmlNode, xmlNodeAtt)
        _redakZapis("OIB_SENDER") = DajOIBPosiljatelj(xmlNode, xmlNodeAtt)
        _redakZapis("MAIL_SENDER") = DajMailPosiljatelj(xmlNode)
        _redakZapis("KolonaNaziv") = _redakZapis("NAZIV_SENDER")
        _redakZapis("KolonaOIB") = _redakZapis("OIB_SENDER")
        _redakZapis("KolonaMail") = _redakZapis("MAIL_SENDER")
        _redakZapis("NAZIV_PRIMATELJ") = DajNazivPrimatelj(xmlNode, xmlNodeAtt)
        _redakZapis("OIB_PRIMATELJ") = DajOIBPrimatelj(xmlNode, xmlNodeAtt)
        _redakZapis("MAIL_PRIMATELJ") = DajMailPrimatelj(xmlNode, xmlNodeAtt)

        _redakZapis("BROJ_RACUNA") = DajBrojRacuna(xmlNode, xmlNodeAtt)
        _redakZapis("DATUM_RACUNA") = DajDatumRacuna(xmlNode, xmlNodeAtt)
        _redakZapis("VRIJEME_RACUNA") = DajVrijemeRacuna(xmlNode, xmlNodeAtt)

        ' Decimal.Parse uses the invariant culture, so 1234.50 reads as 1234.50. A missing
        ' PayableAmount or unreadable text throws here, and a missing currencyID attribute throws
        ' on the next line.
        _redakZapis("Iznos") = Decimal.Parse(xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:LegalMonetaryTotal")("cbc:PayableAmount").InnerText, Globalization.CultureInfo.InvariantCulture.NumberFormat)
        _redakZapis("Valuta") = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:LegalMonetaryTotal")("cbc:PayableAmount").Attributes("currencyID").Value
        ' When the first attachment has no filename attribute, no files are written and the entry
        ' is not stored at all.
        Dim _fileName As String = DajFileName(xmlNodeAtt)
        If _fileName.Length > 0 Then
            Dim putanjaFolder As String = DajPutanjuDokumenta(_redakZapis("ElectronicID").ToString)
            If Directory.Exists(putanjaFolder) Then
                Directory.Delete(putanjaFolder, True)
            End If
            Directory.CreateDirectory(putanjaFolder)
            ' The characters slash, backslash, colon, double quote, pipe, question mark and
            ' asterisk become underscores, so x/y:z.pdf becomes x_y_z.pdf; the folder is joined
            ' with a backslash.
            _fileName = putanjaFolder & "\" & _fileName.Replace("/", "_").Replace("\", "_").Replace(":", "_").Replace("""", "_").Replace("|", "_").Replace("?", "_").Replace("*", "_")
            _redakZapis("FILE_NAME") = _fileName
            If NapraviDatoteku(xmlNodeAtt("cac:Attachment").FirstChild.InnerText, _redakZapis("FILE_NAME").ToString) Then
                _redakZapis("FILE_NAME") = Path.GetFileName(_redakZapis("FILE_NAME").ToString)
                Dim _privitci As String = String.Empty
                ' The first node of the attachment envelope is the main file. Every further
                ' sibling is saved under ATT, where provjeriFileName picks a free name so equal
                ' names do not overwrite each other.
                If xmlNodeAtt.ParentNode.ChildNodes.Count > 1 Then
                    ' The ATT folder is created once for all further attachments.
                    Directory.CreateDirectory(putanjaFolder & "\ATT")
                    For i = 1 To xmlNodeAtt.ParentNode.ChildNodes.Count - 1
                        _fileName = DajFileName(xmlNodeAtt.ParentNode.ChildNodes.Item(i))
                        If _fileName.Length > 0 Then
                            ' A further attachment without a filename attribute is skipped.
                            _fileName = provjeriFileName(putanjaFolder & "\ATT\" & _fileName.Replace("/", "_").Replace("\", "_").Replace(":", "_").Replace("""", "_").Replace("|", "_").Replace("?", "_").Replace("*", "_"))
                            If NapraviDatoteku(xmlNodeAtt.ParentNode.ChildNodes.Item(i)("cac:Attachment").FirstChild.InnerText, _fileName) = True Then
                                ' Names in Privitci are separated by a semicolon here, and the
                                ' list holds only files that were actually written.
                                If _privitci.Length > 0 Then
                                    _privitci = _privitci & ";" & Path.GetFileName(_fileName)
                                Else
                                    _privitci = Path.GetFileName(_fileName)
                                End If
                            End If
                        End If
                    Next

                    _redakZapis("Privitci") = _privitci

                End If
                ' A UTF-8 declaration is put in front and the text is loaded again before saving.
                ' OutgoingInvoice.xml therefore always starts with that declaration, and its
                ' content is re-serialized by XmlDocument.
                Dim xmlTekst As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & xmlNode.OuterXml

                Dim xmlDokument As New XmlDocument
                xmlDokument.LoadXml(xmlTekst)
                xmlDokument.Save(putanjaFolder & "\OutgoingInvoice.xml")

                ' As in ObradiOutgoingDocumentsData, the database row is written first; the
                ' in-memory row and the count follow only when it was stored.
                If DodajRedakRacun(_redakZapis) = True Then
                    If _redakZapis("DATUM_RACUNA").ToString.Length > 0 Then
                        _redakZapis("DatumDokumenta") = DajDatumDokumenta(_redakZapis("DATUM_RACUNA").ToString, _redakZapis("VRIJEME_RACUNA").ToString)
                    End If
                    _TablicaDokumenti.Rows.Add(_redakZapis)
                    _UkupnoPreuzetoDokumenata += 1
                End If
            End If
        End If

    End Function
    ''' <summary>
    ''' Receiver OIB, taken from the attached document's ReceiverParty when present, otherwise from
    ''' the invoice's AccountingCustomerParty. A missing element along an indexer chain gives
    ''' Nothing and the next step throws; the Catch turns every such failure into an empty string.
    ''' </summary>
    Private Function DajOIBPrimatelj(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt1 As XmlNode) As String
        Dim _pomString As String = String.Empty
        Try
            If Not xmlNodeAtt1 Is Nothing AndAlso xmlNodeAtt1("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:CompanyID") IsNot Nothing Then
                _pomString = xmlNodeAtt1("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:CompanyID").InnerText
            ElseIf xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty") IsNot Nothing Then
                If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:Party")("cac:PartyLegalEntity")("cbc:CompanyID") IsNot Nothing Then
                    _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:Party")("cac:PartyLegalEntity")("cbc:CompanyID").InnerText
                Else
                    _pomString = String.Empty
                End If
            End If
        Catch ex As Exception
            _pomString = String.Empty
        End Try
        Return _pomString
    End Function
    ''' <summary>
    ''' Sender OIB, tried in this order: the attached document's SenderParty, the wrapped invoice's
    ''' AccountingSupplierParty, and an AccountingSupplierParty directly under xmlNode, which covers
    ''' an xmlNode that is itself an Invoice. A failure anywhere gives an empty string.
    ''' </summary>
    Private Function DajOIBPosiljatelj(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt1 As XmlNode) As String
        Dim _pomString As String = String.Empty
        Try
            If Not xmlNodeAtt1 Is Nothing AndAlso xmlNodeAtt1("cac:SenderParty")("cac:PartyLegalEntity")("cbc:CompanyID") IsNot Nothing Then
                _pomString = xmlNodeAtt1("cac:SenderParty")("cac:PartyLegalEntity")("cbc:CompanyID").InnerText
            ElseIf xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty") IsNot Nothing Then
                If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PartyLegalEntity")("cbc:CompanyID") IsNot Nothing Then
                    _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PartyLegalEntity")("cbc:CompanyID").InnerText
                Else
                    _pomString = String.Empty
                End If
            ElseIf xmlNode("cac:AccountingSupplierParty")("cac:Party")("cac:PartyLegalEntity")("cbc:CompanyID") IsNot Nothing Then
                _pomString = xmlNode("cac:AccountingSupplierParty")("cac:Party")("cac:PartyLegalEntity")("cbc:CompanyID").InnerText
            Else
                _pomString = String.Empty
            End If
        Catch ex As Exception
            _pomString = String.Empty
        End Try
        Return _pomString
    End Function

    ''' <summary>
    ''' Sender name from the attached document's SenderParty when an attached document is given,
    ''' otherwise from the RegistrationName of the invoice supplier's PartyLegalEntity; empty on any
    ''' failure.
    ''' </summary>
    Private Function DajNazivPosiljatelj(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt1 As XmlNode) As String
        Dim _pomString As String = String.Empty
        Try
            If Not xmlNodeAtt1 Is Nothing AndAlso xmlNodeAtt("cac:SenderParty")("cac:PartyLegalEntity")("cbc:RegistrationName") IsNot Nothing Then
                _pomString = xmlNodeAtt("cac:SenderParty")("cac:PartyLegalEntity")("cbc:RegistrationName").InnerText
            ElseIf xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty") IsNot Nothing Then
                If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PartyLegalEntity")("cbc:RegistrationName") IsNot Nothing Then
                    _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PartyLegalEntity")("cbc:RegistrationName").InnerText
                Else
                    _pomString = String.Empty
                End If
            Else
                _pomString = String.Empty
            End If
        Catch ex As Exception
            _pomString = String.Empty

        End Try
        Return _pomString

    End Function

    ''' <summary>
    ''' Returns the supplier street and sets the post code and place through the ByRef arguments.
    ''' The street is the text of StreetName's first child. A missing StreetName throws into the
    ''' Catch and leaves the post code and place unassigned. Without a Party element, the method
    ''' returns an empty street and leaves both untouched.
    ''' </summary>
    Private Function DajAdresaPosiljatelj(ByVal xmlNode As XmlNode, ByRef strPosta As String, ByRef strMjesto As String) As String
        Dim _pomString As String = String.Empty
        Try
            If Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party") Is Nothing Then
                If Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PostalAddress") Is Nothing Then
                    _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PostalAddress")("cbc:StreetName").FirstChild.InnerText
                    If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PostalAddress")("cbc:PostalZone") IsNot Nothing Then
                        strPosta = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PostalAddress")("cbc:PostalZone").InnerText
                    Else
                        strPosta = String.Empty
                    End If
                    If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PostalAddress")("cbc:CityName") IsNot Nothing Then
                        strMjesto = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PostalAddress")("cbc:CityName").InnerText
                    Else
                        strMjesto = String.Empty
                    End If
                Else
                    _pomString = String.Empty
                    strPosta = String.Empty
                    strMjesto = String.Empty
                End If
            End If
        Catch ex As Exception
            _pomString = String.Empty
        End Try
        Return _pomString

    End Function

    ''' <summary>
    ''' Payment due date text from PaymentMeans, or an empty string when any element on the path is
    ''' missing.
    ''' </summary>
    Private Function DajDatumPlacanja(ByVal xmlNode As XmlNode) As String
        Dim _pomString As String = String.Empty
        Try
            _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:PaymentMeans")("cbc:PaymentDueDate").InnerText
        Catch ex As Exception
            _pomString = String.Empty
        End Try
        Return _pomString

    End Function
    ''' <summary>
    ''' PaymentID text of the wrapped invoice, which DodajUlazniRacun uses as the payment-model
    ''' fallback; empty when missing.
    ''' </summary>
    Private Function DajModelPlacanja(ByVal xmlNode As XmlNode) As String
        Dim _pomString As String = String.Empty
        Try
            _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:PaymentMeans")("cbc:PaymentID").InnerText
        Catch ex As Exception
            _pomString = String.Empty
        End Try
        Return _pomString

    End Function
    ''' <summary>
    ''' InstructionID text, used as the payment-reference fallback. A missing element leaves the
    ''' initial empty string through the empty Catch.
    ''' </summary>
    Private Function DajPozivNaBroj(ByVal xmlNode As XmlNode) As String
        Dim _pomString As String = String.Empty
        Try
            _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:PaymentMeans")("cbc:InstructionID").InnerText
        Catch ex As Exception
        End Try
        Return _pomString

    End Function
    ''' <summary>
    ''' PayeeFinancialAccount ID of the wrapped invoice, stored as the new partner's IBAN; empty
    ''' when missing.
    ''' </summary>
    Private Function DajIBANPosiljatelj(ByVal xmlNode As XmlNode) As String
        Dim _pomString As String = String.Empty
        Try
            _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:PaymentMeans")("cac:PayeeFinancialAccount")("cbc:ID").InnerText
        Catch ex As Exception
            _pomString = String.Empty
        End Try
        Return _pomString

    End Function
    ''' <summary>
    ''' Receiver name from the attached document's ReceiverParty, otherwise the text of the first
    ''' child of the invoice customer's PartyName. Any failure, including a Nothing xmlNodeAtt1,
    ''' gives an empty string.
    ''' </summary>
    Private Function DajNazivPrimatelj(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt1 As XmlNode) As String
        Dim _pomString As String = String.Empty
        Try
            If xmlNodeAtt1("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:RegistrationName") IsNot Nothing Then
                _pomString = xmlNodeAtt1("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:RegistrationName").InnerText
            ElseIf xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty") IsNot Nothing Then
                If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:Party")("cac:PartyName").FirstChild IsNot Nothing Then
                    _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:Party")("cac:PartyName").FirstChild.InnerText
                Else
                    _pomString = String.Empty
                End If
            End If
        Catch ex As Exception
            _pomString = String.Empty

        End Try
        Return _pomString

    End Function

    ''' <summary>
    ''' Receiver mail from the customer's Party/Contact, otherwise from its AccountingContact; empty
    ''' when neither exists or when any step fails.
    ''' </summary>
    Private Function DajMailPrimatelj(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt1 As XmlNode) As String
        Dim _pomString As String = String.Empty
        Try
            If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty") IsNot Nothing Then
                If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:Party")("cac:Contact")("cbc:ElectronicMail") IsNot Nothing Then
                    _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:Party")("cac:Contact")("cbc:ElectronicMail").InnerText
                ElseIf xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:AccountingContact")("cbc:ElectronicMail") IsNot Nothing Then
                    _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:AccountingContact")("cbc:ElectronicMail").InnerText
                Else
                    _pomString = String.Empty
                End If
            Else
                _pomString = String.Empty
            End If
        Catch ex As Exception
            _pomString = String.Empty

        End Try
        Return _pomString

    End Function
    ''' <summary>
    ''' Sender mail: an AccountingContact under the supplier wins when present and is read for its
    ''' ElectronicMail; otherwise Party/Contact is used. Any failure gives an empty string.
    ''' </summary>
    Private Function DajMailPosiljatelj(ByVal xmlNode As XmlNode) As String
        Dim _pomString As String = String.Empty
        Try
            If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:AccountingContact") IsNot Nothing Then
                _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:AccountingContact")("cbc:ElectronicMail").InnerText
            ElseIf xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:Contact")("cbc:ElectronicMail") IsNot Nothing Then
                _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:Contact")("cbc:ElectronicMail").InnerText
            Else
                _pomString = String.Empty
            End If
        Catch ex As Exception
            _pomString = String.Empty

        End Try
        Return _pomString

    End Function
    ''' <summary>
    ''' Sender contact name from Party/Contact/Name, otherwise from SellerContact/Name under the
    ''' supplier; DodajUlazniRacunDodajPartnera uses it as the new partner's contact.
    ''' </summary>
    Private Function DajKontaktPosiljatelj(ByVal xmlNode As XmlNode) As String
        Dim _pomString As String = String.Empty
        Try
            If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty") IsNot Nothing Then
                If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:Contact")("cbc:Name") IsNot Nothing Then
                    _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:Contact")("cbc:Name").InnerText
                ElseIf xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:SellerContact")("cbc:Name") IsNot Nothing Then
                    _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:SellerContact")("cbc:Name").InnerText
                Else
                    _pomString = String.Empty
                End If
            Else
                _pomString = String.Empty
            End If
        Catch ex As Exception
            _pomString = String.Empty
        End Try
        Return _pomString

    End Function
    ''' <summary>
    ''' Invoice number from the wrapped invoice's cbc:ID, otherwise from the envelope's
    ''' SupplierInvoiceID, otherwise from the attached document's cbc:ID; empty when all three fail.
    ''' </summary>
    Private Function DajBrojRacuna(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt1 As XmlNode) As String
        Dim _pomString As String = String.Empty
        Try
            If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:ID") IsNot Nothing Then
                _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:ID").InnerText
            ElseIf xmlNode("OutgoingInvoice")("SupplierInvoiceID") IsNot Nothing Then
                _pomString = xmlNode("OutgoingInvoice")("SupplierInvoiceID").InnerText
            ElseIf xmlNodeAtt1("cbc:ID") IsNot Nothing Then
                _pomString = xmlNodeAtt1("cbc:ID").InnerText
            Else
                _pomString = String.Empty
            End If
        Catch ex As Exception
            _pomString = String.Empty
        End Try
        Return _pomString

    End Function

    ''' <summary>
    ''' Issue date from the invoice, otherwise from the attached document when one is given; empty
    ''' when neither has it.
    ''' </summary>
    Private Function DajDatumRacuna(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt1 As XmlNode) As String
        Dim _pomString As String = String.Empty
        Try
            If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:IssueDate") IsNot Nothing Then
                _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:IssueDate").InnerText
            ElseIf xmlNodeAtt1 IsNot Nothing Then
                If xmlNodeAtt1("cbc:IssueDate") IsNot Nothing Then
                    _pomString = xmlNodeAtt1("cbc:IssueDate").InnerText
                Else
                    _pomString = String.Empty
                End If
            End If
        Catch ex As Exception
            _pomString = String.Empty
        End Try
        Return _pomString

    End Function
    ''' <summary>
    ''' Issue time, looked up in the same order as DajDatumRacuna.
    ''' </summary>
    Private Function DajVrijemeRacuna(ByVal xmlNode As XmlNode, ByVal xmlNodeAtt1 As XmlNode) As String
        Dim _pomString As String = String.Empty
        Try
            If xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:IssueTime") IsNot Nothing Then
                _pomString = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:IssueTime").InnerText
            ElseIf xmlNodeAtt1 IsNot Nothing Then
                If xmlNodeAtt1("cbc:IssueTime") IsNot Nothing Then
                    _pomString = xmlNodeAtt1("cbc:IssueTime").InnerText
                Else
                    _pomString = String.Empty
                End If
            End If
        Catch ex As Exception
            _pomString = String.Empty
        End Try
        Return _pomString
    End Function


    ''' <summary>
    ''' The filename attribute of the first child of the attached document's cac:Attachment; empty
    ''' when the attribute is absent or the node path fails.
    ''' </summary>
    Private Function DajFileName(ByVal xmlNodeAtt1 As XmlNode) As String
        Dim _pomString As String = String.Empty
        Try
            If xmlNodeAtt1("cac:Attachment").FirstChild.Attributes.GetNamedItem("filename") IsNot Nothing Then
                _pomString = xmlNodeAtt1("cac:Attachment").FirstChild.Attributes.GetNamedItem("filename").InnerText
            Else
                _pomString = String.Empty
            End If
        Catch ex As Exception
            _pomString = String.Empty
        End Try
        Return _pomString
    End Function

    ''' <summary>
    ''' Deletes every stored row with the row's ElectronicID, then its document folder. The folder
    ''' is removed only when the database delete did not throw. A folder error is shown, but the
    ''' result stays True. The DataRow itself is not removed from TablicaDokumenti, so the caller
    ''' has to remove it.
    ''' </summary>
    Public Function ObrisiRedak(ByVal redak As DataRow) As Boolean
        Dim _pomBoolean As Boolean = True
        Using db_connection As New SQLiteConnection(_ConnString)
            Try
                db_connection.Open()
                Dim _strSQL As String = "DELETE FROM ERacuni WHERE ElectronicID = @ElectronicID"
                Dim sqlCmd = New SQLiteCommand(_strSQL, db_connection)
                sqlCmd.Parameters.AddWithValue("@ElectronicID", redak("ElectronicID").ToString)
                sqlCmd.ExecuteNonQuery()

            Catch ex As Exception
                MsgBox(ex.Message)
                _pomBoolean = False
            Finally
                db_connection.Close()
            End Try

            '--------------------------------------------------------------------------------------
        End Using
        If _pomBoolean = True Then
            Try
                Dim putanjaFolder As String = DajPutanjuDokumenta(redak("ElectronicID").ToString)
                If Directory.Exists(putanjaFolder) Then
                    Directory.Delete(putanjaFolder, True)
            End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        End If
        Return _pomBoolean
    End Function

    ''' <summary>
    ''' Collects the ElectronicIDs whose stored status is 10, 20 or 30 and whose eProvider matches
    ''' the current company's provider, compared in upper case on both sides. Rows with a NULL
    ''' eProvider never match. On error it shows a message and returns an empty array, which
    ''' AzurirajDokumente treats as nothing to do.
    ''' </summary>
    Private Function ERacuniZaAzuriranje() As String()
        Using DijagnostikaERacuna.Pocni("ERacuni.ERacuniZaAzuriranje", "")
            Using db_connection As New SQLiteConnection(_ConnString)
                Try
                    DijagnostikaERacuna.Izvrsi("ERacuni.ERacuniZaAzuriranje.db.Open", Sub() db_connection.Open(), DijagnostikaERacuna.Baza(db_connection.ConnectionString))
                    Dim sqlCmd = New SQLiteCommand("SELECT ElectronicID FROM ERacuni WHERE StatusDokumenta IN (10,20,30) AND upper(eProvider)=@eProvider", db_connection)
                    sqlCmd.Parameters.AddWithValue("@eProvider", kOpcijeTvrtka.eProvider.ToUpper)
                    Dim rdr = DijagnostikaERacuna.Izmjeri(Of SQLiteDataReader)("ERacuni.ERacuniZaAzuriranje.db.ExecuteReader", Function() sqlCmd.ExecuteReader(), "")
                    Dim retList As New List(Of String)
                    While rdr.Read()
                        retList.Add(rdr("ElectronicID").ToString)
                    End While
                    Return retList.ToArray
                Catch ex As Exception
                    DijagnostikaERacuna.Greska(ex)
                    MsgBox(ex.Message)
                    Return New String() {}
                Finally
                    db_connection.Close()
                End Try
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Saves the row's current StatusDokumenta by its ElectronicID, after AzurirajDokumente has
    ''' changed the loaded row. It returns True when at least one stored row changed, and False when
    ''' none did or after an error message.
    ''' </summary>
    Private Function AzurirajStatusBaza(ByVal redak As DataRow) As Boolean
        Using DijagnostikaERacuna.Pocni("ERacuni.AzurirajStatusBaza", "")
            Using db_connection As New SQLiteConnection(_ConnString)
                Try
                    DijagnostikaERacuna.Izvrsi("ERacuni.AzurirajStatusBaza.db.Open", Sub() db_connection.Open(), DijagnostikaERacuna.Baza(db_connection.ConnectionString))
                    Dim _strSQL As String = "UPDATE ERacuni SET StatusDokumenta = @StatusDokumenta WHERE ElectronicID = @ElectronicID"
                    Dim sqlCmd = New SQLiteCommand(_strSQL, db_connection)
                    sqlCmd.Parameters.AddWithValue("@StatusDokumenta", redak("StatusDokumenta"))
                    sqlCmd.Parameters.AddWithValue("@ElectronicID", redak("ElectronicID").ToString)
                    Dim _bIzmjena As Boolean
                    If DijagnostikaERacuna.Izmjeri(Of Integer)("ERacuni.AzurirajStatusBaza.db.ExecuteNonQuery.1", Function() sqlCmd.ExecuteNonQuery, "") > 0 Then _bIzmjena = True
                    Return _bIzmjena
                Catch ex As Exception
                    DijagnostikaERacuna.Greska(ex)
                    MsgBox(ex.Message)
                    Return False
                Finally
                    db_connection.Close()
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Replaces the stored copy of a row in one transaction: it deletes rows with the same
    ''' ElectronicID, inserts this row, reads the new rowid into the row's ID and commits. If no
    ''' rowid comes back, or anything throws, the transaction is rolled back, so a failed insert
    ''' does not leave the old row deleted. DatumDokumenta is computed from the text columns, and
    ''' eProvider comes from the company options.
    ''' </summary>
    Private Function DodajRedakRacun(ByVal redak As DataRow) As Boolean
        Using DijagnostikaERacuna.Pocni("ERacuni.DodajRedakRacun", "")
            Using db_connection As New SQLiteConnection(_ConnString)
                Dim transaction As SQLiteTransaction = Nothing
                Try
                    DijagnostikaERacuna.Izvrsi("ERacuni.DodajRedakRacun.db.Open", Sub() db_connection.Open(), DijagnostikaERacuna.Baza(db_connection.ConnectionString))
                    transaction = DijagnostikaERacuna.Izmjeri(Of SQLiteTransaction)("ERacuni.DodajRedakRacun.db.BeginTransaction", Function() db_connection.BeginTransaction, "")
                    Dim _strSQL As String = "DELETE FROM ERacuni WHERE ElectronicID = @ElectronicID"
                    Dim sqlCmd = New SQLiteCommand(_strSQL, db_connection)
                    sqlCmd.Transaction = transaction
                    sqlCmd.CommandText = _strSQL
                    sqlCmd.Parameters.AddWithValue("@ElectronicID", redak("ElectronicID").ToString)
                    ' A row whose CopyIndicator is 1 keeps the stored rows and is inserted beside
                    ' them. DBNull gives an empty string here, so an ordinary row always runs the
                    ' delete. Once two rows share an ElectronicID, the exactly-one checks in this
                    ' class no longer find a single loaded row.
                    If redak("CopyIndicator").ToString <> "1" Then
                        DijagnostikaERacuna.Izmjeri(Of Integer)("ERacuni.DodajRedakRacun.db.ExecuteNonQuery.1", Function() sqlCmd.ExecuteNonQuery, "")
                    End If
                    ' The command object is reused for the insert, so the delete's parameter is
                    ' cleared before the new set is added.
                    sqlCmd.Parameters.Clear()


                    ' The INSERT and the SELECT run as one command text. ExecuteScalar returns the
                    ' single value of the SELECT, which is the rowid of the row just inserted on
                    ' this connection.
                    _strSQL = "INSERT INTO ERacuni (IDDokument, VrstaDokumenta, NazivSender, OIBSender, MailSender, NazivPrimatelj, OIBPrimatelj, MailPrimatelj, BrojDokumenta, DatumDokumenta, FileName, ElectronicID, StatusDokumenta, DatumObrade, Privitci, Iznos, Valuta, eProvider, CopyIndicator) VALUES (@IDDokument, @VrstaDokumenta, @NazivSender, @OIBSender, @MailSender, @NazivPrimatelj, @OIBPrimatelj, @MailPrimatelj, @BrojDokumenta, @DatumDokumenta, @FileName, @ElectronicID, @StatusDokumenta, @DatumObrade, @Privitci, @Iznos, @Valuta, @eProvider, @CopyIndicator);" &
                          "SELECT last_insert_rowid()"

                    With sqlCmd.Parameters
                        .AddWithValue("@IDDokument", redak("IDDokument"))
                        .AddWithValue("@VrstaDokumenta", redak("VrstaDokumenta"))
                        .AddWithValue("@NazivSender", redak("NAZIV_SENDER"))
                        .AddWithValue("@OIBSender", redak("OIB_SENDER"))
                        .AddWithValue("@MailSender", redak("MAIL_SENDER"))
                        .AddWithValue("@NazivPrimatelj", redak("NAZIV_PRIMATELJ"))
                        .AddWithValue("@OIBPrimatelj", redak("OIB_PRIMATELJ"))
                        .AddWithValue("@MailPrimatelj", redak("MAIL_PRIMATELJ"))
                        .AddWithValue("@BrojDokumenta", redak("BROJ_RACUNA"))
                        .AddWithValue("@DatumDokumenta", DajDatumDokumenta(redak("DATUM_RACUNA").ToString, redak("VRIJEME_RACUNA").ToString))
                        .AddWithValue("@FileName", redak("FILE_NAME"))
                        .AddWithValue("@ElectronicID", redak("ElectronicID"))
                        .AddWithValue("@StatusDokumenta", redak("StatusDokumenta"))
                        .AddWithValue("@DatumObrade", redak("DatumObrade"))
                        .AddWithValue("@Privitci", redak("Privitci"))
                        .AddWithValue("@Iznos", redak("Iznos"))
                        .AddWithValue("@Valuta", redak("Valuta"))
                        .AddWithValue("@eProvider", kOpcijeTvrtka.eProvider)
                        .AddWithValue("@CopyIndicator", redak("CopyIndicator"))
                    End With

                    sqlCmd.CommandText = _strSQL
                    Dim LastId As Object = DijagnostikaERacuna.Izmjeri(Of Object)("ERacuni.DodajRedakRacun.db.ExecuteScalar.3", Function() sqlCmd.ExecuteScalar, "")
                    If Not LastId Is Nothing AndAlso Not LastId.Equals(DBNull.Value) Then
                        ' Writing the new ID back lets Popuni with an ID, and Select on ID, find
                        ' this row later.
                        redak("ID") = LastId
                        DodajRedakRacun = True
                        DijagnostikaERacuna.Izvrsi("ERacuni.DodajRedakRacun.db.Commit", Sub() transaction.Commit(), "")
                    Else
                        DodajRedakRacun = False
                        DijagnostikaERacuna.Izvrsi("ERacuni.DodajRedakRacun.db.Rollback", Sub() transaction.Rollback(), "")
                    End If
            Catch ex As Exception
                DijagnostikaERacuna.Greska(ex)
                    ' The rollback runs before the message box, so the transaction is not held
                    ' open while the message waits.
                    If transaction IsNot Nothing Then DijagnostikaERacuna.Izvrsi("ERacuni.DodajRedakRacun.db.Rollback", Sub() transaction.Rollback(), "")
                    MsgBox(ex.Message)
                    Return False
            Finally
                db_connection.Close()
            End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Adds to TablicaQuantityCode every measure code from kGlavna's TablaMjere that the table
    ''' lacks. Codes are trimmed and compared ignoring case, and measures without an XMLOznaka
    ''' column or value are skipped. Example: a measure kgm is skipped because KGM is present, while
    ''' a measure XYZ named Kutija adds the row XYZ with the name XYZ Kutija. Rows are only ever
    ''' added, never removed.
    ''' </summary>
    Private Sub PopuniNedostajuceQuantityCodeIzMjera()
        If kGlavna Is Nothing OrElse kGlavna.TablaMjere Is Nothing Then Exit Sub

        Dim iskoristeniKodovi As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each redakKod As DataRow In _TablicaQuantityCode.Rows
            Dim code = DajString(redakKod("Code")).Trim()
            If code.Length > 0 Then iskoristeniKodovi.Add(code)
        Next

        For Each redakMjera As DataRow In kGlavna.TablaMjere.Rows
            Dim code As String = String.Empty
            Dim naziv As String = String.Empty

            If redakMjera.Table.Columns.Contains("XMLOznaka") Then code = DajString(redakMjera("XMLOznaka")).Trim()
            If redakMjera.Table.Columns.Contains("Naziv") Then naziv = DajString(redakMjera("Naziv")).Trim()

            If code.Length = 0 OrElse iskoristeniKodovi.Contains(code) Then Continue For

            Dim redak As DataRow = _TablicaQuantityCode.NewRow
            redak("Code") = code
            redak("Naziv") = code & " " & naziv
            _TablicaQuantityCode.Rows.Add(redak)
            iskoristeniKodovi.Add(code)
        Next
    End Sub
    ''' <summary>
    ''' Refreshes one loaded row by ElectronicID: the ID is looked up in ERacuniView, and Popuni(id)
    ''' copies the current values into the matching row of TablicaDokumenti. Nothing happens when
    ''' the ElectronicID is not stored, and a database error is logged without a message.
    ''' </summary>
    Public Sub Popuni(ByVal electronicID As String)
        Using DijagnostikaERacuna.Pocni("ERacuni.Popuni", "")
            Dim id As Integer = -1
            Using db_connection As New SQLiteConnection(_ConnString)
                Try
                    DijagnostikaERacuna.Izvrsi("ERacuni.Popuni.db.Open", Sub() db_connection.Open(), DijagnostikaERacuna.Baza(db_connection.ConnectionString))
                    Dim sqlCmd = New SQLiteCommand("SELECT ID FROM [ERacuniView] WHERE ElectronicID =@ElectronicID LIMIT 1", db_connection)
                    sqlCmd.Parameters.AddWithValue("@ElectronicID", electronicID)
                    Dim o = DijagnostikaERacuna.Izmjeri(Of Object)("ERacuni.Popuni.db.ExecuteScalar.1", Function()
                                                                                                            Return sqlCmd.ExecuteScalar
                                                                                                        End Function, "")
                    If Not o Is Nothing AndAlso o.ToString.Length > 0 Then id = CInt(o)
                Catch ex As Exception
                    DijagnostikaERacuna.Greska(ex)
                Finally
                    db_connection.Close()
                End Try
            End Using
            If id > -1 Then
                Popuni(id)
            End If
        End Using
    End Sub


    ''' <summary>
    ''' Loads rows from ERacuniView. With -1, the table is cleared and every row inside the date
    ''' range and the active filters is added. With an ID, only the row with that ID is refreshed in
    ''' place. Values are copied by column index, so ERacuniView must return its columns in the
    ''' order of TablicaDokumenti. Errors show a message, and Popunjavam is True only while this
    ''' runs.
    ''' </summary>
    Public Sub Popuni(Optional ByVal _id_racun As Integer = -1)
        Using DijagnostikaERacuna.Pocni("ERacuni.Popuni", "")
            Using db_connection As New SQLiteConnection(_ConnString)
                Try
                    _Popunjavam = True
                    ' The table is cleared before the query runs, so a failed query leaves it
                    ' empty rather than holding the old rows.
                    If _id_racun = -1 Then
                        _TablicaDokumenti.Rows.Clear()
                    End If
                    DijagnostikaERacuna.Izvrsi("ERacuni.Popuni.db.Open", Sub() db_connection.Open(), DijagnostikaERacuna.Baza(db_connection.ConnectionString))
                    Dim _strSQL As String = "SELECT * FROM [ERacuniView] "
                    If _id_racun = -1 Then
                        ' Only the date condition is always present; every other condition is
                        ' appended only when its filter is active.
                        _strSQL = _strSQL & " WHERE DatumDokumenta BETWEEN @DatumOd AND @DatumDo "
                        If _FilterPrimatelj.Length > 0 Then
                            _strSQL = _strSQL & " AND KolonaNaziv LIKE @FilterPrimatelj"
                        End If
                        If _FilterOIB.Length > 0 Then
                            _strSQL = _strSQL & " AND KolonaOIB LIKE @FilterOIB"
                        End If
                        If _FilterMail.Length > 0 Then
                            _strSQL = _strSQL & " AND KolonaMail LIKE @FilterMail"
                        End If
                        If _FilterElectronicID.Length > 0 Then
                            _strSQL = _strSQL & " AND ElectronicID LIKE @FilterElectronicID"
                        End If
                        ' The status is an Integer, so it goes into the SQL text directly; the
                        ' text filters go through parameters.
                        If _FilterStatusDokumenta > -1 Then
                            _strSQL = _strSQL & " AND StatusDokumenta =" & _FilterStatusDokumenta.ToString
                        End If
                        ' 0 keeps the non-negative kinds and any higher value keeps the negative
                        ' ones; -1 or below adds nothing.
                        If _VrstaPregled > -1 Then
                            If _VrstaPregled = 0 Then
                                _strSQL = _strSQL & " AND VrstaDokumenta >-1 "

                            Else
                                _strSQL = _strSQL & " AND VrstaDokumenta <0 "

                            End If
                        End If
                    Else
                        ' The ID is an Integer and goes into the SQL text directly.
                        _strSQL = _strSQL & "WHERE ID = " & _id_racun.ToString
                    End If

                    Dim sqlCmd = New SQLiteCommand(_strSQL, db_connection)
                    If _id_racun = -1 Then
                        ' The date parameters cover whole days, from 00:00:00 of DatumOd to
                        ' 23:59:59 of DatumDo.
                        sqlCmd.Parameters.AddWithValue("@DatumOd", New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                        sqlCmd.Parameters.AddWithValue("@DatumDo", New Date(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                        ' Any % the user typed is removed before wrapping, so ab%c searches for
                        ' the substring abc. An underscore still matches any single character in
                        ' LIKE.
                        If _FilterPrimatelj.Length > 0 Then sqlCmd.Parameters.AddWithValue("@FilterPrimatelj", "%" & _FilterPrimatelj.Replace("%", "") & "%")
                        If _FilterOIB.Length > 0 Then sqlCmd.Parameters.AddWithValue("@FilterOIB", "%" & _FilterOIB.Replace("%", "") & "%")
                        If _FilterMail.Length > 0 Then sqlCmd.Parameters.AddWithValue("@FilterMail", "%" & _FilterMail.Replace("%", "") & "%")
                        If _FilterElectronicID.Length > 0 Then sqlCmd.Parameters.AddWithValue("@FilterElectronicID", "%" & _FilterElectronicID.Replace("%", "") & "%")
                    End If
                    ' Closing the reader also closes the connection.
                    Dim rdr = DijagnostikaERacuna.Izmjeri(Of SQLiteDataReader)("ERacuni.Popuni.db.ExecuteReader.1", Function() sqlCmd.ExecuteReader(CommandBehavior.CloseConnection), "")
                    Dim redakDokument As DataRow = Nothing
                    While rdr.Read()
                        If _id_racun = -1 Then
                            redakDokument = TablicaDokumenti.NewRow
                        Else
                            ' In single-row mode the row must already be loaded. When none
                            ' matches, redakDokument is Nothing, and the copy below throws into
                            ' the Catch, which shows the message.
                            If TablicaDokumenti.Select("ID = " & _id_racun.ToString).Length = 1 Then
                                redakDokument = TablicaDokumenti.Select("ID = " & _id_racun.ToString)(0)
                                redakDokument.BeginEdit()
                            End If
                        End If
                        ' Copies each view field into the column at the same position. A view with
                        ' more columns than TablicaDokumenti throws, and a value of another type
                        ' is converted by the DataRow or throws.
                        For i = 0 To rdr.FieldCount - 1
                            redakDokument(i) = rdr(i)
                        Next
                        If _id_racun = -1 Then
                            TablicaDokumenti.Rows.Add(redakDokument)
                        Else
                            If Not redakDokument Is Nothing Then redakDokument.EndEdit()
                        End If
                    End While
                    rdr.Close()
                Catch ex As Exception
                    DijagnostikaERacuna.Greska(ex)
                    MsgBox("Došlo je do greške kod popunjavanja baze !" & vbCrLf &
                 "Opis greške : " & ex.Message)
                Finally
                    db_connection.Close()
                    _Popunjavam = False
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Tells whether any row in ERacuniView carries this ElectronicID. A database error is logged
    ''' without a message and gives False, so the caller then treats the document as new.
    ''' </summary>
    Public Function ImaElectronicId(ByVal _ElectronicID As String) As Boolean
        Using DijagnostikaERacuna.Pocni("ERacuni.ImaElectronicId", "")
            Using db_connection As New SQLiteConnection(_ConnString)
                Try
                    DijagnostikaERacuna.Izvrsi("ERacuni.ImaElectronicId.db.Open", Sub() db_connection.Open(), DijagnostikaERacuna.Baza(db_connection.ConnectionString))
                    Dim sqlCmd = New SQLiteCommand("SELECT ID FROM [ERacuniView] WHERE ElectronicID =@ElectronicID LIMIT 1", db_connection)
                    sqlCmd.Parameters.AddWithValue("@ElectronicID", _ElectronicID)
                    Dim o = DijagnostikaERacuna.Izmjeri(Of Object)("ERacuni.ImaElectronicId.db.ExecuteScalar.1", Function()
                                                                                                                       Return sqlCmd.ExecuteScalar
                                                                                                                   End Function, "")
                    ' Assigning to the function name sets the result; without a hit it stays
                    ' False.
                    If Not o Is Nothing AndAlso o.ToString.Length > 0 Then ImaElectronicId = True
                Catch ex As Exception
                    DijagnostikaERacuna.Greska(ex)
                Finally
                    db_connection.Close()
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Lists the fields missing before a document can be sent, one readable line per problem; an
    ''' empty list means nothing was found missing. Reading an unknown column throws, so the invoice
    ''' row must have these columns: DATUM_RACUNA, VRIJEME_RACUNA, DATUM_PLACANJA, VALUTA,
    ''' OIB_PRIMATELJ, NAZIV_PRIMATELJ, ADRESA_PRIMATELJ, SJEDISTE_PRIMATELJ, POSTA_PRIMATELJ,
    ''' OperaterOIB, OperaterNaziv, MODEL and POZIV_NA_BROJ. Only BROJ_RACUNA is checked with
    ''' Contains. Company data comes from kOpcijeTvrtka.
    ''' </summary>
    Public Function ValidirajZaSlanjeERacuna(ByVal redakRacun As DataRow, ByVal redoviArtikli() As DataRow, ByVal redoviPorezi() As DataRow) As List(Of String)
        Dim _nedostajucaPolja As New List(Of String)

        ' DajString never returns Nothing, so Trim is safe even when the number is DBNull.
        Dim brojRacuna As String = If(redakRacun.Table.Columns.Contains("BROJ_RACUNA"), DajString(redakRacun("BROJ_RACUNA")), String.Empty)
        If String.IsNullOrWhiteSpace(brojRacuna.Trim) Then _nedostajucaPolja.Add("- Broj računa (cbc:ID)")

        ' Dates must parse in the current culture; a value that does not parse is reported as
        ' missing, just like an empty one.
        If String.IsNullOrWhiteSpace(FormatDateValue(redakRacun("DATUM_RACUNA"))) Then _nedostajucaPolja.Add("- Datum izdavanja (cbc:IssueDate)")
        If String.IsNullOrWhiteSpace(FormatTimeValue(redakRacun("VRIJEME_RACUNA"))) Then _nedostajucaPolja.Add("- Vrijeme izdavanja (cbc:IssueTime)")

        If String.IsNullOrWhiteSpace(FormatDateValue(redakRacun("DATUM_PLACANJA"))) Then _nedostajucaPolja.Add("- Datum dospijeća (cbc:DueDate)")

        If String.IsNullOrWhiteSpace(DajString(redakRacun("VALUTA"))) Then _nedostajucaPolja.Add("- Valuta dokumenta (cbc:DocumentCurrencyCode)")

        ' Issuer data is checked on the company options, not on the row, so these checks give the
        ' same result for every document.
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.OIB) Then _nedostajucaPolja.Add("- OIB izdavatelja (cbc:PartyIdentification/ID)")
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.NazivTvrtke) Then _nedostajucaPolja.Add("- Naziv izdavatelja (cbc:RegistrationName)")
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.Adresa) Then _nedostajucaPolja.Add("- Adresa izdavatelja (cbc:StreetName)")
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.Sjediste) Then _nedostajucaPolja.Add("- Grad izdavatelja (cbc:CityName)")
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.Posta) Then _nedostajucaPolja.Add("- Poštanski broj izdavatelja (cbc:PostalZone)")
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.eRacuniCountryCode) Then _nedostajucaPolja.Add("- Država izdavatelja (cac:Country/cbc:IdentificationCode)")
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.eRacuniTaxSchemeId) Then _nedostajucaPolja.Add("- TaxScheme ID izdavatelja (cac:PartyTaxScheme/cbc:ID)")
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.OdgovornaOsoba) Then _nedostajucaPolja.Add("- Kontakt ime izdavatelja (cac:Contact/cbc:ID)")
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.Mail) Then _nedostajucaPolja.Add("- Kontakt e-mail izdavatelja (cac:Contact/cbc:ElectronicMail)")

        If String.IsNullOrWhiteSpace(DajString(redakRacun("OIB_PRIMATELJ"))) Then _nedostajucaPolja.Add("- OIB primatelja (cac:AccountingCustomerParty/cbc:EndpointID)")
        If String.IsNullOrWhiteSpace(DajString(redakRacun("NAZIV_PRIMATELJ"))) Then _nedostajucaPolja.Add("- Naziv primatelja (cbc:RegistrationName)")
        If String.IsNullOrWhiteSpace(DajString(redakRacun("ADRESA_PRIMATELJ"))) Then _nedostajucaPolja.Add("- Adresa primatelja (cbc:StreetName)")
        If String.IsNullOrWhiteSpace(DajString(redakRacun("SJEDISTE_PRIMATELJ"))) Then _nedostajucaPolja.Add("- Grad primatelja (cbc:CityName)")
        If String.IsNullOrWhiteSpace(DajString(redakRacun("POSTA_PRIMATELJ"))) Then _nedostajucaPolja.Add("- Poštanski broj primatelja (cbc:PostalZone)")

        If String.IsNullOrWhiteSpace(DajString(redakRacun("OperaterOIB"))) Then _nedostajucaPolja.Add("- Operater OIB (cac:SellerContact/cbc:ID)")
        If String.IsNullOrWhiteSpace(DajString(redakRacun("OperaterNaziv"))) Then _nedostajucaPolja.Add("- Operater naziv (cac:SellerContact/cbc:Name)")

        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.IBAN) Then _nedostajucaPolja.Add("- IBAN izdavatelja (cac:PayeeFinancialAccount/cbc:ID)")

        ' Model and reference are combined only for this emptiness check, so either part on its
        ' own is enough to pass.
        Dim modelZaValidaciju As String = String.Empty
        Dim modelVrijednost = DajString(redakRacun("MODEL")).Trim()
        ' The model is normalised to an HR prefix: hr01, HR01 and 01 all become HR01. Every hr or
        ' HR anywhere in the value is removed before the prefix is added.
        If modelVrijednost.Length > 0 Then modelVrijednost = "HR" & modelVrijednost.Replace("hr", String.Empty).Replace("HR", String.Empty).Trim()
        Dim pozivVrijednost = DajString(redakRacun("POZIV_NA_BROJ")).Trim()
        If modelVrijednost.Length > 0 Then modelZaValidaciju = modelVrijednost
        If pozivVrijednost.Length > 0 Then
            If modelZaValidaciju.Length > 0 Then modelZaValidaciju &= " "
            modelZaValidaciju &= pozivVrijednost
        End If

        If String.IsNullOrWhiteSpace(modelZaValidaciju) Then _nedostajucaPolja.Add("- Poziv na broj / model (cbc:PaymentID)")
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.eRacuniInvoiceOpisPlacanja) Then _nedostajucaPolja.Add("- Opis plaćanja (cbc:InstructionNote)")

        ' Having no article rows is reported once; otherwise every row is checked.
        If redoviArtikli Is Nothing OrElse redoviArtikli.Length = 0 Then
            _nedostajucaPolja.Add("- Nema stavki (cac:InvoiceLine)")
        Else
            For Each redakArtikal As DataRow In redoviArtikli
                ' The article rows must have the Naziv, unitCode, KPD2025, CategoryID and
                ' XMLReason columns. RBR, InvoicedQuantity, LineExtensionAmount, Cijena and
                ' POREZ_STOPA are checked with Contains first. Without RBR, the messages show a
                ' question mark as the line number.
                Dim rbr = If(redakArtikal.Table.Columns.Contains("RBR"), DajString(redakArtikal("RBR")), "?")

                If String.IsNullOrWhiteSpace(DajString(redakArtikal("Naziv"))) Then _nedostajucaPolja.Add($"- Stavka {rbr}: Naziv (cbc:Name)")
                If String.IsNullOrWhiteSpace(DajString(redakArtikal("unitCode"))) Then _nedostajucaPolja.Add($"- Stavka {rbr}: Jedinica mjere (cbc:InvoicedQuantity/@unitCode)")
                If String.IsNullOrWhiteSpace(DajString(redakArtikal("KPD2025"))) Then _nedostajucaPolja.Add($"- Stavka {rbr}: KPD2025 (cbc:ItemClassificationCode)")

                ' These three are reported only when the column exists and holds DBNull; a missing
                ' column is not reported.
                If redakArtikal.Table.Columns.Contains("InvoicedQuantity") AndAlso IsDBNull(redakArtikal("InvoicedQuantity")) Then _nedostajucaPolja.Add($"- Stavka {rbr}: Količina (cbc:InvoicedQuantity)")
                If redakArtikal.Table.Columns.Contains("LineExtensionAmount") AndAlso IsDBNull(redakArtikal("LineExtensionAmount")) Then _nedostajucaPolja.Add($"- Stavka {rbr}: Iznos bez poreza (cbc:LineExtensionAmount)")
                If redakArtikal.Table.Columns.Contains("Cijena") AndAlso IsDBNull(redakArtikal("Cijena")) Then _nedostajucaPolja.Add($"- Stavka {rbr}: Cijena (cbc:PriceAmount)")

                Dim sifraKategorije = DajString(redakArtikal("CategoryID")).Trim()
                If String.IsNullOrWhiteSpace(sifraKategorije) Then _nedostajucaPolja.Add($"- Stavka {rbr}: TaxCategory ID (cbc:ID)")

                Dim nedostajeStopa = False
                ' The tax rate is handled differently: a missing POREZ_STOPA column is reported
                ' the same way as a DBNull value.
                If redakArtikal.Table.Columns.Contains("POREZ_STOPA") Then
                    If IsDBNull(redakArtikal("POREZ_STOPA")) Then nedostajeStopa = True
                Else
                    nedostajeStopa = True
                End If
                If nedostajeStopa Then _nedostajucaPolja.Add($"- Stavka {rbr}: Porezna stopa (cbc:Percent)")

                ' Categories E and AE, compared ignoring case, also need an exemption reason in
                ' XMLReason.
                If sifraKategorije.Equals("E", StringComparison.OrdinalIgnoreCase) OrElse sifraKategorije.Equals("AE", StringComparison.OrdinalIgnoreCase) Then
                    If String.IsNullOrWhiteSpace(DajString(redakArtikal("XMLReason"))) Then _nedostajucaPolja.Add($"- Stavka {rbr}: Razlog oslobođenja (cbc:TaxExemptionReason)")
                End If
            Next
        End If

        Return _nedostajucaPolja
    End Function

    ''' <summary>
    ''' Returns the value as yyyy-MM-dd when its text parses as a date in the current culture,
    ''' otherwise Nothing. A DateTime value goes through its ToString and parses back.
    ''' </summary>
    Private Shared Function FormatDateValue(ByVal value As Object) As String
        If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing

        Dim datumVrijednost As DateTime
        Dim datumString = value.ToString()
        If DateTime.TryParse(datumString, datumVrijednost) Then
            Return datumVrijednost.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the value as HH:mm:ss, or Nothing when it is empty or unreadable. The exact formats
    ''' are tried first, so 7:05 becomes 07:05:00. Anything else falls back to a general parse, so a
    ''' full date and time yields its time part.
    ''' </summary>
    Private Shared Function FormatTimeValue(ByVal value As Object) As String
        If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing

        Dim vrijemeVrijednost As DateTime
        Dim vrijemeString = value.ToString().Trim()
        If vrijemeString.Length = 0 Then Return Nothing

        Dim formatPrijedlozi = New String() {"HH:mm:ss", "H:mm:ss", "HH:mm", "H:mm"}
        If DateTime.TryParseExact(vrijemeString, formatPrijedlozi, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, vrijemeVrijednost) Then
            Return vrijemeVrijednost.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End If

        If DateTime.TryParse(vrijemeString, vrijemeVrijednost) Then
            Return vrijemeVrijednost.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Raises PropertyChanged with the given property name. Every setter passes its own name, which
    ''' bindings match against the property.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
End Class
