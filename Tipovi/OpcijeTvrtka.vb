Imports System.ComponentModel
Imports System.Reflection
Imports System.Xml
Imports System.Data.SQLite

''' <summary>
''' Holds one company's options, exposes them to data binding through PropertyChanged, and stores
''' them as one XML string. SpremiSettings reads the public properties by reflection and writes each
''' writable property that has no attributes as an attribute of an Opcije element. It then appends
''' the nested document-entry and euro option objects and stores the XML either in the SQLite Opcije
''' row for the current company or in a file. UcitajOpcije and UcitajOpcijeFile fetch that XML and
''' pass it to UcitajXmlOpcije, which reverses the per-type conversions and fills in values that
''' older saves lack. Many flags keep a 0/1 Byte or Integer field behind a Boolean property. The
''' constructor registers the instance in bOpcijeTvrtka and creates the nested objects before any
''' load or save.
''' </summary>
Public Class OpcijeTvrtka
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every public writable property without attributes, including plain auto-properties like this
    ''' one, is saved by SpremiSettings under its own name and read back by UcitajXmlOpcije by the
    ''' same name. Renaming a property therefore orphans any value already stored under the old
    ''' name, and the property falls back to its initializer.
    ''' </summary>
    Public Property IzvodiBankaSelektiraniZiro As Integer = -1

    ''' <summary>
    ''' Plain auto-properties such as the KPR group raise no PropertyChanged when assigned. A
    ''' control bound to them only shows a new value after it reads the object again.
    ''' </summary>
    Public Property KPRNazivDjelatnosti As String = String.Empty
    Public Property KPRSifraDjelatnosti As String = String.Empty
    Public Property KPRPoduzetnik As String = String.Empty

    Public Property KPRAdresaPrebivalista As String = String.Empty
    Public Property KPRAdresaPoslovneJedinice As String = String.Empty
    Public Property KPRZaglavljeSvakaStranica As Boolean = False

    Public Property IspisOpciPodatci As Boolean = True

    Public Property PotpisDirektor As String = String.Empty
    Public Property SWIFT As String = String.Empty
    Public Property IBAN As String = String.Empty
    Public Property IBAN1 As String = String.Empty
    Public Property DevizniRacun As String = String.Empty
    Public Property Banka As String = String.Empty
    Public Property Ziro As String = String.Empty
    Public Property Banka1 As String = String.Empty
    Public Property Ziro1 As String = String.Empty
    Public Property Posta As String = String.Empty
    Public Property Kontakt As String = String.Empty
    Public Property Telefon As String = String.Empty
    Public Property Mobitel As String = String.Empty
    Public Property Fax As String = String.Empty
    Public Property Mail As String = String.Empty
    Public Property WEB As String = String.Empty
    Public Property OIB As String = String.Empty
    Public Property GLN As String = String.Empty
    Public Property MBS As String = String.Empty
    Public Property TemeljniKapital As String = String.Empty
    Public Property OdgovornaOsoba As String = String.Empty
    Public Property MB As String = String.Empty
    Public Property Dodatno As String = String.Empty
    Public Property Dodatno1 As String = String.Empty
    Public Property Sjediste As String = String.Empty
    Public Property Drzava As String = String.Empty
    Public Property Adresa As String = String.Empty
    ''' <summary>
    ''' DajPunuAdresu appends this value after Adresa, separated by a single space, but only when it
    ''' is non-empty.
    ''' </summary>
    Public Property AdresaKBR As String = String.Empty    ' PONOVO UNESENO ADRESA KUĆNI BJ. RAČUNA
    Public Property PDV_ID As String = String.Empty
    Public Property TrgovackiSud As String = String.Empty

    ''' <summary>
    ''' Saved through Decimal.ToOACurrency, which scales by 10,000 into a 64-bit integer. For
    ''' example, 150.75 is written as "1507500" and FromOACurrency restores 150.75; digits past the
    ''' fourth decimal place do not survive the round trip.
    ''' </summary>
    Public Property DnevniPolog As Decimal

    Public Property OdobrenjeNaslov As String = "Obavijest o knjiženju br."
    Public Property OdobrenjeBrojRacun As String = "Odobravamo Vas po računu br. ."
    Public Property OdobrenjeTekstPrije As String = String.Empty
    Public Property OdobrenjeTekstPoslije As String = String.Empty
    Public Property OdobrenjeTekstKupac As String = "Potvrda suglasnog knjiženja"
    Public Property OdobrenjeTekstOdgovornaOsoba As String = "Odobrio"

    ' GDPR Okviri
    Private _GDPR As Byte = 0
    ''' <summary>
    ''' The flag lives in a private Byte that is 0 or 1, and the getter reads only 1 as True. The
    ''' setter raises PropertyChanged on every assignment, even when the value does not change. Only
    ''' this Boolean form is persisted, as the text True or False.
    ''' </summary>
    Public Property GDPR As Boolean
        Get
            If _GDPR = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _GDPR = 1
            Else
                _GDPR = 0
            End If
            NotifyPropertyChanged("GDPR")
        End Set
    End Property

    Private _TvrtkaSidrenaCijena As Byte = 1
    ''' <summary>
    ''' The getter reads any nonzero Byte as True, so the default of 1 makes a new instance report
    ''' True until it is cleared.
    ''' </summary>
    Public Property TvrtkaSidrenaCijena As Boolean
        Get
            If _TvrtkaSidrenaCijena = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            ' Compares the requested value with the current Boolean view of the Byte. Assigning
            ' the value already held returns before any write, so no PropertyChanged is raised.
            If value = (_TvrtkaSidrenaCijena <> 0) Then Return
            If value Then
                _TvrtkaSidrenaCijena = 1
            Else
                _TvrtkaSidrenaCijena = 0
            End If
            NotifyPropertyChanged("TvrtkaSidrenaCijena")
        End Set
    End Property

    ''' <summary>
    ''' Date settings are saved with DateTime.ToBinary, which keeps the Kind together with the
    ''' ticks, and are restored with Date.FromBinary. If a stored value cannot be parsed, the load
    ''' skips it and this initializer stays in place.
    ''' </summary>
    Private _SidreneDatumPrimjene As Date = #11/17/2026#
    Public Property SidreneDatumPrimjene As Date
        Get
            Return _SidreneDatumPrimjene
        End Get
        Set(value As Date)
            If value <> _SidreneDatumPrimjene Then
                _SidreneDatumPrimjene = value
                NotifyPropertyChanged("SidreneDatumPrimjene")
            End If
        End Set
    End Property

    Private _SidreneReferentniDatum As Date = #9/10/2026#
    Public Property SidreneReferentniDatum As Date
        Get
            Return _SidreneReferentniDatum
        End Get
        Set(value As Date)
            If value <> _SidreneReferentniDatum Then
                _SidreneReferentniDatum = value
                NotifyPropertyChanged("SidreneReferentniDatum")
            End If
        End Set
    End Property

    ''' <summary>
    ''' All Sidrene properties from here on use the same guard: the setter returns before assigning
    ''' when the new value equals the stored one. PropertyChanged therefore fires only for real
    ''' changes, which keeps bound views from refreshing on repeated writes.
    ''' </summary>
    Private _SidreneIzvozOmogucen As Boolean = False
    Public Property SidreneIzvozOmogucen As Boolean
        Get
            Return _SidreneIzvozOmogucen
        End Get
        Set(value As Boolean)
            If _SidreneIzvozOmogucen = value Then Return
            _SidreneIzvozOmogucen = value
            NotifyPropertyChanged("SidreneIzvozOmogucen")
        End Set
    End Property

    ''' <summary>
    ''' Stored and persisted as a plain Int32 with no range check; any integer passes through the
    ''' setter unchanged.
    ''' </summary>
    Private _SidreneFormat As Integer = 0
    Public Property SidreneFormat As Integer
        Get
            Return _SidreneFormat
        End Get
        Set(value As Integer)
            If _SidreneFormat = value Then Return
            _SidreneFormat = value
            NotifyPropertyChanged("SidreneFormat")
        End Set
    End Property

    ''' <summary>
    ''' VB string equality treats Nothing and an empty string as equal. Assigning Nothing while the
    ''' field is empty, or the other way round, returns early and raises nothing.
    ''' </summary>
    Private _SidreneDirektorijIzvoza As String = String.Empty
    Public Property SidreneDirektorijIzvoza As String
        Get
            Return _SidreneDirektorijIzvoza
        End Get
        Set(value As String)
            If (_SidreneDirektorijIzvoza = value) Then Return
            _SidreneDirektorijIzvoza = value
            NotifyPropertyChanged("SidreneDirektorijIzvoza")
        End Set
    End Property

    Private _SidreneDirektorijArhive As String = String.Empty
    Public Property SidreneDirektorijArhive As String
        Get
            Return _SidreneDirektorijArhive
        End Get
        Set(value As String)
            If (_SidreneDirektorijArhive = value) Then Return
            _SidreneDirektorijArhive = value
            NotifyPropertyChanged("SidreneDirektorijArhive")
        End Set
    End Property

    Private _SidreneOblikObjekta As String = String.Empty
    Public Property SidreneOblikObjekta As String
        Get
            Return _SidreneOblikObjekta
        End Get
        Set(value As String)
            If (_SidreneOblikObjekta = value) Then Return
            _SidreneOblikObjekta = value
            NotifyPropertyChanged("SidreneOblikObjekta")
        End Set
    End Property

    Private _SidreneOznakaObjekta As String = String.Empty
    Public Property SidreneOznakaObjekta As String
        Get
            Return _SidreneOznakaObjekta
        End Get
        Set(value As String)
            If (_SidreneOznakaObjekta = value) Then Return
            _SidreneOznakaObjekta = value
            NotifyPropertyChanged("SidreneOznakaObjekta")
        End Set
    End Property

    Private _SidreneAdresaObjekta As String = String.Empty
    Public Property SidreneAdresaObjekta As String
        Get
            Return _SidreneAdresaObjekta
        End Get
        Set(value As String)
            If (_SidreneAdresaObjekta = value) Then Return
            _SidreneAdresaObjekta = value
            NotifyPropertyChanged("SidreneAdresaObjekta")
        End Set
    End Property

    ''' <summary>
    ''' Integer code with no range check; it is saved as an Int32 attribute and loaded back with
    ''' CInt.
    ''' </summary>
    Private _SidreneNacinObjave As Integer = 0
    Public Property SidreneNacinObjave As Integer
        Get
            Return _SidreneNacinObjave
        End Get
        Set(value As Integer)
            If _SidreneNacinObjave = value Then Return
            _SidreneNacinObjave = value
            NotifyPropertyChanged("SidreneNacinObjave")
        End Set
    End Property

    Private _SidreneJavniUrl As String = String.Empty
    Public Property SidreneJavniUrl As String
        Get
            Return _SidreneJavniUrl
        End Get
        Set(value As String)
            If (_SidreneJavniUrl = value) Then Return
            _SidreneJavniUrl = value
            NotifyPropertyChanged("SidreneJavniUrl")
        End Set
    End Property

    Private _SidrenePosluzitelj As String = String.Empty
    Public Property SidrenePosluzitelj As String
        Get
            Return _SidrenePosluzitelj
        End Get
        Set(value As String)
            If (_SidrenePosluzitelj = value) Then Return
            _SidrenePosluzitelj = value
            NotifyPropertyChanged("SidrenePosluzitelj")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 22 and accepts any Int32 without validation, so 0 or a negative number is stored
    ''' and saved as given.
    ''' </summary>
    Private _SidrenePort As Integer = 22
    Public Property SidrenePort As Integer
        Get
            Return _SidrenePort
        End Get
        Set(value As Integer)
            If _SidrenePort = value Then Return
            _SidrenePort = value
            NotifyPropertyChanged("SidrenePort")
        End Set
    End Property

    Private _SidreneUdaljenaPutanja As String = String.Empty
    Public Property SidreneUdaljenaPutanja As String
        Get
            Return _SidreneUdaljenaPutanja
        End Get
        Set(value As String)
            If (_SidreneUdaljenaPutanja = value) Then Return
            _SidreneUdaljenaPutanja = value
            NotifyPropertyChanged("SidreneUdaljenaPutanja")
        End Set
    End Property

    Private _SidreneKorisnik As String = String.Empty
    Public Property SidreneKorisnik As String
        Get
            Return _SidreneKorisnik
        End Get
        Set(value As String)
            If (_SidreneKorisnik = value) Then Return
            _SidreneKorisnik = value
            NotifyPropertyChanged("SidreneKorisnik")
        End Set
    End Property

    ''' <summary>
    ''' This name is not among the four string properties that SpremiSettings passes through
    ''' Encoder. Its value is written to the XML exactly as held.
    ''' </summary>
    Private _SidreneReferencaVjerodajnice As String = String.Empty
    Public Property SidreneReferencaVjerodajnice As String
        Get
            Return _SidreneReferencaVjerodajnice
        End Get
        Set(value As String)
            If (_SidreneReferencaVjerodajnice = value) Then Return
            _SidreneReferencaVjerodajnice = value
            NotifyPropertyChanged("SidreneReferencaVjerodajnice")
        End Set
    End Property

    Private _SidreneAutomatskaIzrada As Boolean = False
    Public Property SidreneAutomatskaIzrada As Boolean
        Get
            Return _SidreneAutomatskaIzrada
        End Get
        Set(value As Boolean)
            If _SidreneAutomatskaIzrada = value Then Return
            _SidreneAutomatskaIzrada = value
            NotifyPropertyChanged("SidreneAutomatskaIzrada")
        End Set
    End Property

    ''' <summary>
    ''' Saved through ToBinary like the other Date options, so the full date and time, not only the
    ''' time of day, round-trips through the XML.
    ''' </summary>
    Private _SidreneVrijemeIzrade As Date = #1/1/2000 7:30:00 AM#
    Public Property SidreneVrijemeIzrade As Date
        Get
            Return _SidreneVrijemeIzrade
        End Get
        Set(value As Date)
            If value <> _SidreneVrijemeIzrade Then
                _SidreneVrijemeIzrade = value
                NotifyPropertyChanged("SidreneVrijemeIzrade")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Monday to Friday default to True and the weekend days to False. Each day is a separate
    ''' Boolean that is saved and loaded under its own attribute name.
    ''' </summary>
    Private _SidreneRadniPonedjeljak As Boolean = True
    Public Property SidreneRadniPonedjeljak As Boolean
        Get
            Return _SidreneRadniPonedjeljak
        End Get
        Set(value As Boolean)
            If _SidreneRadniPonedjeljak = value Then Return
            _SidreneRadniPonedjeljak = value
            NotifyPropertyChanged("SidreneRadniPonedjeljak")
        End Set
    End Property

    Private _SidreneRadniUtorak As Boolean = True
    Public Property SidreneRadniUtorak As Boolean
        Get
            Return _SidreneRadniUtorak
        End Get
        Set(value As Boolean)
            If _SidreneRadniUtorak = value Then Return
            _SidreneRadniUtorak = value
            NotifyPropertyChanged("SidreneRadniUtorak")
        End Set
    End Property

    Private _SidreneRadniSrijeda As Boolean = True
    Public Property SidreneRadniSrijeda As Boolean
        Get
            Return _SidreneRadniSrijeda
        End Get
        Set(value As Boolean)
            If _SidreneRadniSrijeda = value Then Return
            _SidreneRadniSrijeda = value
            NotifyPropertyChanged("SidreneRadniSrijeda")
        End Set
    End Property

    Private _SidreneRadniCetvrtak As Boolean = True
    Public Property SidreneRadniCetvrtak As Boolean
        Get
            Return _SidreneRadniCetvrtak
        End Get
        Set(value As Boolean)
            If _SidreneRadniCetvrtak = value Then Return
            _SidreneRadniCetvrtak = value
            NotifyPropertyChanged("SidreneRadniCetvrtak")
        End Set
    End Property

    Private _SidreneRadniPetak As Boolean = True
    Public Property SidreneRadniPetak As Boolean
        Get
            Return _SidreneRadniPetak
        End Get
        Set(value As Boolean)
            If _SidreneRadniPetak = value Then Return
            _SidreneRadniPetak = value
            NotifyPropertyChanged("SidreneRadniPetak")
        End Set
    End Property

    Private _SidreneRadniSubota As Boolean = False
    Public Property SidreneRadniSubota As Boolean
        Get
            Return _SidreneRadniSubota
        End Get
        Set(value As Boolean)
            If _SidreneRadniSubota = value Then Return
            _SidreneRadniSubota = value
            NotifyPropertyChanged("SidreneRadniSubota")
        End Set
    End Property

    Private _SidreneRadniNedjelja As Boolean = False
    Public Property SidreneRadniNedjelja As Boolean
        Get
            Return _SidreneRadniNedjelja
        End Get
        Set(value As Boolean)
            If _SidreneRadniNedjelja = value Then Return
            _SidreneRadniNedjelja = value
            NotifyPropertyChanged("SidreneRadniNedjelja")
        End Set
    End Property

    ''' <summary>
    ''' Free text that this class neither parses nor validates; it is persisted as a raw attribute
    ''' string.
    ''' </summary>
    Private _SidreneIznimkeKalendara As String = String.Empty
    Public Property SidreneIznimkeKalendara As String
        Get
            Return _SidreneIznimkeKalendara
        End Get
        Set(value As String)
            If (_SidreneIznimkeKalendara = value) Then Return
            _SidreneIznimkeKalendara = value
            NotifyPropertyChanged("SidreneIznimkeKalendara")
        End Set
    End Property

    Private _SidreneRacunaloIzvrsitelj As String = String.Empty
    Public Property SidreneRacunaloIzvrsitelj As String
        Get
            Return _SidreneRacunaloIzvrsitelj
        End Get
        Set(value As String)
            If (_SidreneRacunaloIzvrsitelj = value) Then Return
            _SidreneRacunaloIzvrsitelj = value
            NotifyPropertyChanged("SidreneRacunaloIzvrsitelj")
        End Set
    End Property

    ''' <summary>
    ''' The local archive period defaults to 365 and the web period to 30; neither setter clamps the
    ''' value, so zero or a negative count is kept.
    ''' </summary>
    Private _SidreneArhivaLokalnoDana As Integer = 365
    Public Property SidreneArhivaLokalnoDana As Integer
        Get
            Return _SidreneArhivaLokalnoDana
        End Get
        Set(value As Integer)
            If _SidreneArhivaLokalnoDana = value Then Return
            _SidreneArhivaLokalnoDana = value
            NotifyPropertyChanged("SidreneArhivaLokalnoDana")
        End Set
    End Property

    Private _SidreneArhivaWebDana As Integer = 30
    Public Property SidreneArhivaWebDana As Integer
        Get
            Return _SidreneArhivaWebDana
        End Get
        Set(value As Integer)
            If _SidreneArhivaWebDana = value Then Return
            _SidreneArhivaWebDana = value
            NotifyPropertyChanged("SidreneArhivaWebDana")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True; like the other Sidrene flags, it notifies only when the value actually
    ''' changes.
    ''' </summary>
    Private _SidreneUpozoriNeuspjeh As Boolean = True
    Public Property SidreneUpozoriNeuspjeh As Boolean
        Get
            Return _SidreneUpozoriNeuspjeh
        End Get
        Set(value As Boolean)
            If _SidreneUpozoriNeuspjeh = value Then Return
            _SidreneUpozoriNeuspjeh = value
            NotifyPropertyChanged("SidreneUpozoriNeuspjeh")
        End Set
    End Property

    ''' <summary>
    ''' Unlike the Sidrene setters, this one has no equality check, so it raises PropertyChanged
    ''' even when the same number is assigned again.
    ''' </summary>
    Private _PopisFakturaPrikazBroj As Integer = 1
    Public Property PopisFakturaPrikazBroj As Integer
        Get
            Return _PopisFakturaPrikazBroj
        End Get
        Set(value As Integer)
            _PopisFakturaPrikazBroj = value
            NotifyPropertyChanged("PopisFakturaPrikazBroj")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 1, so the getter reports True; only a field value of exactly 1 reads as True,
    ''' and every set notifies.
    ''' </summary>
    Private _FakturaPonudaKomentar As Byte = 1
    Public Property FakturaPonudaKomentar As Boolean
        Get
            If _FakturaPonudaKomentar = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _FakturaPonudaKomentar = 1
            Else
                _FakturaPonudaKomentar = 0
            End If
            NotifyPropertyChanged("FakturaPonudaKomentar")
        End Set
    End Property

    ''' <summary>
    ''' With no initializer, the Byte starts at 0 and the property reads False until it is set.
    ''' </summary>
    Private _FakturaPonudaPozivNaBroj As Byte
    Public Property FakturaPonudaPozivNaBroj As Boolean
        Get
            If _FakturaPonudaPozivNaBroj = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _FakturaPonudaPozivNaBroj = 1
            Else
                _FakturaPonudaPozivNaBroj = 0
            End If
            NotifyPropertyChanged("FakturaPonudaPozivNaBroj")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to "HR" and is assigned without trimming or validation; every set raises
    ''' PropertyChanged.
    ''' </summary>
    Private _ModelPozivBroj As String = "HR"
    Public Property ModelPozivBroj As String
        Get
            Return _ModelPozivBroj
        End Get
        Set(value As String)

            _ModelPozivBroj = value

            NotifyPropertyChanged("ModelPozivBroj")
        End Set
    End Property


    ''' <summary>
    ''' Both OdgodaNula flags default to 1 (True) and use the 0/1 Byte pattern, notifying on every
    ''' assignment.
    ''' </summary>
    Private _FakturaPonudaOdgodaNula As Byte = 1
    Public Property FakturaPonudaOdgodaNula As Boolean
        Get
            If _FakturaPonudaOdgodaNula = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _FakturaPonudaOdgodaNula = 1
            Else
                _FakturaPonudaOdgodaNula = 0
            End If
            NotifyPropertyChanged("FakturaPonudaOdgodaNula")
        End Set
    End Property

    Private _FakturaDostavnicaOdgodaNula As Byte = 1
    Public Property FakturaDostavnicaOdgodaNula As Boolean
        Get
            If _FakturaDostavnicaOdgodaNula = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _FakturaDostavnicaOdgodaNula = 1
            Else
                _FakturaDostavnicaOdgodaNula = 0
            End If
            NotifyPropertyChanged("FakturaDostavnicaOdgodaNula")
        End Set
    End Property


    ''' <summary>
    ''' The delivery-note comment flag and its Zbirno variant both default to True and are persisted
    ''' separately.
    ''' </summary>
    Private _FakturaDostavnicaKomentar As Byte = 1
    Public Property FakturaDostavnicaKomentar As Boolean
        Get
            If _FakturaDostavnicaKomentar = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _FakturaDostavnicaKomentar = 1
            Else
                _FakturaDostavnicaKomentar = 0
            End If
            NotifyPropertyChanged("FakturaDostavnicaKomentar")
        End Set
    End Property

    Private _FakturaDostavnicaKomentarZbirno As Byte = 1
    Public Property FakturaDostavnicaKomentarZbirno As Boolean
        Get
            If _FakturaDostavnicaKomentarZbirno = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _FakturaDostavnicaKomentarZbirno = 1
            Else
                _FakturaDostavnicaKomentarZbirno = 0
            End If
            NotifyPropertyChanged("FakturaDostavnicaKomentarZbirno")
        End Set
    End Property

    ''' <summary>
    ''' The decimal-count setters raise no PropertyChanged and accept any Byte from 0 to 255, so a
    ''' bound view does not refresh when one of them changes.
    ''' </summary>
    Private _FakturaKolicinaDecimala As Byte = 2
    Public Property FakturaKolicinaDecimala As Byte
        Get
            Return _FakturaKolicinaDecimala
        End Get
        Set(value As Byte)
            _FakturaKolicinaDecimala = value
        End Set
    End Property

    Private _FakturaCijenaDecimala As Byte = 2
    Public Property FakturaCijenaDecimala As Byte
        Get
            Return _FakturaCijenaDecimala
        End Get
        Set(value As Byte)
            _FakturaCijenaDecimala = value
        End Set
    End Property

    ''' <summary>
    ''' If a loaded XML string has no FakturaIznosiDecimala attribute, UcitajXmlOpcije overwrites
    ''' this with FakturaCijenaDecimala, so older saves inherit the price precision instead of this
    ''' default of 2.
    ''' </summary>
    Private _FakturaIznosiDecimala As Byte = 2
    Public Property FakturaIznosiDecimala As Byte
        Get
            Return _FakturaIznosiDecimala
        End Get
        Set(value As Byte)
            _FakturaIznosiDecimala = value
        End Set
    End Property

    ''' <summary>
    ''' Has no initializer, so it starts False. The getter treats any nonzero Byte as True, and the
    ''' setter writes 0 or 1 without notifying.
    ''' </summary>
    Private _FakturaNabCijenaExcel As Byte
    Public Property FakturaNabCijenaExcel As Boolean
        Get
            If _FakturaNabCijenaExcel = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _FakturaNabCijenaExcel = 1
            Else
                _FakturaNabCijenaExcel = 0
            End If
        End Set
    End Property

    Private _FakturaNabCijenaExcelMetoda As Byte = 1
    Public Property FakturaNabCijenaExcelMetoda As Boolean
        Get
            If _FakturaNabCijenaExcelMetoda = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _FakturaNabCijenaExcelMetoda = 1
            Else
                _FakturaNabCijenaExcelMetoda = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True; the setter does not raise PropertyChanged.
    ''' </summary>
    Private _FakturaIspisFiskal As Byte = 1
    Public Property FakturaIspisFiskal As Boolean
        Get
            If _FakturaIspisFiskal = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _FakturaIspisFiskal = 1
            Else
                _FakturaIspisFiskal = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' The six business-unit name and device-number strings are plain auto-properties; they are
    ''' saved as text and raise no change notification.
    ''' </summary>
    Public Property FakturaNazivPoslovneVeleprodaja As String = String.Empty
    Public Property FakturaNazivPoslovneMaloprodaja As String = String.Empty
    Public Property FakturaNazivPoslovnePredujmovi As String = String.Empty
    Public Property FakturaBrojUredjajaVeleprodaja As String = String.Empty
    Public Property FakturaBrojUredjajaMaloprodaja As String = String.Empty
    Public Property FakturaBrojUredjajaPredujmovi As String = String.Empty

    ''' <summary>
    ''' Persisted as Byte, so UcitajXmlOpcije converts it with CByte. A stored value outside 0 to
    ''' 255 throws inside the per-attribute Try and leaves this default in place.
    ''' </summary>
    Public Property NumeriranjeRacuna As Byte = 0
    Public Property FiskalizacijaSeparator As String = "/"
    ''' <summary>
    ''' The angle-bracket tokens are kept as literal text; nothing in this class replaces them.
    ''' </summary>
    Public Property NumeriranjeCustomString As String = "<BBB>/<GGGG>"
    Public Property NumeriranjeStart As Integer = 1
    Public Property NumeriranjeInterval As Byte = 0 ' NEMA INTERVALA !!!

    ''' <summary>
    ''' Defaults to True and does not notify on change.
    ''' </summary>
    Private _FakturaIspisSatMinuta As Byte = 1
    Public Property FakturaIspisSatMinuta As Boolean
        Get
            If _FakturaIspisSatMinuta = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _FakturaIspisSatMinuta = 1
            Else
                _FakturaIspisSatMinuta = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter assigns and notifies unconditionally, with no equality guard, so reassigning the
    ''' same date still raises PropertyChanged.
    ''' </summary>
    Private _FiskalizacijaPocetakNumeracijaDatum As DateTime = #4/1/2013#
    Public Property FiskalizacijaPocetakNumeracijaDatum As Date
        Get
            Return _FiskalizacijaPocetakNumeracijaDatum
        End Get
        Set(value As Date)
            _FiskalizacijaPocetakNumeracijaDatum = value
            NotifyPropertyChanged("FiskalizacijaPocetakNumeracijaDatum")
        End Set
    End Property

    ''' <summary>
    ''' The four fiscal-numbering Booleans default to False and raise PropertyChanged on every
    ''' assignment.
    ''' </summary>
    Private _FiskalizacijaPocetakNumeracijaOdJedan As Boolean
    Public Property FiskalizacijaPocetakNumeracijaOdJedan As Boolean
        Get
            Return _FiskalizacijaPocetakNumeracijaOdJedan
        End Get
        Set(value As Boolean)
            _FiskalizacijaPocetakNumeracijaOdJedan = value
            NotifyPropertyChanged("FiskalizacijaPocetakNumeracijaOdJedan")
        End Set
    End Property

    Private _FiskalizacijaNumeracijaMaloprodaja As Boolean
    Public Property FiskalizacijaNumeracijaMaloprodaja As Boolean
        Get
            Return _FiskalizacijaNumeracijaMaloprodaja
        End Get
        Set(value As Boolean)
            _FiskalizacijaNumeracijaMaloprodaja = value
            NotifyPropertyChanged("FiskalizacijaNumeracijaMaloprodaja")
        End Set
    End Property

    Private _FiskalizacijaNumeracijaVeleprodaja As Boolean
    Public Property FiskalizacijaNumeracijaVeleprodaja As Boolean
        Get
            Return _FiskalizacijaNumeracijaVeleprodaja
        End Get
        Set(value As Boolean)
            _FiskalizacijaNumeracijaVeleprodaja = value
            NotifyPropertyChanged("FiskalizacijaNumeracijaVeleprodaja")
        End Set
    End Property

    Private _FiskalizacijaNumeracijaAvans As Boolean
    Public Property FiskalizacijaNumeracijaAvans As Boolean
        Get
            Return _FiskalizacijaNumeracijaAvans
        End Get
        Set(value As Boolean)
            _FiskalizacijaNumeracijaAvans = value
            NotifyPropertyChanged("FiskalizacijaNumeracijaAvans")
        End Set
    End Property

    ''' <summary>
    ''' The initial 2.2 is persisted as OA currency, "22000".
    ''' </summary>
    Private _FiskalQRWidth As Decimal = CDec(2.2)
    Public Property FiskalQRWidth As Decimal
        Get
            Return _FiskalQRWidth
        End Get
        Set(value As Decimal)
            ' Widths below 2 are raised to 2, and anything else is kept. For example, 1.5 becomes
            ' 2 and 2.2 stays 2.2. This also applies when the value arrives through
            ' UcitajXmlOpcije, because loading goes through this setter.
            If (value < CDec(2)) Then
                _FiskalQRWidth = 2
            Else
                _FiskalQRWidth = value
            End If
            NotifyPropertyChanged("FiskalQRWidth")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True; only a field value of exactly 1 reads as True, and the setter does not
    ''' notify.
    ''' </summary>
    Private _DnevniUtrzakDonos As Byte = 1
    Public Property DnevniUtrzakDonos As Boolean
        Get
            If _DnevniUtrzakDonos = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _DnevniUtrzakDonos = 1
            Else
                _DnevniUtrzakDonos = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' The template text is stored as given; the angle-bracket tokens are not substituted anywhere
    ''' in this class.
    ''' </summary>
    Public Property DodajUArtikalNazivTekst As String = "Rata <RATA>/<RATA_UKUPNO>"


    ''' <summary>
    ''' The five DokumentUnos flags follow the 0/1 Byte pattern and notify on every set. Rabat, Rbr
    ''' and Popust default to True; MjernaJedinica and NabavnaCijena default to False.
    ''' </summary>
    Private _DokumentUnosRabat As Byte = 1
    Public Property DokumentUnosRabat As Boolean
        Get
            If _DokumentUnosRabat = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _DokumentUnosRabat = 1
            Else
                _DokumentUnosRabat = 0
            End If
            NotifyPropertyChanged("DokumentUnosRabat")
        End Set
    End Property

    Private _DokumentUnosMjernaJedinica As Byte = 0
    Public Property DokumentUnosMjernaJedinica As Boolean
        Get
            If _DokumentUnosMjernaJedinica = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _DokumentUnosMjernaJedinica = 1
            Else
                _DokumentUnosMjernaJedinica = 0
            End If
            NotifyPropertyChanged("DokumentUnosMjernaJedinica")
        End Set
    End Property

    Private _DokumentUnosNabavnaCijena As Byte = 0
    Public Property DokumentUnosNabavnaCijena As Boolean
        Get
            If _DokumentUnosNabavnaCijena = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _DokumentUnosNabavnaCijena = 1
            Else
                _DokumentUnosNabavnaCijena = 0
            End If
            NotifyPropertyChanged("DokumentUnosNabavnaCijena")
        End Set
    End Property

    Private _DokumentUnosRbr As Byte = 1
    Public Property DokumentUnosRbr As Boolean
        Get
            If _DokumentUnosRbr = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _DokumentUnosRbr = 1
            Else
                _DokumentUnosRbr = 0
            End If
            NotifyPropertyChanged("DokumentUnosRbr")
        End Set
    End Property

    Private _DokumentUnosPopust As Byte = 1
    Public Property DokumentUnosPopust As Boolean
        Get
            If _DokumentUnosPopust = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _DokumentUnosPopust = 1
            Else
                _DokumentUnosPopust = 0
            End If
            NotifyPropertyChanged("DokumentUnosPopust")
        End Set
    End Property


    ' --------- NE MOŽE SE PROPERTY BIND-ATI S XPO DTB-OM !!!! 
    Private _OtpremnicaAtikliDodatno As DokumentUnosDodatno
    ''' <summary>
    ''' Because of the Category attribute, the reflection loops in SpremiSettings and
    ''' UcitajXmlOpcije skip this property. The object is instead written and read by its own
    ''' WriteXml and ReadXml under the name "OtpremnicaAtikliDodatno". Setting it to Nothing makes
    ''' both routines skip that section.
    ''' </summary>
    <Category("Opcija")>
    Public Property OtpremnicaAtikliDodatno As DokumentUnosDodatno
        Get
            Return _OtpremnicaAtikliDodatno
        End Get
        Set(value As DokumentUnosDodatno)
            _OtpremnicaAtikliDodatno = value
        End Set
    End Property

    Private _FakturaAtikliDodatno As DokumentUnosDodatno
    ''' <summary>
    ''' Excluded from the reflection loop by its attribute and persisted through WriteXml and
    ''' ReadXml under "FakturaAtikliDodatno". The constructor creates it, so it is non-null unless
    ''' it is replaced with Nothing.
    ''' </summary>
    <Category("Opcija")>
    Public Property FakturaAtikliDodatno As DokumentUnosDodatno
        Get
            Return _FakturaAtikliDodatno
        End Get
        Set(value As DokumentUnosDodatno)
            _FakturaAtikliDodatno = value
        End Set
    End Property

    Private _PonudaAtikliDodatno As DokumentUnosDodatno
    ''' <summary>
    ''' Persisted the same way as the other two entry objects, under "PonudaAtikliDodatno".
    ''' </summary>
    <Category("Opcija")>
    Public Property PonudaAtikliDodatno As DokumentUnosDodatno
        Get
            Return _PonudaAtikliDodatno
        End Get
        Set(value As DokumentUnosDodatno)
            _PonudaAtikliDodatno = value
        End Set
    End Property

    ' ------- NE MOŽE SE PROPERTY BIND-ATI S XPO DTB-OM !!!! 

    <Category("Opcija")>
    Public Property EuroRujanOpcije As OpcijeEuro

    ''' <summary>
    ''' Defaults to True; the setter writes 0 or 1 without notifying.
    ''' </summary>
    Private _StriktnoRacunanje As Byte = 1
    Public Property StriktnoRacunanje As Boolean
        Get
            If _StriktnoRacunanje = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _StriktnoRacunanje = 1
            Else
                _StriktnoRacunanje = 0
            End If
        End Set
    End Property

    ' 0 - Parni broj, 1 - Komercijalno zaokruživanje
    Public Property NacinZaokruzivanje As Byte = 1

    ''' <summary>
    ''' Maps the stored Byte to a .NET rounding mode: 0 gives ToEven and any other value gives
    ''' AwayFromZero. For example, rounding 2.345 to two places yields 2.34 under ToEven and 2.35
    ''' under AwayFromZero. Being read-only and attributed, it is never saved; only
    ''' NacinZaokruzivanje is.
    ''' </summary>
    <Category("Opcija")>
    Public ReadOnly Property ZaokruzivanjeDecimala As MidpointRounding
        Get
            If (NacinZaokruzivanje = 0) Then
                Return MidpointRounding.ToEven
            Else
                Return MidpointRounding.AwayFromZero
            End If
        End Get
    End Property

    ''' <summary>
    ''' The SamoAktivni flags for items and services default to True; the getters treat any nonzero
    ''' Byte as True.
    ''' </summary>
    Private _ArtikliSamoAktivniSifrarnik As Byte = 1
    Public Property ArtikliSamoAktivniSifrarnik As Boolean
        Get
            If _ArtikliSamoAktivniSifrarnik = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _ArtikliSamoAktivniSifrarnik = 1
            Else
                _ArtikliSamoAktivniSifrarnik = 0
            End If
        End Set
    End Property

    Private _ArtikliSamoAktivniUnos As Byte = 1
    Public Property ArtikliSamoAktivniUnos As Boolean
        Get
            If _ArtikliSamoAktivniUnos = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _ArtikliSamoAktivniUnos = 1
            Else
                _ArtikliSamoAktivniUnos = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' The prefixes include a trailing space, so a generated code begins with the prefix text
    ''' followed by that space.
    ''' </summary>
    Public Property AutoSifraArtikliPrefiks As String = "ROB "
    Public Property AutoSifraUslugePrefiks As String = "USL "
    Public Property AutoSifraArtikliSufiks As String = String.Empty
    Public Property AutoSifraUslugeSufiks As String = String.Empty

    ''' <summary>
    ''' Stored and persisted as a Byte, with no mapping of its values in this class.
    ''' </summary>
    Public Property AutoSifreNacin As Byte = 0

    ''' <summary>
    ''' The six KPD show and update flags for invoice, offer and delivery-note entry all default to
    ''' False. They read any nonzero Byte as True and do not notify.
    ''' </summary>
    Private _UnosFakturePrikazKPD As Byte = 0
    Public Property UnosFakturePrikazKPD As Boolean
        Get
            If _UnosFakturePrikazKPD = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _UnosFakturePrikazKPD = 1
            Else
                _UnosFakturePrikazKPD = 0
            End If
        End Set
    End Property

    Private _UnosFaktureAzuriraKPD As Byte = 0
    Public Property UnosFaktureAzuriraKPD As Boolean
        Get
            If _UnosFaktureAzuriraKPD = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _UnosFaktureAzuriraKPD = 1
            Else
                _UnosFaktureAzuriraKPD = 0
            End If
        End Set
    End Property

    Private _UnosPonudePrikazKPD As Byte = 0
    Public Property UnosPonudePrikazKPD As Boolean
        Get
            If _UnosPonudePrikazKPD = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _UnosPonudePrikazKPD = 1
            Else
                _UnosPonudePrikazKPD = 0
            End If
        End Set
    End Property

    Private _UnosPonudeAzuriraKPD As Byte = 0
    Public Property UnosPonudeAzuriraKPD As Boolean
        Get
            If _UnosPonudeAzuriraKPD = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _UnosPonudeAzuriraKPD = 1
            Else
                _UnosPonudeAzuriraKPD = 0
            End If
        End Set
    End Property

    Private _UnosOtpremnicePrikazKPD As Byte = 0
    Public Property UnosOtpremnicePrikazKPD As Boolean
        Get
            If _UnosOtpremnicePrikazKPD = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _UnosOtpremnicePrikazKPD = 1
            Else
                _UnosOtpremnicePrikazKPD = 0
            End If
        End Set
    End Property

    Private _UnosOtpremniceAzuriraKPD As Byte = 0
    Public Property UnosOtpremniceAzuriraKPD As Boolean
        Get
            If _UnosOtpremniceAzuriraKPD = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _UnosOtpremniceAzuriraKPD = 1
            Else
                _UnosOtpremniceAzuriraKPD = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Has no initializer, so it starts False; it is persisted through its Boolean form.
    ''' </summary>
    Private _UracunajOvisneUNabavnuCijenu As Byte
    Public Property UracunajOvisneUNabavnuCijenu As Boolean
        Get
            If _UracunajOvisneUNabavnuCijenu = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _UracunajOvisneUNabavnuCijenu = 1
            Else
                _UracunajOvisneUNabavnuCijenu = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Service price precision defaults to 2 and, like the other decimal settings, is a Byte with
    ''' no cap and no notification.
    ''' </summary>
    Private _UslugeCijenaDecimala As Byte = 2
    Public Property UslugeCijenaDecimala As Byte
        Get
            Return _UslugeCijenaDecimala
        End Get
        Set(value As Byte)
            _UslugeCijenaDecimala = value
        End Set
    End Property

    Private _UslugeSamoAktivniSifrarnik As Byte = 1
    Public Property UslugeSamoAktivniSifrarnik As Boolean
        Get
            If _UslugeSamoAktivniSifrarnik = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _UslugeSamoAktivniSifrarnik = 1
            Else
                _UslugeSamoAktivniSifrarnik = 0
            End If
        End Set
    End Property

    Private _UslugeSamoAktivniUnos As Byte = 1
    Public Property UslugeSamoAktivniUnos As Boolean
        Get
            If _UslugeSamoAktivniUnos = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _UslugeSamoAktivniUnos = 1
            Else
                _UslugeSamoAktivniUnos = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' These are kept as Integers; only PartneriNazivUnique below also has a Boolean view.
    ''' </summary>
    Public Property UslugeNazivUnique As Integer = 1
    Public Property ArtikliNazivUnique As Integer = 1

    Private _RacunRokPlacanja As Integer
    Public Property RacunRokPlacanja As Integer
        Get
            Return _RacunRokPlacanja
        End Get
        Set(value As Integer)
            _RacunRokPlacanja = value
            NotifyPropertyChanged("RacunRokPlacanja")
        End Set
    End Property

    ''' <summary>
    ''' The Integer form is what gets persisted. The Boolean view below carries an attribute and is
    ''' skipped by the XML routines.
    ''' </summary>
    Public Property PartneriNazivUnique As Integer

    ''' <summary>
    ''' The getter treats any nonzero value as True. The setter writes the auto-property's implicit
    ''' field _PartneriNazivUnique directly, so the Integer always ends up 0 or 1 after a Boolean
    ''' write and no change notification is raised.
    ''' </summary>
    <Category("Opcija")>
    Public Property PartneriNazivUniqueBool As Boolean
        Get
            If PartneriNazivUnique = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _PartneriNazivUnique = 1
            Else
                _PartneriNazivUnique = 0
            End If

        End Set
    End Property

    ''' <summary>
    ''' Persisted as an Integer, which defaults to 1; UnosViseProzoraBool below shares the same
    ''' field.
    ''' </summary>
    Private _UnosViseProzora As Integer = 1
    Public Property UnosViseProzora As Integer
        Get
            Return _UnosViseProzora
        End Get
        Set(value As Integer)
            _UnosViseProzora = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike PartneriNazivUniqueBool, this getter requires exactly 1. An Integer value of 2, for
    ''' example, reads as False here, while the Integer property still returns 2.
    ''' </summary>
    <Category("Opcija")>
    Public Property UnosViseProzoraBool As Boolean
        Get
            If _UnosViseProzora = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _UnosViseProzora = 1
            Else
                _UnosViseProzora = 0
            End If
        End Set
    End Property


    ''' <summary>
    ''' Both Provjera flags default to True and raise PropertyChanged on every assignment.
    ''' </summary>
    Private _ProvjeraUnosCijena As Byte = 1
    Public Property ProvjeraUnosCijena As Boolean
        Get
            If _ProvjeraUnosCijena = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _ProvjeraUnosCijena = 1
            Else
                _ProvjeraUnosCijena = 0
            End If
            NotifyPropertyChanged("ProvjeraUnosCijena")

        End Set
    End Property

    Private _ProvjeraUnosKolicina As Byte = 1
    Public Property ProvjeraUnosKolicina As Boolean
        Get
            If _ProvjeraUnosKolicina = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _ProvjeraUnosKolicina = 1
            Else
                _ProvjeraUnosKolicina = 0
            End If
            NotifyPropertyChanged("ProvjeraUnosKolicina")
        End Set
    End Property

    ''' <summary>
    ''' An Integer field backs a Boolean property; only the Boolean is saved, so the field is only
    ''' ever 0 or 1 after a load.
    ''' </summary>
    Private _SastavniceIspisDodatno As Integer
    Public Property SastavniceIspisDodatno As Boolean
        Get
            If _SastavniceIspisDodatno = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _SastavniceIspisDodatno = 1
            Else
                _SastavniceIspisDodatno = 0
            End If
        End Set
    End Property

    Private _SastavniceIspisDodatnoKolicina As Integer
    Public Property SastavniceIspisDodatnoKolicina As Boolean
        Get
            If _SastavniceIspisDodatnoKolicina = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _SastavniceIspisDodatnoKolicina = 1
            Else
                _SastavniceIspisDodatnoKolicina = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 1 and notifies on every set without comparing the old and new values.
    ''' </summary>
    Private _PopisAvansPrikazBroj As Integer = 1
    Public Property PopisAvansPrikazBroj As Integer
        Get
            Return _PopisAvansPrikazBroj
        End Get
        Set(value As Integer)
            _PopisAvansPrikazBroj = value
            NotifyPropertyChanged("PopisAvansPrikazBroj")
        End Set
    End Property



    ''' <summary>
    ''' The default title is only used until a saved value replaces it; every set notifies.
    ''' </summary>
    Private _ServisSkladisteNaslovDokument As String = "POPIS SERVISIRANIH ARTIKALA"
    Public Property ServisSkladisteNaslovDokument As String

        Get
            Return _ServisSkladisteNaslovDokument
        End Get
        Set(value As String)
            _ServisSkladisteNaslovDokument = value
            NotifyPropertyChanged("ServisSkladisteNaslovDokument")
        End Set
    End Property

    ''' <summary>
    ''' The five ServisSkladisteIspis flags store 0 or 1 in an Integer, default to False and do not
    ''' notify.
    ''' </summary>
    Private _ServisSkladisteIspisPartner As Integer
    Public Property ServisSkladisteIspisPartner As Boolean
        Get
            If _ServisSkladisteIspisPartner = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _ServisSkladisteIspisPartner = 1

            Else
                _ServisSkladisteIspisPartner = 0
            End If

        End Set
    End Property

    Private _ServisSkladisteIspisPeriod As Integer
    Public Property ServisSkladisteIspisPeriod As Boolean
        Get
            If _ServisSkladisteIspisPeriod = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _ServisSkladisteIspisPeriod = 1

            Else
                _ServisSkladisteIspisPeriod = 0
            End If

        End Set
    End Property

    Private _ServisSkladisteIspisFilterGrupa As Integer
    Public Property ServisSkladisteIspisFilterGrupa As Boolean
        Get
            If _ServisSkladisteIspisFilterGrupa = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _ServisSkladisteIspisFilterGrupa = 1

            Else
                _ServisSkladisteIspisFilterGrupa = 0
            End If

        End Set
    End Property

    Private _ServisSkladisteIspisDatum As Integer
    Public Property ServisSkladisteIspisDatum As Boolean
        Get
            If _ServisSkladisteIspisDatum = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _ServisSkladisteIspisDatum = 1

            Else
                _ServisSkladisteIspisDatum = 0
            End If

        End Set
    End Property

    Private _ServisSkladisteIspisKolicinaUkupno As Integer
    Public Property ServisSkladisteIspisKolicinaUkupno As Boolean
        Get
            If _ServisSkladisteIspisKolicinaUkupno = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _ServisSkladisteIspisKolicinaUkupno = 1

            Else
                _ServisSkladisteIspisKolicinaUkupno = 0
            End If

        End Set
    End Property

    ''' <summary>
    ''' Read-only, so it is never saved. It normalizes the current provider text and returns a fixed
    ''' identifier when the text matches the description of the ePoslovanje or MojERacun provider.
    ''' Any other provider, including NijeOdabrano or unrecognized text, yields an empty string.
    ''' </summary>
    Public ReadOnly Property eSoftwareID As String
        Get
            Dim normalized = NormalizeProviderValue(_eProvider)

            ' Comparing normalized text means surrounding spaces in _eProvider do not prevent a
            ' match.
            If normalized = eRacunProviderExtensions.GetDescription(eRacunProvider.ePoslovanje) Then
                Return "<SOFTWARE_ID_EPOSLOVANJE>"
            ElseIf normalized = eRacunProviderExtensions.GetDescription(eRacunProvider.MojERacun) Then
                Return "<SOFTWARE_ID_MOJERACUN>"
            End If
            Return String.Empty

        End Get
    End Property

    ''' <summary>
    ''' Starts from eRacunProviderHelper.DefaultValue, which NormalizeProviderValue also returns for
    ''' blank input.
    ''' </summary>
    Private _eProvider As String = eRacunProviderHelper.DefaultValue
    Public Property eProvider As String
        Get
            Return _eProvider
        End Get
        Set(value As String)
            ' Every write, including the one made by UcitajXmlOpcije during a load, passes through
            ' normalization before storage and then notifies.
            _eProvider = NormalizeProviderValue(value)
            NotifyPropertyChanged("eProvider")
        End Set
    End Property

    ''' <summary>
    ''' Turns any input into the stored provider text. Nothing, empty or whitespace-only input
    ''' becomes the helper's default. Text equal to one of the three known descriptions returns that
    ''' description, and anything else is kept trimmed.
    ''' </summary>
    Private Shared Function NormalizeProviderValue(value As String) As String

        ' If() replaces Nothing with an empty string, so Trim never runs on a null reference.
        Dim trimmed = If(value, String.Empty).Trim()
        If trimmed.Length = 0 Then Return eRacunProviderHelper.DefaultValue

        ' Each Case compares against eRacunProviderExtensions.GetDescription for one enum member,
        ' so the accepted spellings follow those descriptions.
        Select Case trimmed
            Case eRacunProviderExtensions.GetDescription(eRacunProvider.MojERacun)
                Return eRacunProviderExtensions.GetDescription(eRacunProvider.MojERacun)
            Case eRacunProviderExtensions.GetDescription(eRacunProvider.ePoslovanje)
                Return eRacunProviderExtensions.GetDescription(eRacunProvider.ePoslovanje)
            Case eRacunProviderExtensions.GetDescription(eRacunProvider.NijeOdabrano)
                Return eRacunProviderExtensions.GetDescription(eRacunProvider.NijeOdabrano)
            ' Unrecognized text is kept rather than rejected, so an unknown provider survives a
            ' save and load unchanged apart from trimming.
            Case Else
                Return trimmed
        End Select

    End Function

    ''' <summary>
    ''' Saved as a plain attribute; it is not among the names passed through Encoder.
    ''' </summary>
    Private _eRacuniUser As String = String.Empty
    Public Property eRacuniUser As String
        Get
            Return _eRacuniUser
        End Get
        Set(value As String)
            _eRacuniUser = value
            NotifyPropertyChanged("eRacuniUser")
        End Set
    End Property

    ''' <summary>
    ''' Held as plain text in memory. SpremiSettings encrypts it through Encoder.EnigmaEncrypt only
    ''' when it is non-empty, and UcitajXmlOpcije decrypts it with the same key.
    ''' </summary>
    Private _eRacuniPass As String = String.Empty
    Public Property eRacuniPass As String
        Get
            Return _eRacuniPass
        End Get
        Set(value As String)
            _eRacuniPass = value
            NotifyPropertyChanged("eRacuniPass")
        End Set
    End Property

    ''' <summary>
    ''' Treated exactly like eRacuniPass at save and load: encrypted when non-empty, otherwise
    ''' written as an empty attribute.
    ''' </summary>
    Private _eRacuniApiKey As String = String.Empty
    Public Property eRacuniApiKey As String
        Get
            Return _eRacuniApiKey
        End Get
        Set(value As String)
            _eRacuniApiKey = value
            NotifyPropertyChanged("eRacuniApiKey")
        End Set
    End Property

    ''' <summary>
    ''' One of the four string names that the XML routines encrypt and decrypt.
    ''' </summary>
    Private _eRacuniCertifikatePass As String = String.Empty
    Public Property eRacuniCertifikatePass As String
        Get
            Return _eRacuniCertifikatePass
        End Get
        Set(value As String)
            _eRacuniCertifikatePass = value
            NotifyPropertyChanged("eRacuniCertifikatePass")
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, with no check that the path exists.
    ''' </summary>
    Private _eUserCertifikatePath As String = String.Empty
    Public Property eUserCertifikatePath As String
        Get
            Return _eUserCertifikatePath
        End Get
        Set(value As String)
            _eUserCertifikatePath = value
            NotifyPropertyChanged("eUserCertifikatePath")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to "Sifra". After a load, UcitajXmlOpcije resets it to "Sifra" if the saved value
    ''' was empty.
    ''' </summary>
    Private _eRacuniEANUslugeKolona As String = "Sifra"

    ' Kolona za EAN usluge GTIN ili sifra
    Public Property eRacuniEANUslugeKolona As String
        Get
            Return _eRacuniEANUslugeKolona
        End Get
        Set(value As String)
            _eRacuniEANUslugeKolona = value
            NotifyPropertyChanged("eRacuniEANUslugeKolona")
        End Set
    End Property

    ''' <summary>
    ''' After each successful load, an empty value is replaced with "Sifra", just as for the
    ''' services column.
    ''' </summary>
    Private _eRacuniEANArtikliKolona As String = "Sifra"
    ' Kolona za EAN artikli GTIN ili sifra
    Public Property eRacuniEANArtikliKolona As String
        Get
            Return _eRacuniEANArtikliKolona
        End Get
        Set(value As String)
            _eRacuniEANArtikliKolona = value
            NotifyPropertyChanged("eRacuniEANArtikliKolona")
        End Set
    End Property

    ' Mogucnost zadavanja opisa placanja na eRacunu
    Private _eRacuniInvoiceOpisPlacanja As String = "Transakcijski račun"
    ''' <summary>
    ''' Free text that is assigned unconditionally; every set notifies.
    ''' </summary>
    Public Property eRacuniInvoiceOpisPlacanja As String
        Get
            Return _eRacuniInvoiceOpisPlacanja
        End Get
        Set(value As String)
            _eRacuniInvoiceOpisPlacanja = value
            NotifyPropertyChanged("eRacuniInvoiceOpisPlacanja")
        End Set
    End Property

    ' Slobodan textualni opis placanja PDV-a sukladno Zakonu o PDV-u Clanak 109-e kojim se placanje poreza po naplati utvrdjuje utvrdjuje obracunski razdoblje isklucivo po naplati
    ' Ovo polje koristiti u slucaju ako je tvrtka utvrdjena kao obracunski razdoblje isklucivo po naplati odlukom poreza na dodanu vrijednost
    Private _HRObracunPDVPoNaplati As String = String.Empty
    Public Property HRObracunPDVPoNaplati As String
        Get
            Return _HRObracunPDVPoNaplati
        End Get
        Set(value As String)
            _HRObracunPDVPoNaplati = value
            NotifyPropertyChanged("HRObracunPDVPoNaplati")
        End Set
    End Property

    ' Obvezno. Oblik tvrtke ili tvrtke koju zastupate. 
    Private _eRacuniCompanyLegalForm As String = String.Empty
    Public Property eRacuniCompanyLegalForm As String
        Get
            Return _eRacuniCompanyLegalForm
        End Get
        Set(value As String)
            _eRacuniCompanyLegalForm = value
            NotifyPropertyChanged("eRacuniCompanyLegalForm")
        End Set
    End Property

    ' Obvezno. Vrsta sustava poreza ili porezne olakšice vezane za dokument. Vidi popis shema
    Private _eRacuniTaxSchemeId As String = "VAT"
    ''' <summary>
    ''' Defaults to "VAT" and accepts any string without validation.
    ''' </summary>
    Public Property eRacuniTaxSchemeId As String
        Get
            Return _eRacuniTaxSchemeId
        End Get
        Set(value As String)
            _eRacuniTaxSchemeId = value
            NotifyPropertyChanged("eRacuniTaxSchemeId")
        End Set
    End Property

    ' Obvezno. Oznaka države povezana s tvrtkom
    Private _eRacuniCountryCode As String = "HR"
    ''' <summary>
    ''' Defaults to "HR"; this is a separate setting from ModelPozivBroj even though both start with
    ''' the same text.
    ''' </summary>
    Public Property eRacuniCountryCode As String
        Get
            Return _eRacuniCountryCode
        End Get
        Set(value As String)
            _eRacuniCountryCode = value
            NotifyPropertyChanged("eRacuniCountryCode")
        End Set
    End Property


    ' Automatsko slanje dokumenata na e-Racun moguće koristiti dodatne opcije
    Private _eRacuniAutomatskoSlanje As Byte = 1
    ''' <summary>
    ''' The getter ignores the stored Byte once the current year, taken from Now, is greater than
    ''' the year in the condition, and then always returns True. SpremiSettings reads through this
    ''' getter, so from then on the value saved is True as well.
    ''' </summary>
    Public Property eRacuniAutomatskoSlanje As Boolean
        Get
            If Now.Year > 2025 Then
                Return True
            End If

            ' Before that year, the stored Byte decides the result, and only 1 reads as True.
            If _eRacuniAutomatskoSlanje = 1 Then
                Return True
            End If

            Return False
        End Get
        Set(value As Boolean)
            If value = True Then
                _eRacuniAutomatskoSlanje = 1
            Else
                _eRacuniAutomatskoSlanje = 0
            End If
            NotifyPropertyChanged("eRacuniAutomatskoSlanje")
        End Set
    End Property


    ' Slanje e-Racuna registriran kao PDF prilog
    Private _eRacuniPDF As Byte = 1
    ''' <summary>
    ''' Defaults to True and notifies on every assignment.
    ''' </summary>
    Public Property eRacuniPDF As Boolean
        Get
            If _eRacuniPDF = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value = True Then
                _eRacuniPDF = 1
            Else
                _eRacuniPDF = 0
            End If
            NotifyPropertyChanged("eRacuniPDF")
        End Set
    End Property

    ' Automatsko azuriranje e-Racuna
    Private _eRacuniAutomatskoAzuriranje As Byte
    ''' <summary>
    ''' The automatic update and download flags have no initializer, so both start False.
    ''' </summary>
    Public Property eRacuniAutomatskoAzuriranje As Boolean
        Get
            If _eRacuniAutomatskoAzuriranje = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value = True Then
                _eRacuniAutomatskoAzuriranje = 1
            Else
                _eRacuniAutomatskoAzuriranje = 0
            End If
            NotifyPropertyChanged("eRacuniAutomatskoAzuriranje")
        End Set
    End Property

    ' Automatsko preuzimanje eRacuna
    Private _eRacuniAutomatskoPreuzimanje As Byte
    Public Property eRacuniAutomatskoPreuzimanje As Boolean
        Get
            If _eRacuniAutomatskoPreuzimanje = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value = True Then
                _eRacuniAutomatskoPreuzimanje = 1
            Else
                _eRacuniAutomatskoPreuzimanje = 0
            End If
            NotifyPropertyChanged("eRacuniAutomatskoPreuzimanje")
        End Set
    End Property

    ' Interval automatskog preuzimanja e-Računa 
    Private _eRacuniAutoInterval As Integer
    ''' <summary>
    ''' Holds a value clamped to the range 0 to 120.
    ''' </summary>
    Public Property eRacuniAutoInterval As Integer
        Get
            Return _eRacuniAutoInterval
        End Get
        Set(value As Integer)
            ' For example, -5 is stored as 0, 200 as 120, and 45 unchanged. Because loading goes
            ' through this setter, an out-of-range value in saved XML is also clamped.
            If value < 0 Then value = 0
            If value > 120 Then value = 120
            _eRacuniAutoInterval = value
            NotifyPropertyChanged("eRacuniAutoInterval")
        End Set
    End Property

    Private _eRacuniFiskaliziranjeUplata As Byte = 1
    Public Property eRacuniFiskaliziranjeUplata As Boolean
        Get
            ' Returns the comparison itself, so only a field value of exactly 1 is True.
            Return _eRacuniFiskaliziranjeUplata = 1
        End Get
        Set(value As Boolean)
            If value Then
                _eRacuniFiskaliziranjeUplata = 1
            Else
                _eRacuniFiskaliziranjeUplata = 0
            End If
            NotifyPropertyChanged("eRacuniFiskaliziranjeUplata")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True like the non-automatic variant above, and notifies on every assignment.
    ''' </summary>
    Private _eRacuniAutomatskoFiskaliziranjeUplata As Byte = 1
    Public Property eRacuniAutomatskoFiskaliziranjeUplata As Boolean
        Get
            Return _eRacuniAutomatskoFiskaliziranjeUplata = 1
        End Get
        Set(value As Boolean)
            If value Then
                _eRacuniAutomatskoFiskaliziranjeUplata = 1
            Else
                _eRacuniAutomatskoFiskaliziranjeUplata = 0
            End If
            NotifyPropertyChanged("eRacuniAutomatskoFiskaliziranjeUplata")
        End Set
    End Property

    ''' <summary>
    ''' The MerTpp settings are plain auto-properties with no notification; they are saved and
    ''' loaded by name like the rest.
    ''' </summary>
    Public Property MerTpp As Boolean
    Public Property MerTppDefined As Boolean
    Public Property MerTpp_UserName As String = String.Empty
    ''' <summary>
    ''' Held in plain text and encrypted only in the saved XML, under the same key as the eRacuni
    ''' secrets.
    ''' </summary>
    Public Property MerTpp_Password As String = String.Empty

    Public Property MerTpp_psuId As String = String.Empty
    Public Property MerTpp_psuIdType As String = String.Empty
    Public Property MerTpp_psuCorporateId As String = String.Empty
    Public Property MerTpp_psuCorporateIdType As String = String.Empty
    Public Property MerTpp_companyBu As String = String.Empty


    Public Property MerTpp_OpisPlacanja As String = "Plaćanje računa br. "
    Public Property MerTpp_OpisPlacanjaBrojRacuna As Boolean = True
    Public Property MerTpp_IzvodiBanaka As Boolean
    Public Property MerTpp_DnevnoAzuriranje As Boolean ' Nakon prve prijave da li nastavlja učitavat unose ?
    Public Property MerTpp_DnevnoAzuriranjeInterval As Integer = 2

    ''' <summary>
    ''' Has no initializer, so it holds the default value of Date until a load or an assignment sets
    ''' it; it is persisted through ToBinary.
    ''' </summary>
    Public Property MerTpp_GetTransactionsLastMerDate As Date
    Public Property MerTpp_DnevnoAzuriranjeDatum As Date ' Datum posljednjeg dnevnog ažuriranja

    ''' <summary>
    ''' The Category attribute keeps this out of both XML routines. The value is never saved, and
    ''' each new instance starts from the initializer.
    ''' </summary>
    <Category("Opcija")>
    Public Property MerTpp_ProductionUrl As String = "https://appapi.e-plati.hr/"

    ''' <summary>
    ''' Raised by each Servis label setter after its PropertyChanged, on every assignment, including
    ''' the ones made while options are loaded from XML.
    ''' </summary>
    Public Event ServisDodatnoPromijenjen()

    Private _ServisNaziv As String = "Naziv artikla"
    ''' <summary>
    ''' Changing a label does not raise PropertyChanged for the matching DT property, so listeners
    ''' that show the DT form rely on ServisDodatnoPromijenjen to refresh.
    ''' </summary>
    Public Property ServisNaziv As String
        Get
            Return _ServisNaziv
        End Get
        Set(value As String)
            _ServisNaziv = value
            NotifyPropertyChanged("ServisNaziv")
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property

    Private _ServisOpisKvara As String = "Opis kvara"
    Public Property ServisOpisKvara As String
        Get
            Return _ServisOpisKvara
        End Get
        Set(value As String)
            _ServisOpisKvara = value
            NotifyPropertyChanged("ServisOpisKvara")
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property

    Private _ServisKomentar As String = "Komentar"
    Public Property ServisKomentar As String
        Get
            Return _ServisKomentar
        End Get
        Set(value As String)
            _ServisKomentar = value
            NotifyPropertyChanged("ServisKomentar")
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property

    Private _ServisDodatno1 As String = "Dodatno 1"
    Public Property ServisDodatno1 As String
        Get
            Return _ServisDodatno1
        End Get
        Set(value As String)
            _ServisDodatno1 = value
            NotifyPropertyChanged("ServisDodatno1")
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property

    Private _ServisDodatno2 As String = "Dodatno 2"
    Public Property ServisDodatno2 As String
        Get
            Return _ServisDodatno2
        End Get
        Set(value As String)
            _ServisDodatno2 = value
            NotifyPropertyChanged("ServisDodatno2")
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property

    Private _ServisDodatno3 As String = "Dodatno 3"
    Public Property ServisDodatno3 As String
        Get
            Return _ServisDodatno3
        End Get
        Set(value As String)
            _ServisDodatno3 = value
            NotifyPropertyChanged("ServisDodatno3")
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property

    Private _ServisDodatno4 As String = "Dodatno 4"
    Public Property ServisDodatno4 As String
        Get
            Return _ServisDodatno4
        End Get
        Set(value As String)
            _ServisDodatno4 = value
            NotifyPropertyChanged("ServisDodatno4")
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property

    Private _ServisDodatno5 As String = "Dodatno 5"
    Public Property ServisDodatno5 As String
        Get
            Return _ServisDodatno5
        End Get
        Set(value As String)
            _ServisDodatno5 = value
            NotifyPropertyChanged("ServisDodatno5")
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property

    Private _ServisDodatno6 As String = "Dodatno 6"
    Public Property ServisDodatno6 As String
        Get
            Return _ServisDodatno6
        End Get
        Set(value As String)
            _ServisDodatno6 = value
            NotifyPropertyChanged("ServisDodatno6")
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property

    ''' <summary>
    ''' The DT properties return the label followed by " : ". Being read-only and attributed, they
    ''' are never persisted. For example, the default ServisNaziv yields "Naziv artikla : ".
    ''' </summary>
    <Category("Opcija")>
    Public ReadOnly Property ServisNazivDT As String
        Get
            Return _ServisNaziv & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ServisOpisKvaraDT As String
        Get
            Return _ServisOpisKvara & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ServisKomentarDT As String
        Get
            Return _ServisKomentar & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ServisDodatnoDT1 As String
        Get
            Return _ServisDodatno1 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ServisDodatnoDT2 As String
        Get
            Return _ServisDodatno2 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ServisDodatnoDT3 As String
        Get
            Return _ServisDodatno3 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ServisDodatnoDT4 As String
        Get
            Return _ServisDodatno4 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ServisDodatnoDT5 As String
        Get
            Return _ServisDodatno5 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ServisDodatnoDT6 As String
        Get
            Return _ServisDodatno6 & " : "
        End Get
    End Property

    ''' <summary>
    ''' The reminder heading and text strings are plain auto-properties, saved as raw text.
    ''' </summary>
    Public Property OpomenaNaslov As String = "OPOMENA"
    Public Property OpomenaTekstPotpis As String = String.Empty
    Public Property OpomenaTekstPrije As String = String.Empty
    Public Property OpomenaTekstPoslije As String = String.Empty
    ''' <summary>
    ''' Defaults to False; the getter reads any nonzero Byte as True, and the setter does not
    ''' notify.
    ''' </summary>
    Private _OpomenaPotpis As Byte = 0
    Public Property OpomenaPotpis As Boolean
        Get
            If _OpomenaPotpis = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _OpomenaPotpis = 1
            Else
                _OpomenaPotpis = 0
            End If
        End Set
    End Property

    Public Property OpomenaMailNaslov As String = "OPOMENA"
    Public Property OpomenaMailPoruka As String = String.Empty

    ''' <summary>
    ''' Delivery-note quantity, price and amount precision each default to 2. The amount setting is
    ''' backfilled from the price setting when it is missing from loaded XML.
    ''' </summary>
    Private _OtpremnicaKolicinaDecimala As Byte = 2
    Public Property OtpremnicaKolicinaDecimala As Byte
        Get
            Return _OtpremnicaKolicinaDecimala
        End Get
        Set(value As Byte)
            _OtpremnicaKolicinaDecimala = value
        End Set
    End Property

    Private _OtpremnicaCijenaDecimala As Byte = 2
    Public Property OtpremnicaCijenaDecimala As Byte
        Get
            Return _OtpremnicaCijenaDecimala
        End Get
        Set(value As Byte)
            _OtpremnicaCijenaDecimala = value
        End Set
    End Property

    Private _OtpremnicaIznosiDecimala As Byte = 2
    Public Property OtpremnicaIznosiDecimala As Byte
        Get
            Return _OtpremnicaIznosiDecimala
        End Get
        Set(value As Byte)
            _OtpremnicaIznosiDecimala = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True; only exactly 1 reads as True.
    ''' </summary>
    Private _OtpremnicaArtikliRUC As Byte = 1
    Public Property OtpremnicaArtikliRUC As Boolean
        Get
            If _OtpremnicaArtikliRUC = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _OtpremnicaArtikliRUC = 1
            Else
                _OtpremnicaArtikliRUC = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Incoming-document precision has no backfill step at load, so a missing attribute simply
    ''' keeps the default of 2.
    ''' </summary>
    Private _UlazniDokumentiKolicinaDecimala As Byte = 2
    Public Property UlazniDokumentiKolicinaDecimala As Byte
        Get
            Return _UlazniDokumentiKolicinaDecimala
        End Get
        Set(value As Byte)
            _UlazniDokumentiKolicinaDecimala = value
        End Set
    End Property

    Private _UlazniDokumentiCijenaDecimala As Byte = 2
    Public Property UlazniDokumentiCijenaDecimala As Byte
        Get
            Return _UlazniDokumentiCijenaDecimala
        End Get
        Set(value As Byte)
            _UlazniDokumentiCijenaDecimala = value
        End Set
    End Property

    Private _UlazniDokumentiIznosiDecimala As Byte = 2
    Public Property UlazniDokumentiIznosiDecimala As Byte
        Get
            Return _UlazniDokumentiIznosiDecimala
        End Get
        Set(value As Byte)
            _UlazniDokumentiIznosiDecimala = value
        End Set
    End Property

    ''' <summary>
    ''' Only quantity precision exists for this document type.
    ''' </summary>
    Private _NarudzbenicaKolicinaDecimala As Byte = 2
    Public Property NarudzbenicaKolicinaDecimala As Byte
        Get
            Return _NarudzbenicaKolicinaDecimala
        End Get
        Set(value As Byte)
            _NarudzbenicaKolicinaDecimala = value
        End Set
    End Property

    ''' <summary>
    ''' The offer amount precision is backfilled from PonudaCijenaDecimala when an older save lacks
    ''' it.
    ''' </summary>
    Private _PonudaKolicinaDecimala As Byte = 2
    Public Property PonudaKolicinaDecimala As Byte
        Get
            Return _PonudaKolicinaDecimala
        End Get
        Set(value As Byte)
            _PonudaKolicinaDecimala = value
        End Set
    End Property

    Private _PonudaCijenaDecimala As Byte = 2
    Public Property PonudaCijenaDecimala As Byte
        Get
            Return _PonudaCijenaDecimala
        End Get
        Set(value As Byte)
            _PonudaCijenaDecimala = value
        End Set
    End Property

    Private _PonudaIznosiDecimala As Byte = 2
    Public Property PonudaIznosiDecimala As Byte
        Get
            Return _PonudaIznosiDecimala
        End Get
        Set(value As Byte)
            _PonudaIznosiDecimala = value
        End Set
    End Property

    ''' <summary>
    ''' Plain Int32 with no range check; every set notifies.
    ''' </summary>
    Private _PonudaVrijediDo As Int32
    Public Property PonudaVrijediDo As Int32
        Get
            Return _PonudaVrijediDo
        End Get
        Set(value As Integer)
            _PonudaVrijediDo = value
            NotifyPropertyChanged("PonudaVrijediDo")

        End Set
    End Property

    ''' <summary>
    ''' The Integer fields behind these Boolean properties start at 0, so both print flags default
    ''' to False.
    ''' </summary>
    Private _PartnerIspisPDV_ID As Integer
    Public Property PartnerIspisPDV_ID As Boolean
        Get
            If _PartnerIspisPDV_ID = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _PartnerIspisPDV_ID = 1
            Else
                _PartnerIspisPDV_ID = 0
            End If
        End Set
    End Property

    Private _PartnerIspisDodatno As Integer
    Public Property PartnerIspisDodatno As Boolean
        Get
            If _PartnerIspisDodatno = 1 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                _PartnerIspisDodatno = 1
            Else
                _PartnerIspisDodatno = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposed as an Integer rather than a Boolean, so any value is kept and saved as is.
    ''' </summary>
    Private _PartnerIspisMBOIB As Integer = 1
    Public Property PartnerIspisMBOIB As Integer
        Get
            Return _PartnerIspisMBOIB
        End Get
        Set(value As Integer)
            _PartnerIspisMBOIB = value
        End Set
    End Property

    ''' <summary>
    ''' The Integer is the persisted form; the Boolean view below is excluded from the XML by its
    ''' attribute.
    ''' </summary>
    Public Property BlagajnickiZajednickoNumeriranje As Integer
    ''' <summary>
    ''' The getter reads any nonzero value as True. The setter writes the implicit field of the
    ''' Integer auto-property directly, leaving it at 0 or 1 without notification.
    ''' </summary>
    <Category("Opcija")>
    Public Property BlagajnickiZajednickoNumeriranjeBool As Boolean
        Get
            If BlagajnickiZajednickoNumeriranje = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                _BlagajnickiZajednickoNumeriranje = 1
            Else
                _BlagajnickiZajednickoNumeriranje = 0
            End If

        End Set
    End Property

    ''' <summary>
    ''' The four image flags are plain Booleans that default to False and do not notify.
    ''' </summary>
    Private _ArtikliSlike As Boolean
    Public Property ArtikliSlike As Boolean
        Get
            Return _ArtikliSlike
        End Get
        Set(value As Boolean)
            _ArtikliSlike = value
        End Set
    End Property

    Private _UslugeSlike As Boolean
    Public Property UslugeSlike As Boolean
        Get
            Return _UslugeSlike
        End Get
        Set(value As Boolean)
            _UslugeSlike = value
        End Set
    End Property

    Private _PartneriSlike As Boolean
    Public Property PartneriSlike As Boolean
        Get
            Return _PartneriSlike
        End Get
        Set(value As Boolean)
            _PartneriSlike = value
        End Set
    End Property

    Private _NormativiSlike As Boolean
    Public Property NormativiSlike As Boolean
        Get
            Return _NormativiSlike
        End Get
        Set(value As Boolean)
            _NormativiSlike = value
        End Set
    End Property

    ''' <summary>
    ''' Item quantity precision defaults to 3, while amount and price default to 2.
    ''' ArtikliIznosiDecimala is backfilled from the price precision when it is missing at load.
    ''' </summary>
    Private _ArtikliKolicinaDecimala As Byte = 3
    Public Property ArtikliKolicinaDecimala As Byte
        Get
            Return _ArtikliKolicinaDecimala
        End Get
        Set(value As Byte)
            _ArtikliKolicinaDecimala = value
        End Set
    End Property

    Private _ArtikliIznosiDecimala As Byte = 2
    Public Property ArtikliIznosiDecimala As Byte
        Get
            Return _ArtikliIznosiDecimala
        End Get
        Set(value As Byte)
            _ArtikliIznosiDecimala = value
        End Set
    End Property

    Private _ArtikliCijenaDecimala As Byte = 2
    Public Property ArtikliCijenaDecimala As Byte
        Get
            Return _ArtikliCijenaDecimala
        End Get
        Set(value As Byte)
            _ArtikliCijenaDecimala = value
        End Set
    End Property

    ''' <summary>
    ''' Default captions for the ten extra item fields; each is saved as text under its own name.
    ''' </summary>
    Public Property ArtikalDodatno1 As String = "Dodatno 1"
    Public Property ArtikalDodatno2 As String = "Dodatno 2"
    Public Property ArtikalDodatno3 As String = "Dodatno 3"
    Public Property ArtikalDodatno4 As String = "Dodatno 4"
    Public Property ArtikalDodatno5 As String = "Dodatno 5"
    Public Property ArtikalDodatno6 As String = "Dodatno 6"
    Public Property ArtikalDodatno7 As String = "Dodatno 7"
    Public Property ArtikalDodatno8 As String = "Dodatno 8"
    Public Property ArtikalDodatno9 As String = "Dodatno 9"
    Public Property ArtikalDodatno10 As String = "Dodatno 10"

    ''' <summary>
    ''' Has no initializer, so it starts at 0.
    ''' </summary>
    Public Property ArtikalDodatno9Decimala As Byte
    Public Property ArtikalDodatno10Decimala As Byte

    ''' <summary>
    ''' Raised after PropertyChanged by every Proizvodnja caption setter, including during a load,
    ''' once for each caption attribute present.
    ''' </summary>
    Public Event ProizvodnjaNazivKolonePromijenjen()

    Private _ProizvodnjaNaziv As String = "Naziv proizvoda"
    ''' <summary>
    ''' As with the Servis captions, the DT form gets no PropertyChanged of its own; only the custom
    ''' event signals that it changed.
    ''' </summary>
    Public Property ProizvodnjaNaziv As String
        Get
            Return _ProizvodnjaNaziv
        End Get
        Set(value As String)
            _ProizvodnjaNaziv = value
            NotifyPropertyChanged("ProizvodnjaNaziv")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property

    ''' <summary>
    ''' Returns the caption followed by " : ". It is not persisted.
    ''' </summary>
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaNazivDT As String
        Get
            Return _ProizvodnjaNaziv & " : "
        End Get
    End Property
    Private _ProizvodnjaSifra As String = "Šifra"
    Public Property ProizvodnjaSifra As String
        Get
            Return _ProizvodnjaSifra
        End Get
        Set(value As String)
            _ProizvodnjaSifra = value
            NotifyPropertyChanged("ProizvodnjaSifra")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaSifraDT As String
        Get
            Return _ProizvodnjaSifra & " : "
        End Get
    End Property


    Private _ProizvodnjaPorez As String = "Porez"
    Public Property ProizvodnjaPorez As String
        Get
            Return _ProizvodnjaPorez
        End Get
        Set(value As String)
            _ProizvodnjaPorez = value
            NotifyPropertyChanged("ProizvodnjaPorez")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property

    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaPorezDT As String
        Get
            Return _ProizvodnjaPorez & " : "
        End Get
    End Property
    Private _ProizvodnjaMjera As String = "Mjera"
    Public Property ProizvodnjaMjera As String
        Get
            Return _ProizvodnjaMjera
        End Get
        Set(value As String)
            _ProizvodnjaMjera = value
            NotifyPropertyChanged("ProizvodnjaMjera")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property

    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaMjeraDT As String
        Get
            Return _ProizvodnjaMjera & " : "
        End Get
    End Property
    Private _ProizvodnjaKomentar As String = "Komentar"
    Public Property ProizvodnjaKomentar As String
        Get
            Return _ProizvodnjaKomentar
        End Get
        Set(value As String)
            _ProizvodnjaKomentar = value
            NotifyPropertyChanged("ProizvodnjaKomentar")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property

    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaKomentarDT As String
        Get
            Return _ProizvodnjaKomentar & " : "
        End Get
    End Property

    ''' <summary>
    ''' Every set notifies and raises the column event, even when the text is unchanged.
    ''' </summary>
    Private _ProizvodnjaNapomena As String = "Napomena"

    Public Property ProizvodnjaNapomena As String
        Get
            Return _ProizvodnjaNapomena
        End Get
        Set(value As String)
            _ProizvodnjaNapomena = value
            NotifyPropertyChanged("ProizvodnjaNapomena")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()



        End Set
    End Property

    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaNapomenaDT As String
        Get
            Return _ProizvodnjaNapomena & " : "
        End Get
    End Property

    ''' <summary>
    ''' The default caption contains a non-ASCII letter; it round-trips through the XML as ordinary
    ''' attribute text.
    ''' </summary>
    Private _ProizvodnjaKolicina As String = "Količina"
    Public Property ProizvodnjaKolicina As String
        Get
            Return _ProizvodnjaKolicina
        End Get
        Set(value As String)
            _ProizvodnjaKolicina = value
            NotifyPropertyChanged("ProizvodnjaKolicina")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property

    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaKolicinaDT As String
        Get
            Return _ProizvodnjaKolicina & " : "
        End Get
    End Property

    Private _ProizvodnjaDodatno1 As String = "Dodatno 1"
    Public Property ProizvodnjaDodatno1 As String
        Get
            Return _ProizvodnjaDodatno1
        End Get
        Set(value As String)
            _ProizvodnjaDodatno1 = value
            NotifyPropertyChanged("ProizvodnjaDodatno1")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property

    Private _ProizvodnjaDodatno2 As String = "Dodatno 2"
    Public Property ProizvodnjaDodatno2 As String
        Get
            Return _ProizvodnjaDodatno2
        End Get
        Set(value As String)
            _ProizvodnjaDodatno2 = value
            NotifyPropertyChanged("ProizvodnjaDodatno2")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property

    Private _ProizvodnjaDodatno3 As String = "Dodatno 3"
    Public Property ProizvodnjaDodatno3 As String
        Get
            Return _ProizvodnjaDodatno3
        End Get
        Set(value As String)
            _ProizvodnjaDodatno3 = value
            NotifyPropertyChanged("ProizvodnjaDodatno3")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property

    Private _ProizvodnjaDodatno4 As String = "Dodatno 4"
    Public Property ProizvodnjaDodatno4 As String
        Get
            Return _ProizvodnjaDodatno4
        End Get
        Set(value As String)
            _ProizvodnjaDodatno4 = value
            NotifyPropertyChanged("ProizvodnjaDodatno4")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property

    Private _ProizvodnjaDodatno5 As String = "Dodatno 5"
    Public Property ProizvodnjaDodatno5 As String
        Get
            Return _ProizvodnjaDodatno5
        End Get
        Set(value As String)
            _ProizvodnjaDodatno5 = value
            NotifyPropertyChanged("ProizvodnjaDodatno5")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property

    Private _ProizvodnjaDodatno6 As String = "Dodatno 6"
    Public Property ProizvodnjaDodatno6 As String
        Get
            Return _ProizvodnjaDodatno6
        End Get
        Set(value As String)
            _ProizvodnjaDodatno6 = value
            NotifyPropertyChanged("ProizvodnjaDodatno6")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property
    ''' <summary>
    ''' The six DT captions for the extra production fields follow the same pattern of caption plus
    ''' " : ".
    ''' </summary>
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaDodatnoDT1 As String
        Get
            Return _ProizvodnjaDodatno1 & " : "

        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaDodatnoDT2 As String
        Get
            Return _ProizvodnjaDodatno2 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaDodatnoDT3 As String
        Get
            Return _ProizvodnjaDodatno3 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaDodatnoDT4 As String
        Get
            Return _ProizvodnjaDodatno4 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaDodatnoDT5 As String
        Get
            Return _ProizvodnjaDodatno5 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaDodatnoDT6 As String
        Get
            Return _ProizvodnjaDodatno6 & " : "
        End Get
    End Property
    ''' <summary>
    ''' Ostale opcije bez mogućnosti odabira
    ''' </summary>
    ''' <remarks></remarks>
    <Category("READONLY")>
    Public Property NazivTvrtke As String = String.Empty

    ''' <summary>
    ''' Because of the Category attribute, this flag is never saved or loaded. While it is True,
    ''' SpremiSettings refuses to write and returns False.
    ''' </summary>
    <Category("READONLY")>
    Public Property Ucitavam As Boolean = False

    ''' <summary>
    ''' Returns the XML string that was last saved to the database or loaded through
    ''' UcitajXmlOpcije. Saving to a file does not update it.
    ''' </summary>
    <Category("Opcija")>
    Public ReadOnly Property StringOpcije As String
        Get
            Return _StringOpcije
        End Get
    End Property
    Private _StringOpcije As String
    ''' <summary>
    ''' Builds the XML from the current property values and then stores it. With no file name, or an
    ''' empty one, it goes to the database; otherwise it is saved to that file. The function returns
    ''' whether the chosen store succeeded.
    ''' </summary>
    Public Function SpremiSettings(Optional _FileName As String = Nothing) As Boolean
        ' Returns before building anything while Ucitavam is True, so nothing is written during
        ' that state.
        If Ucitavam = True Then Return False
        ' Ovo služi da u opcijama ubacuje default vrijednosti tako da se mogu spremiti bez predhodnog učitavanja.

        Dim type As Type = Me.GetType()

        Dim fields() As PropertyInfo

        ' GetProperties returns every public instance property, including read-only and attributed
        ' ones; the checks below filter those out.
        fields = type.GetProperties()

        Dim doc As New System.Xml.XmlDocument
        ' The resulting shape is <root><Opcije .../>...</root>. UcitajXmlOpcije and
        ' provjeriDatotekaImaOpcije expect the Opcije element as the first child of the root.
        doc.LoadXml("<root></root>")
        Dim root As XmlElement = doc.DocumentElement
        Dim varijableElement As XmlElement = doc.CreateElement("Opcije")

        root.AppendChild(varijableElement)

        Dim attr As XmlAttribute
        Dim boja As Drawing.Color
        For Each fi As PropertyInfo In fields

            ' Read-only properties are skipped, and so is any property that carries an attribute
            ' at all, not just Category. Adding any attribute to a property therefore removes it
            ' from the saved XML.
            If fi Is Nothing Then Continue For
            If fi.CanWrite = False Then Continue For
            If fi.GetCustomAttributes(False).Length > 0 Then Continue For

            ' The attribute is appended even when no value is assigned below. In that case it is
            ' written with an empty value, as happens for a blank secret.
            attr = doc.CreateAttribute(fi.Name)

            ' Dispatches on the type's full name, so the Case strings must be full type names such
            ' as "System.Int32".
            Select Case fi.PropertyType.ToString


                Case "System.String"

                    Select Case fi.Name


                        ' The four secret names here must match the list in UcitajXmlOpcije, or a
                        ' value encrypted on save would be loaded back still encrypted, or the
                        ' reverse.
                        Case "eRacuniPass"
                            ' An empty secret leaves the attribute empty. The load side then skips
                            ' decryption and keeps whatever value the object already holds.
                            If eRacuniPass.Length > 0 Then
                                Dim enc As New Encoder("<ENCODER_KEY>")
                                attr.Value = enc.EnigmaEncrypt(eRacuniPass)
                            End If
                        Case "eRacuniCertifikatePass"
                            If eRacuniCertifikatePass.Length > 0 Then
                                Dim enc As New Encoder("<ENCODER_KEY>")
                                attr.Value = enc.EnigmaEncrypt(eRacuniCertifikatePass)
                            End If
                        Case "eRacuniApiKey"
                            If eRacuniApiKey.Length > 0 Then
                                Dim enc As New Encoder("<ENCODER_KEY>")
                                attr.Value = enc.EnigmaEncrypt(eRacuniApiKey)
                            End If

                        Case "MerTpp_Password"
                            If MerTpp_Password.Length > 0 Then
                                Dim enc As New Encoder("<ENCODER_KEY>")
                                attr.Value = enc.EnigmaEncrypt(MerTpp_Password)
                            End If

                        ' Other strings are written exactly as held.
                        Case Else
                            attr.Value = fi.GetValue(Me).ToString()
                    End Select
                ' Int32 values are written as decimal text with ToString.
                Case "System.Int32"
                    attr.Value = fi.GetValue(Me).ToString()

                Case "System.Integer"
                    attr.Value = fi.GetValue(Me).ToString()

                Case "System.Byte"
                    attr.Value = fi.GetValue(Me).ToString()

                ' Booleans are written as "True" or "False", which CBool parses back at load.
                Case "System.Boolean"
                    attr.Value = fi.GetValue(Me).ToString()

                Case "System.Decimal"
                    ' For example, 2.2 is written as "22000", and FromOACurrency(22000) restores
                    ' 2.2.
                    attr.Value = Decimal.ToOACurrency(CDec(fi.GetValue(Me))).ToString()
                Case "System.Drawing.Color"
                    boja = CType(fi.GetValue(Me), Drawing.Color)
                    ' Written as alpha;red;green;blue. Opaque red, for example, becomes
                    ' "255;255;0;0", which the load splits back into four integers.
                    attr.Value = boja.A.ToString + ";" + boja.R.ToString + ";" + boja.G.ToString + ";" + boja.B.ToString

                Case "System.Drawing.Font"
                    ' Delegates to FontDajFontString; the load side reverses it with
                    ' FontUcitajFont.
                    attr.Value = FontDajFontString(CType(fi.GetValue(Me), Drawing.Font))

                Case "System.DateTime"
                    ' ToBinary packs ticks and Kind into one Int64 that is written as text.
                    attr.Value = CDate(fi.GetValue(Me)).ToBinary.ToString


                Case Else
                    ' Any other property type falls back to its ToString text.
                    attr.Value = fi.GetValue(Me).ToString()
            End Select
            ' Appending an attribute whose name already exists replaces the earlier one, so each
            ' property name appears at most once.
            varijableElement.Attributes.Append(attr)

        Next

        ' The nested objects write their own sections into the same document. Each one is skipped
        ' if its field is Nothing.
        If Not _PonudaAtikliDodatno Is Nothing Then
            Me._PonudaAtikliDodatno.WriteXml(doc, "PonudaAtikliDodatno")
        End If
        If Not _FakturaAtikliDodatno Is Nothing Then
            Me._FakturaAtikliDodatno.WriteXml(doc, "FakturaAtikliDodatno")
        End If
        If Not _OtpremnicaAtikliDodatno Is Nothing Then
            Me._OtpremnicaAtikliDodatno.WriteXml(doc, "OtpremnicaAtikliDodatno")
        End If
        If Not _EuroRujanOpcije Is Nothing Then
            Me._EuroRujanOpcije.WriteXml(doc, "EuroRujanOpcije")
        End If

        ' In VB, comparing a string with Nothing is also True for an empty string, so "" takes the
        ' database path as well.
        If _FileName = Nothing Then
            ' Spremanje u bazu

            SpremiSettings = SpremiSettingsBaza(doc.OuterXml)
            ' The cache is updated whether or not the database write succeeded.
            _StringOpcije = doc.OuterXml
            Return SpremiSettings
        End If

        ' Returns False if the file cannot be written; the exception is swallowed.
        Try
            doc.Save(_FileName)
            SpremiSettings = True
        Catch ex As Exception
            SpremiSettings = False
        End Try

        doc = Nothing
    End Function

    ''' <summary>
    ''' Writes the XML into the Opcije row for bOpcijeLokalno.IDTvrtke inside one transaction. It
    ''' counts the existing rows to choose INSERT or UPDATE and returns True only when exactly one
    ''' row was affected.
    ''' </summary>
    Private Function SpremiSettingsBaza(xmlString As String) As Boolean
        Dim tran As SQLiteTransaction = Nothing
        Using con As New SQLiteConnection(bOpcijeLokalno.ConnectionStringJezici)
            Try
                con.Open()
                ' The count and the write happen on the same open connection under one
                ' transaction, so they commit or roll back together.
                tran = con.BeginTransaction

                ' The same command object is reused for the write; @IDTvrtka stays bound, and only
                ' the SQL text and the @OpcijeString parameter change.
                Dim cmd As New SQLiteCommand("SELECT COUNT(*) FROM Opcije WHERE IDTvrtka = @IDTvrtka", con)
                cmd.Parameters.AddWithValue("@IDTvrtka", bOpcijeLokalno.IDTvrtke)
                Dim result = cmd.ExecuteScalar()



                ' COUNT(*) always produces a row, so this branch is taken in normal operation.
                If result IsNot Nothing Then

                    ' A count of "0" means no row exists yet, so the row is inserted; any other
                    ' count updates the existing row or rows.
                    If result.ToString = "0" Then

                        cmd.CommandText = "INSERT INTO Opcije(IDTvrtka, OpcijeString) VALUES (@IDTvrtka, @OpcijeString)"


                    Else
                        cmd.CommandText = "UPDATE Opcije SET OpcijeString=@OpcijeString WHERE IDTvrtka=@IDTvrtka"

                    End If
                    ' Added after the SQL is chosen, so both statements bind the same XML
                    ' parameter.
                    cmd.Parameters.AddWithValue("@OpcijeString", xmlString)

                    ' If more than one row exists for the company, the UPDATE affects several rows
                    ' and the result is False, although the change is still committed.
                    SpremiSettingsBaza = (cmd.ExecuteNonQuery = 1)

                Else
                    SpremiSettingsBaza = False
                End If

                ' The commit runs in both branches, including when the result is False.
                tran.Commit()

            Catch ex As Exception
                ' Any exception rolls back the transaction and makes the result False; the Finally
                ' block closes the connection in every case.
                If tran IsNot Nothing Then tran.Rollback()
                SpremiSettingsBaza = False
            Finally
                con.Close()
            End Try

        End Using


    End Function

    ''' <summary>
    ''' Applies a saved options document to this instance. It finds the Opcije element, sets each
    ''' attribute back through its property setter, then loads the nested objects and applies
    ''' defaults for missing values. The function returns True if at least one attribute was handled
    ''' without throwing.
    ''' </summary>
    Public Function UcitajXmlOpcije(xmlDok As XmlDocument) As Boolean
        Dim varijableNode As XmlNode

        ' An XmlDeclaration's InnerText is its value. Only a first node whose text is exactly this
        ' declaration is stepped over; otherwise the first node is treated as the root and its
        ' first child as the Opcije element.
        If xmlDok.ChildNodes(0).InnerText = "version=""1.0"" standalone=""yes""" Then
            varijableNode = xmlDok.ChildNodes(1).ChildNodes(0)
        Else
            varijableNode = xmlDok.ChildNodes(0).ChildNodes(0)
        End If


        Dim fi As System.Reflection.PropertyInfo


        Dim nr, ng, nb, alfa As Integer

        ' Lista postojećih atributa
        Dim existingAttributes As New HashSet(Of String)

        ' Each attribute is handled in its own Try, so one bad value is skipped without stopping
        ' the rest. The names are recorded even when they match no property.
        For Each attr As XmlAttribute In varijableNode.Attributes

            ' Dodaj atribut u listu postojećih
            existingAttributes.Add(attr.Name)

            Try
                ' Properties are looked up by exact attribute name, so attributes left over from
                ' renamed properties are ignored.
                fi = Me.GetType().GetProperty(attr.Name)

                ' Uses the same filter as the save: the property must exist, carry no attributes
                ' and be writable.
                If Not fi Is Nothing AndAlso fi.GetCustomAttributes(False).Length = 0 AndAlso fi.CanWrite Then

                    Select Case fi.PropertyType.ToString


                        Case "System.String"

                            Select Case fi.Name


                                ' These four names must match the encrypted names in
                                ' SpremiSettings. An empty attribute leaves the current value
                                ' untouched instead of clearing it.
                                Case "eRacuniPass", "MerTpp_Password", "eRacuniCertifikatePass", "eRacuniApiKey"
                                    If attr.Value.Length > 0 Then

                                        Dim enc As New Encoder("<ENCODER_KEY>")
                                        fi.SetValue(Me, enc.EnigmaDecrypt(attr.Value))
                                        enc = Nothing
                                    End If


                                Case Else
                                    fi.SetValue(Me, attr.Value)
                            End Select

                        ' Values go through the property setters, so clamping, normalization and
                        ' change notifications all run during a load.
                        Case "System.Boolean"
                            fi.SetValue(Me, CBool(attr.Value))

                        Case "System.Byte"
                            ' A value outside the Byte range throws, is swallowed by the
                            ' per-attribute Catch, and leaves the default in place.
                            fi.SetValue(Me, CByte(attr.Value))

                        Case "System.Int32"
                            fi.SetValue(Me, CInt(attr.Value))

                        Case "System.Decimal"
                            ' Reverses the OA currency encoding. For example, "1507500" becomes
                            ' 150.75.
                            fi.SetValue(Me, Decimal.FromOACurrency(CLng(attr.Value)))

                        Case "System.Drawing.Color"
                            Dim param() As String = attr.Value.Split(";".ToCharArray)
                            ' A colour string that does not have exactly four parts is ignored,
                            ' and the property keeps its current colour.
                            If param.Length = 4 Then
                                alfa = CInt(param(0))
                                nr = CInt(param(1))
                                ng = CInt(param(2))
                                nb = CInt(param(3))

                                fi.SetValue(Me, System.Drawing.Color.FromArgb(alfa, nr, ng, nb))
                            End If

                        Case "System.Drawing.Font"
                            Dim noviFont As Drawing.Font = FontUcitajFont(attr.Value.ToString)
                            ' If FontUcitajFont returns Nothing, the current font is kept.
                            If Not noviFont Is Nothing Then
                                fi.SetValue(Me, noviFont)

                            End If

                        Case "System.DateTime"
                            ' An unparsable date is swallowed here, so the current date stays in
                            ' place.
                            Try
                                fi.SetValue(Me, Date.FromBinary(CLng(attr.Value)))
                            Catch ex As Exception

                            End Try

                        Case Else
                            ' Any other type is set from the raw string; if the types do not
                            ' match, the exception is caught below and the attribute is skipped.
                            fi.SetValue(Me, attr.Value)
                    End Select

                End If
                ' Reached after any attribute that did not throw, including ones that match no
                ' property, so a single harmless attribute is enough to make the result True.
                UcitajXmlOpcije = True

            Catch ex As Exception
            End Try

        Next

        ' The nested sections, the cache and the defaults below are applied only if the attribute
        ' loop succeeded at least once.
        If UcitajXmlOpcije = True Then

            If Not _PonudaAtikliDodatno Is Nothing Then
                Me._PonudaAtikliDodatno.ReadXml(xmlDok, "PonudaAtikliDodatno")
            End If

            If Not _FakturaAtikliDodatno Is Nothing Then
                Me._FakturaAtikliDodatno.ReadXml(xmlDok, "FakturaAtikliDodatno")
            End If
            If Not _OtpremnicaAtikliDodatno Is Nothing Then
                Me._OtpremnicaAtikliDodatno.ReadXml(xmlDok, "OtpremnicaAtikliDodatno")
            End If
            If Not _EuroRujanOpcije Is Nothing Then
                Me._EuroRujanOpcije.ReadXml(xmlDok, "EuroRujanOpcije")
            End If

            ' Caches the loaded XML as the last known options string.
            Me._StringOpcije = xmlDok.OuterXml

            ' ROĐENA FUNKCIJA PRI UČITAVANJU AŽURIRANJU OPCIJA 

            If String.IsNullOrEmpty(eRacuniEANArtikliKolona) Then eRacuniEANArtikliKolona = "Sifra"
            If String.IsNullOrEmpty(eRacuniEANUslugeKolona) Then eRacuniEANUslugeKolona = "Sifra"

            ' Provjera da su decimale iznosa postavljene pri ažuriranju
            If Not existingAttributes.Contains("FakturaIznosiDecimala") Then Me.FakturaIznosiDecimala = FakturaCijenaDecimala
            ' For example, XML that carries OtpremnicaCijenaDecimala="3" but no
            ' OtpremnicaIznosiDecimala leaves amounts at 3 decimals rather than the default of 2.
            If Not existingAttributes.Contains("OtpremnicaIznosiDecimala") Then Me.OtpremnicaIznosiDecimala = OtpremnicaCijenaDecimala
            If Not existingAttributes.Contains("PonudaIznosiDecimala") Then Me.PonudaIznosiDecimala = PonudaCijenaDecimala
            If Not existingAttributes.Contains("ArtikliIznosiDecimala") Then Me.ArtikliIznosiDecimala = ArtikliCijenaDecimala

        End If

    End Function

    ''' <summary>
    ''' Returns Adresa alone, or Adresa followed by a space and AdresaKBR when that is non-empty.
    ''' For example, "A" and "12" give "A 12", and "A" with an empty AdresaKBR gives "A".
    ''' </summary>
    Public Function DajPunuAdresu() As String
        Dim s As String = Adresa
        If AdresaKBR.Length > 0 Then s &= " " & AdresaKBR

        Return s

    End Function

    ''' <summary>
    ''' Reads the options string for bOpcijeLokalno.IDTvrtke from SQLite and applies it with
    ''' UcitajXmlOpcije. It returns False when there is no row, when the value is empty, or when
    ''' reading or parsing the XML fails.
    ''' </summary>
    Public Function UcitajOpcije() As Boolean

        Dim doc As New XmlDocument
        Using con As New SQLiteConnection(bOpcijeLokalno.ConnectionStringJezici)

            Try
                con.Open()

                Dim komanda As SQLiteCommand

                komanda = New SQLiteCommand("SELECT OpcijeString FROM Opcije WHERE IDTvrtka = @IDTvrtka LIMIT 1", con)
                komanda.Parameters.AddWithValue("@IDTvrtka", bOpcijeLokalno.IDTvrtke)
                ' ExecuteScalar returns Nothing when no row matches and DBNull for a NULL column;
                ' DBNull's ToString is empty, so a NULL value takes the empty-string branch.
                Dim _Varijable = komanda.ExecuteScalar
                If _Varijable Is Nothing Then
                    UcitajOpcije = False

                ElseIf _Varijable.ToString.Length > 0 Then

                    ' If the text is not well-formed XML, LoadXml throws and the Catch turns that
                    ' into False.
                    doc.LoadXml(_Varijable.ToString)

                    UcitajOpcije = True
                Else
                    UcitajOpcije = False
                End If
            Catch ex As Exception
                UcitajOpcije = False
            End Try

        End Using
        ' Applying the document happens after the connection is disposed and outside the Try, so
        ' an exception thrown while applying it reaches the caller.
        If UcitajOpcije = True Then

            UcitajOpcije = UcitajXmlOpcije(doc)
        End If

    End Function

    ''' <summary>
    ''' Loads options from an XML file. The document must contain at least one attribute that maps
    ''' to a persisted property. On any failure, a critical message box is shown and the function
    ''' returns False.
    ''' </summary>
    Public Function UcitajOpcijeFile(file_name As String) As Boolean
        Dim xmlDok As System.Xml.XmlDocument


        Try
            xmlDok = New XmlDocument
            ' With XmlResolver set to Nothing, the parser does not fetch external resources
            ' referenced by the file.
            xmlDok.XmlResolver = Nothing
            xmlDok.Load(file_name)

            ' The file is checked before anything is applied, so a file with no usable attribute
            ' changes no options.
            If provjeriDatotekaImaOpcije(xmlDok) Then
                Return UcitajXmlOpcije(xmlDok)
            Else
                Throw New Exception("Datoteka ne sadrži potrebne podatke.")
            End If

        Catch ex As Exception
            ' Exceptions from parsing, the check, or the load all end up here; the function then
            ' returns its default value, False.
            MsgBox("Došlo je do greške kod učitavanja opcija iz datoteke !!!" & vbCrLf &
                   "Opis greške :" + ex.Message, MsgBoxStyle.Critical, "Greška")
        End Try
    End Function

    ''' <summary>
    ''' Finds the Opcije element the same way UcitajXmlOpcije does. It returns True at the first
    ''' attribute that names a writable property without attributes, and False if none does.
    ''' </summary>
    Public Function provjeriDatotekaImaOpcije(xmlDok As XmlDocument) As Boolean

        Dim varijableNode As XmlNode

        ' The same declaration test as in the load, so a file that passes this check is read from
        ' the same element.
        If xmlDok.ChildNodes(0).InnerText = "version=""1.0"" standalone=""yes""" Then
            varijableNode = xmlDok.ChildNodes(1).ChildNodes(0)
        Else
            varijableNode = xmlDok.ChildNodes(0).ChildNodes(0)
        End If

        Dim fi As PropertyInfo


        For Each attr As XmlAttribute In varijableNode.Attributes
            Try
                fi = Me.GetType().GetProperty(attr.Name)

                If Not fi Is Nothing Then

                    ' Attributes of excluded properties are skipped rather than counted, so a file
                    ' that holds only those returns False.
                    If fi.GetCustomAttributes(False).Length > 0 Then Continue For
                    If fi.CanWrite = False Then Continue For

                    Return True

                End If

            Catch ex As Exception

            End Try

        Next

        ' Returns the function's default of False when the loop finds no usable attribute.
        Return provjeriDatotekaImaOpcije

    End Function

    ''' <summary>
    ''' Sets up the instance before any load or save can run.
    ''' </summary>
    Public Sub New()

        ' Publishes this instance through the shared bOpcijeTvrtka reference; constructing another
        ' instance replaces it.
        bOpcijeTvrtka = Me

        ' Creates the nested objects so that SpremiSettings and UcitajXmlOpcije find them non-null
        ' and process their sections.
        _PonudaAtikliDodatno = New DokumentUnosDodatno

        _FakturaAtikliDodatno = New DokumentUnosDodatno

        _OtpremnicaAtikliDodatno = New DokumentUnosDodatno

        _EuroRujanOpcije = New OpcijeEuro

    End Sub
    ''' <summary>
    ''' Raises PropertyChanged with the given name. Callers pass literal strings, so renaming a
    ''' property also requires updating its string or bound controls stop refreshing.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
End Class
