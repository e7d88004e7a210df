Imports System.IO
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

''' <summary>
''' Holds this workstation's settings in one object. Every writable property with no custom
''' attributes, plus two named exceptions, is written by reflection as an XML attribute and read
''' back through the same setter. Each setter's clamping and defaults therefore also apply to stored
''' values. The class also builds the database connection strings and raises PropertyChanged for
''' bound UI.
''' </summary>
Public Class OpcijeLokalno
    Implements INotifyPropertyChanged

    '
    ' Sidre postavke - globalne
    '
    Private _SidreneNePitajVise As Boolean
    ''' <summary>
    ''' A Browsable(False) attribute would normally exclude this property from persistence, because
    ''' JeSpremivoSvojstvo skips any property that has attributes. It is named explicitly there, so
    ''' it is still saved and loaded.
    ''' </summary>
    <Browsable(False)>
    Public Property SidreneNePitajVise As Boolean
        Get
            Return _SidreneNePitajVise
        End Get
        Set(value As Boolean)
            _SidreneNePitajVise = value
            NotifyPropertyChanged("SidreneNePitajVise")
        End Set
    End Property

    Private _SidreneCjeniciDirektorij As String = String.Empty
    Public Property SidreneCjeniciDirektorij As String
        Get
            Return _SidreneCjeniciDirektorij
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, so callers can test Length without checking
            ' for null first.
            _SidreneCjeniciDirektorij = If(value Is Nothing, String.Empty, value)
            NotifyPropertyChanged("SidreneCjeniciDirektorij")
        End Set
    End Property

    Private _SidreneFormatIzvoza As Byte
    Public Property SidreneFormatIzvoza As Byte
        Get
            Return _SidreneFormatIzvoza
        End Get
        Set(value As Byte)
            ' Only 0, 1 and 2 are accepted. When UcitajXmlOpcije loads a stored 3, this throw is
            ' caught for that one attribute, and the field keeps its previous value (0 by
            ' default).
            If (value > 2) Then Throw New ArgumentOutOfRangeException("value")
            _SidreneFormatIzvoza = value
            NotifyPropertyChanged("SidreneFormatIzvoza")
        End Set
    End Property

    Private _SidreneLokacijeXml As String = "<Lokacije />"
    Property SidreneLokacijeXml As String
        Get
            Return _SidreneLokacijeXml
        End Get
        Set(value As String)
            ' Null, empty or whitespace-only input is replaced by an empty Lokacije element, so
            ' this property never returns an empty string.
            _SidreneLokacijeXml = If(String.IsNullOrWhiteSpace(value), "<Lokacije />", value)
            NotifyPropertyChanged("SidreneLokacijeXml")
        End Set
    End Property

    Private _SidreneNormativiVrstaIzvoza As Byte
    Public Property SidreneNormativiVrstaIzvoza As Byte
        Get
            Return _SidreneNormativiVrstaIzvoza
        End Get
        Set(value As Byte)
            If (value > 2) Then Throw New ArgumentOutOfRangeException("value")
            ' This setter raises PropertyChanged only when the value actually changes. Reassigning
            ' the same value, as a reload does, causes no UI refresh, unlike the unconditional
            ' notifications in SidreneFormatIzvoza above.
            If (_SidreneNormativiVrstaIzvoza <> value) Then
                _SidreneNormativiVrstaIzvoza = value
                NotifyPropertyChanged("SidreneNormativiVrstaIzvoza")
            End If
        End Set
    End Property

    Private _SidreneGotoviProizvodiPdvOsnova As Byte
    Public Property SidreneGotoviProizvodiPdvOsnova As Byte
        Get
            Return _SidreneGotoviProizvodiPdvOsnova
        End Get
        Set(value As Byte)
            ' Same 0..2 range and change-only notification as SidreneNormativiVrstaIzvoza.
            If (value > 2) Then Throw New ArgumentOutOfRangeException("value")
            If (_SidreneGotoviProizvodiPdvOsnova <> value) Then
                _SidreneGotoviProizvodiPdvOsnova = value
                NotifyPropertyChanged("SidreneGotoviProizvodiPdvOsnova")
            End If
        End Set
    End Property

    Private _SidreneOpcijeProzorPrikazan As Boolean
    ''' <summary>
    ''' Like SidreneNePitajVise, this Browsable(False) property is still persisted because
    ''' JeSpremivoSvojstvo names it explicitly.
    ''' </summary>
    <Browsable(False)>
    Public Property SidreneOpcijeProzorPrikazan As Boolean
        Get
            Return _SidreneOpcijeProzorPrikazan
        End Get
        Set(value As Boolean)
            _SidreneOpcijeProzorPrikazan = value
            NotifyPropertyChanged("SidreneOpcijeProzorPrikazan")
        End Set
    End Property

    Private _SifreProizvodaBrojRedaka As Integer = 1000
    Public Property SifreProizvodaBrojRedaka As Integer
        Get
            Return _SifreProizvodaBrojRedaka
        End Get
        Set(value As Integer)
            ' The value is clamped to 1..10000: 0 becomes 1, 25000 becomes 10000 and 500 stays
            ' 500. A stored value passes through this clamp when it is loaded.
            _SifreProizvodaBrojRedaka = Math.Max(1, Math.Min(10000, value))
            NotifyPropertyChanged("SifreProizvodaBrojRedaka")
        End Set
    End Property

    Private _SifreProizvodaOdabraniLink As Integer
    Public Property SifreProizvodaOdabraniLink As Integer
        Get
            Return _SifreProizvodaOdabraniLink
        End Get
        Set(value As Integer)
            ' The value is clamped to 0..4, so -3 becomes 0 and 7 becomes 4. This setter and the
            ' next three raise no PropertyChanged.
            _SifreProizvodaOdabraniLink = Math.Max(0, Math.Min(4, value))
        End Set
    End Property

    Private _SifreProizvodaOdabranoSlovo As String = "SVE"
    Public Property SifreProizvodaOdabranoSlovo As String
        Get
            Return _SifreProizvodaOdabranoSlovo
        End Get
        Set(value As String)
            ' Blank or null input falls back to "SVE", so the stored filter letter is never empty.
            _SifreProizvodaOdabranoSlovo = If(String.IsNullOrWhiteSpace(value), "SVE", value)
        End Set
    End Property

    Private _SifreProizvodaStranica As Integer = 1
    Public Property SifreProizvodaStranica As Integer
        Get
            Return _SifreProizvodaStranica
        End Get
        Set(value As Integer)
            ' Page numbers start at 1: 0 or any negative value becomes 1.
            _SifreProizvodaStranica = Math.Max(1, value)
        End Set
    End Property

    Private _SifreProizvodaOdabraniRedakID As Integer = -1
    Public Property SifreProizvodaOdabraniRedakID As Integer
        Get
            Return _SifreProizvodaOdabraniRedakID
        End Get
        Set(value As Integer)
            ' -1 marks no selected row. Anything lower is raised to -1, so -5 becomes -1, while 0
            ' and positive IDs are kept.
            _SifreProizvodaOdabraniRedakID = Math.Max(-1, value)
        End Set
    End Property

    Private _SifrePartneriBrojRedaka As Integer = 1000
    Public Property SifrePartneriBrojRedaka As Integer
        Get
            Return _SifrePartneriBrojRedaka
        End Get
        Set(value As Integer)
            ' Same 1..10000 clamp as SifreProizvodaBrojRedaka, applied to the partner list.
            _SifrePartneriBrojRedaka = Math.Max(1, Math.Min(10000, value))
            NotifyPropertyChanged("SifrePartneriBrojRedaka")
        End Set
    End Property

    Private _SifrePartneriOdabranoSlovo As String = "SVI"
    Public Property SifrePartneriOdabranoSlovo As String
        Get
            Return _SifrePartneriOdabranoSlovo
        End Get
        Set(value As String)
            ' Blank or null input falls back to "SVI" for the partner list, not the "SVE" used for
            ' products.
            _SifrePartneriOdabranoSlovo = If(String.IsNullOrWhiteSpace(value), "SVI", value)
        End Set
    End Property

    Private _SifrePartneriStranica As Integer = 1
    Public Property SifrePartneriStranica As Integer
        Get
            Return _SifrePartneriStranica
        End Get
        Set(value As Integer)
            _SifrePartneriStranica = Math.Max(1, value)
        End Set
    End Property

    ''' <summary>
    ''' WNetGetConnection returns 0 on success and writes the remote name of a mapped local device
    ''' into lpRemoteName. lpnLength carries the buffer size in characters and is ByRef because the
    ''' API may update it.
    ''' </summary>
    <DllImport("mpr.dll", EntryPoint:="WNetGetConnection", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function WNetGetConnection(ByVal lpLocalName As String, ByVal lpRemoteName As  _
        System.Text.StringBuilder, ByRef lpnLength As Integer) As Integer
    End Function

    ''' <summary>
    ''' Rješava UNC putanju mapiranog diska
    ''' </summary>
    Private Function RijeseUNCPutanju(ByVal putanja As String) As String
        ' A path that already begins with either literal prefix is returned unchanged, without any
        ' lookup.
        If (putanja.StartsWith("\\\\") OrElse putanja.StartsWith("//")) Then Return putanja

        ' GetPathRoot gives "Z:\" for "Z:\Baza" and an empty string for a relative path. An empty
        ' root fails the next test and the input is returned as it is.
        Dim root As String = Path.GetPathRoot(putanja)
        Dim pocetak As String = String.Empty

        ' Only drive-letter roots are looked up; the two-character device name such as "Z:" is
        ' what WNetGetConnection expects.
        If (root.Length >= 2 AndAlso root(1) = ":"c) Then
            pocetak = root.Substring(0, 2)

            ' The buffer holds 300 characters. If the remote name is longer, the call returns
            ' non-zero and the original path is returned.
            Dim sFullPath As New System.Text.StringBuilder(300)
            Dim length As Integer = sFullPath.Capacity

            ' Example: "Z:\Baza\Firma" with Z: mapped to "\\srv\dijeljeno" gives suffix
            ' "\Baza\Firma" and result "\\srv\dijeljeno\Baza\Firma". A local or unmapped drive
            ' returns non-zero and falls through.
            If (WNetGetConnection(pocetak, sFullPath, length) = 0) Then
                Dim suffix As String = putanja.Substring(2)
                Return sFullPath.ToString & suffix
            End If
        End If

        ' Any path that was not resolved comes back exactly as given.
        Return putanja
    End Function


    ' Mrezne postavke
    Dim _MrezniDirektorij As String = String.Empty
    ''' <summary>
    ''' Holds the UNC form only when resolution changed the path and the resolved directory exists.
    ''' Otherwise it stays empty, and the getter falls back to the raw value.
    ''' </summary>
    Dim _MrezniDirektorijResolved As String = String.Empty

    ''' <summary>
    ''' Mrezni direktorij koji je koristen za sinkronizaciju sa mreznom bazom za vrijeme
    ''' rada programa
    ''' </summary>
    Public Property MrezniDirektorij() As String
        Get
            ' The getter prefers the resolved form. SpremiSettings reads through getters, so it
            ' stores the UNC path rather than the drive letter, and GenerirajConnectionString
            ' builds on the UNC path too.
            If (_MrezniDirektorijResolved.Length > 0) Then
                Return _MrezniDirektorijResolved
            End If

            Return _MrezniDirektorij
        End Get

        Set(value As String)
            _MrezniDirektorij = value
            ' The resolved value is cleared first, so a resolution from an earlier value never
            ' survives when the new value cannot be resolved.
            _MrezniDirektorijResolved = String.Empty

            If (value.Length > 0) Then
                ' Any failure in resolving the path or in Directory.Exists is swallowed; the raw
                ' value is still kept and returned by the getter.
                Try
                    Dim result As String = RijeseUNCPutanju(value)
                    If (result <> value AndAlso Directory.Exists(result)) Then
                        _MrezniDirektorijResolved = result
                    End If
                Catch
                End Try
            End If
        End Set
    End Property


    ''' <summary>
    ''' Ovime se definira da li program automatski osvježava bazu na mreži
    ''' </summary>
    Dim _MrezaAutoOsvjezavanje As Byte = 1
    ''' <summary>
    ''' The setting is stored as a byte but exposed, and therefore persisted, as a Boolean. Any
    ''' nonzero byte reads as True and only 0 reads as False.
    ''' </summary>
    Public Property MrezaAutoOsvjezavanje() As Boolean
        Get
            If _MrezaAutoOsvjezavanje = 0 Then
                Return False
            End If

            Return True
        End Get
        Set(ByVal nVar As Boolean)
            If nVar = True Then
                _MrezaAutoOsvjezavanje = 1
            Else
                _MrezaAutoOsvjezavanje = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Definira zadani interval automatskog osvježavanja mrežne baze
    ''' </summary>
    Dim _MrezaAutoOsvjezavanjeInterval As Integer = 60
    Public Property MrezaAutoOsvjezavanjeInterval() As Integer
        Get
            Return _MrezaAutoOsvjezavanjeInterval
        End Get
        Set(value As Integer)
            ' The interval has a floor of 5: 3 becomes 5 and 60 stays 60. There is no upper limit.
            If (value >= 5) Then
                _MrezaAutoOsvjezavanjeInterval = value
            Else
                _MrezaAutoOsvjezavanjeInterval = 5
            End If
        End Set
    End Property

    ''' <summary>
    ''' Da li program za odražavanje mreže prikazuje dijaloški box nakon sinkronizacije
    ''' </summary>
    Dim _MrezaAutoOsvjezavanjeNotify As Byte = 1
    ''' <summary>
    ''' Same byte-as-Boolean mapping as MrezaAutoOsvjezavanje: any nonzero byte reads True.
    ''' </summary>
    Public Property MrezaAutoOsvjezavanjeNotify() As Boolean
        Get
            If _MrezaAutoOsvjezavanjeNotify = 0 Then
                Return False
            End If

            Return True
        End Get
        Set(ByVal nVar As Boolean)
            If nVar = True Then
                _MrezaAutoOsvjezavanjeNotify = 1
            Else
                _MrezaAutoOsvjezavanjeNotify = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Koliko u milisekunda će se čekati nakon zatvaranja prozora za odražavanje baze
    ''' </summary>
    Dim _MrezaAutoOsvjezavanjeNotifyZatvoriInterval As Integer = 0
    Public Property MrezaAutoOsvjezavanjeNotifyZatvoriInterval() As Integer
        Get
            Return _MrezaAutoOsvjezavanjeNotifyZatvoriInterval
        End Get
        Set(ByVal nVar As Integer)
            ' There is no validation, so negative or very large values are stored as given.
            _MrezaAutoOsvjezavanjeNotifyZatvoriInterval = nVar
        End Set
    End Property


    '
    ' BACKUP postavke
    '
    Dim _BACK As Byte = 1

    Dim _BazaBackPath As String = String.Empty ' Default putanja baze podataka za Backup

    '
    '0 - kreirat ćemo običan File bez ikakve kompresije
    '1 - Kreirat ćemo File sa Passwordom
    '2 - Kreirat ćemo kompimirani 7zip File
    Dim _BazaBackFormat As Integer = 2

    Dim _BackupPath As String = String.Empty 'Za pamćenje default diretorija gdje će biti snimani backupi
    Dim _BackupIndex As Integer = 0 ' Zadnji index backupa
    Dim _AutoBackupIndex As Integer = 0 ' Zadnji index Autobackupa
    Dim _AutoBackupProvjeraVelicineBaze As Boolean = True

    ''' <summary>
    ''' Of the backup settings, only BazaBackPath raises PropertyChanged; the backup setters below
    ''' do not notify.
    ''' </summary>
    Public Property BazaBackPath() As String
        Get
            Return _BazaBackPath
        End Get
        Set(ByVal value As String)
            _BazaBackPath = value
            NotifyPropertyChanged("BazaBackPath")
        End Set
    End Property

    ''' <summary>
    ''' Only a byte of exactly 1 reads True here, unlike MrezaAutoOsvjezavanje where any nonzero
    ''' value reads True.
    ''' </summary>
    Public Property BACK() As Boolean
        Get
            If _BACK = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _BACK = 1
            Else
                _BACK = 0
            End If
        End Set
    End Property

    Public Property BazaBackFormat() As Integer
        Get
            Return _BazaBackFormat
        End Get
        Set(ByVal value As Integer)
            ' There is no range check: values outside the three formats listed above are stored as
            ' given.
            _BazaBackFormat = value
        End Set
    End Property

    Public Property BackupPath() As String
        Get
            Return _BackupPath
        End Get
        Set(ByVal value As String)
            _BackupPath = value
        End Set
    End Property

    Public Property BackupIndex() As Integer
        Get
            Return _BackupIndex
        End Get
        Set(ByVal value As Integer)
            ' A plain counter with no validation. The code that takes the next backup index is
            ' expected to read and increment it.
            _BackupIndex = value
        End Set
    End Property

    Public Property AutoBackupIndex() As Integer
        Get
            Return _AutoBackupIndex
        End Get
        Set(ByVal value As Integer)
            _AutoBackupIndex = value
        End Set
    End Property

    Public Property AutoBackupProvjeraVelicineBaze() As Boolean
        Get
            Return _AutoBackupProvjeraVelicineBaze
        End Get
        Set(ByVal value As Boolean)
            _AutoBackupProvjeraVelicineBaze = value
        End Set
    End Property

    ''' <summary>
    ''' This integer is the persisted form. ViseTvrtkiSinkroBool below is only a view over it.
    ''' </summary>
    Dim _ViseTvrtkiSinkro As Integer = 1
    Public Property ViseTvrtkiSinkro As Integer
        Get
            Return _ViseTvrtkiSinkro
        End Get
        Set(value As Integer)
            _ViseTvrtkiSinkro = value
        End Set
    End Property

    ''' <summary>
    ''' The Category attribute makes JeSpremivoSvojstvo skip this view, so only the integer is
    ''' saved. Any nonzero integer reads True (2 gives True), and writing goes through
    ''' ViseTvrtkiSinkro as 1 or 0.
    ''' </summary>
    <Category("Opcija")>
    Public Property ViseTvrtkiSinkroBool() As Boolean
        Get
            If _ViseTvrtkiSinkro = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                Me.ViseTvrtkiSinkro = 1
            Else
                Me.ViseTvrtkiSinkro = 0
            End If
        End Set
    End Property


    ''' <summary>
    ''' ZA spremanje formule od dokumenta
    ''' </summary>
    Dim _DokumentSpremanjeFormula As String = "<DOKUMENT> <PARTNER><BROJ><DATUM>"

    Public Property DokumentSpremanjeFormula() As String
        Get
            Return _DokumentSpremanjeFormula
        End Get
        Set(ByVal value As String)
            ' The formula text is stored as given; nothing here checks or expands its
            ' placeholders.
            _DokumentSpremanjeFormula = value
            NotifyPropertyChanged("DokumentSpremanjeFormula")
        End Set
    End Property

    Dim _DokumentSpremanjeHR As Integer = 0

    ''' <summary>
    ''' Only an integer of exactly 1 reads True; the setter writes 1 or 0 and then notifies.
    ''' </summary>
    Public Property DokumentSpremanjeHR() As Boolean
        Get
            If _DokumentSpremanjeHR = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _DokumentSpremanjeHR = 1
            Else
                _DokumentSpremanjeHR = 0
            End If
            NotifyPropertyChanged("DokumentSpremanjeHR")
        End Set
    End Property

    ''' <summary>
    ''' ZA spremanje prezimena i imena operatera 
    ''' </summary>
    Dim _PartnerName As String = String.Empty

    Public Property PartnerName() As String
        Get
            Return _PartnerName
        End Get
        Set(ByVal value As String)
            _PartnerName = value
        End Set
    End Property

    ''' <summary>
    ''' Koliko treba printati kopija kada se se printa odmah x API
    ''' </summary>
    Dim _DokumentiIspisBrojKopijaPovezi As Byte = 1

    ''' <summary>
    ''' Although the summary speaks of a copy count, the property exposes the byte as a Boolean: 1
    ''' is True and anything else is False.
    ''' </summary>
    Public Property DokumentiIspisBrojKopijaPovezi() As Boolean
        Get
            If _DokumentiIspisBrojKopijaPovezi = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _DokumentiIspisBrojKopijaPovezi = 1
            Else
                _DokumentiIspisBrojKopijaPovezi = 0
            End If
            NotifyPropertyChanged("DokumentiIspisBrojKopijaPovezi")
        End Set
    End Property

    ''' <summary>
    ''' Koliko treba printati kopija kada se se printa odmah x Program(InFarkt)
    ''' </summary>
    Dim _DokumentiIspisBrojKopijaProgram As Byte = 1

    ''' <summary>
    ''' Same 1/0 byte-as-Boolean mapping as DokumentiIspisBrojKopijaPovezi, with its own
    ''' notification.
    ''' </summary>
    Public Property DokumentiIspisBrojKopijaProgram() As Boolean
        Get
            If _DokumentiIspisBrojKopijaProgram = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _DokumentiIspisBrojKopijaProgram = 1
            Else
                _DokumentiIspisBrojKopijaProgram = 0
            End If
            NotifyPropertyChanged("DokumentiIspisBrojKopijaProgram")
        End Set
    End Property

    ''' <summary>
    ''' U koliko se kopiji ispisuje PDF Dokument 
    ''' </summary>
    Dim _DokumentiPDFIspisBrojStranice As Byte

    Public Property DokumentiPDFIspisBrojStranice() As Byte
        Get
            Return _DokumentiPDFIspisBrojStranice
        End Get
        Set(ByVal value As Byte)
            ' Any byte from 0 to 255 is accepted without a range check.
            _DokumentiPDFIspisBrojStranice = value
            NotifyPropertyChanged("DokumentiPDFIspisBrojStranice")
        End Set
    End Property

    'Podrška za POS ispise
    Dim _IspisPosOpcijeInicijalizirane As Boolean = False
    Public Property IspisPosOpcijeInicijalizirane() As Boolean
        Get
            Return _IspisPosOpcijeInicijalizirane
        End Get
        Set(ByVal nVar As Boolean)
            ' This is a plain flag with no side effects; nothing in this class sets it on its own.
            _IspisPosOpcijeInicijalizirane = nVar
        End Set
    End Property

    'Postavlja naziv printera gdje ce se ispisivati racuni
    Dim _IspisPOSPrinter As String = String.Empty
    Public Property IspisPOSPrinter() As String
        Get
            Return _IspisPOSPrinter
        End Get
        Set(ByVal nVar As String)
            ' The printer name is stored as given. provjeriImePos later checks it against the
            ' installed printers and may clear it.
            _IspisPOSPrinter = nVar
        End Set
    End Property

    Dim _IspisPOSVrsta As Integer
    ''' <summary>
    ''' 1 - Toplinski i impact printeri
    ''' </summary>
    Public Property IspisPOSVrsta() As Integer
        Get
            Return _IspisPOSVrsta
        End Get
        Set(ByVal nVar As Integer)
            ' There is no validation of the printer kind number.
            _IspisPOSVrsta = nVar
        End Set
    End Property

    'automatski ispis POS-a
    Dim _IspisPOS As Byte
    Public Property IspisPOS() As Byte
        Get
            Return _IspisPOS
        End Get
        Set(ByVal nVar As Byte)
            _IspisPOS = nVar
            ' IspisPOSBoolean is also notified because that read-only property is derived from
            ' this value and has no setter that could raise its own event.
            NotifyPropertyChanged("IspisPOS")
            NotifyPropertyChanged("IspisPOSBoolean")
        End Set
    End Property

    ''' <summary>
    ''' This property is read-only, so it is never persisted. It is True only for exactly 1, so a
    ''' stored 2 reads False.
    ''' </summary>
    Public ReadOnly Property IspisPOSBoolean As Boolean
        Get
            Return (IspisPOS = 1)
        End Get
    End Property

    'Broj slova u ispisu POS-a
    Dim _IspisPosSirinaSlova As Integer = 42
    ''' <summary>
    ''' Setera default vrijednost na 42
    ''' </summary>
    Public Property IspisPosSirinaSlova() As Integer

        Get
            Return _IspisPosSirinaSlova
        End Get
        Set(ByVal nVar As Integer)
            ' 0 means unset and is replaced by 42. Negative and other values are stored unchanged.
            If nVar = 0 Then
                nVar = 42
            End If
            _IspisPosSirinaSlova = nVar
        End Set
    End Property
    ''' <summary>
    ''' 0=ne unisimolovenje , 1=unisimolovenje
    ''' </summary>
    Dim _IspisPosHrvatskaSlova As Byte 'nebi trebalo više biti a to slova sa kvačicama

    Public Property IspisPosHrvatskaSlova() As Byte
        Get
            Return _IspisPosHrvatskaSlova
        End Get
        Set(ByVal nVar As Byte)
            _IspisPosHrvatskaSlova = nVar
        End Set
    End Property

    Dim _QRPosSirina As Integer = 140
    Public Property QRPosSirina() As Integer

        Get
            Return _QRPosSirina
        End Get
        Set(ByVal value As Integer)
            ' The QR width has a floor of 140: 100 becomes 140 and 200 stays 200.
            If value < 140 Then
                _QRPosSirina = 140
            Else
                _QRPosSirina = value
            End If

        End Set
    End Property

    Dim _IspisPOSBold As Byte
    ''' <summary>
    ''' nebi se trebalo nikada koristiti može biti zbunjujuće jer BOLD ne pokriva sve posebno neke tiskare
    ''' </summary>
    Public Property IspisPOSBold() As Byte
        Get
            Return _IspisPOSBold
        End Get

        Set(ByVal nVar As Byte)
            ' Any byte is stored; only 0 and 1 have meanings given in the comment.
            _IspisPOSBold = nVar ' 0=standard 1=BOLD
            NotifyPropertyChanged("IspisPOSBold")
        End Set
    End Property

    Dim _IspisPosMjera As Boolean = True
    ''' <summary>
    ''' Ispis mjere za pose
    ''' </summary>
    Public Property IspisPosMjera() As Boolean
        Get
            Return _IspisPosMjera
        End Get
        Set(ByVal nVar As Boolean)
            _IspisPosMjera = nVar
        End Set
    End Property

    Dim _IspisPosPopust As Boolean = True
    ''' <summary>
    ''' Ispis Popusta na fakturama
    ''' </summary>
    Public Property IspisPosPopust() As Boolean
        Get
            Return _IspisPosPopust
        End Get
        Set(ByVal nVar As Boolean)
            _IspisPosPopust = nVar
        End Set
    End Property

    Dim _IspisPosRacunR1 As Byte
    ''' <summary>
    ''' Da li je racun R1= 1  , ako je R2 onda je 0
    ''' </summary>
    Public Property IspisPosRacunR1() As Byte
        Get
            Return _IspisPosRacunR1
        End Get
        Set(ByVal nVar As Byte)
            ' Any byte is accepted; only 1 and 0 have a documented meaning.
            _IspisPosRacunR1 = nVar
        End Set
    End Property

    Dim _IspisPosFakturaIspisMBTvrtke As Boolean
    ''' <summary>
    ''' da li ce se printat matični broj tvrtke na zaglavju racuna
    ''' </summary>
    Public Property IspisPosFakturaIspisMBTvrtke() As Boolean

        Get
            Return _IspisPosFakturaIspisMBTvrtke
        End Get

        Set(ByVal value As Boolean)
            _IspisPosFakturaIspisMBTvrtke = value
        End Set
    End Property

    Dim _IspisPosFakturaHeaderOIB As Boolean
    ''' <summary>
    '''Fiskalizacija 2018 Da li ce se prikazat OIB na Header-U
    ''' </summary>
    Public Property IspisPosFakturaHeaderOIB() As Boolean

        Get
            Return _IspisPosFakturaHeaderOIB
        End Get

        Set(ByVal value As Boolean)
            _IspisPosFakturaHeaderOIB = value
        End Set
    End Property

    Dim _IspisPosFakturaHeaderIBAN As Boolean
    ''' <summary>
    ''' Da li ce se napravit z poziv na broj 
    ''' </summary>
    Public Property IspisPosFakturaHeaderIBAN() As Boolean

        Get
            Return _IspisPosFakturaHeaderIBAN
        End Get

        Set(ByVal value As Boolean)
            _IspisPosFakturaHeaderIBAN = value
        End Set
    End Property

    Dim _IspisPosFakturaIspisZiroTvrtka As Boolean
    ''' <summary>
    ''' Da li ce se printati žiro račun banke na zaglavlju racuna
    ''' </summary>
    Public Property IspisPosFakturaIspisZiroTvrtka() As Boolean

        Get
            Return _IspisPosFakturaIspisZiroTvrtka
        End Get

        Set(ByVal value As Boolean)
            _IspisPosFakturaIspisZiroTvrtka = value
        End Set
    End Property

    Dim _IspisPosFakturaIspisBanka As Boolean
    ''' <summary>
    ''' Da li ce se printati žiro račun banke na zaglavlju racuna
    ''' </summary>
    Public Property IspisPosFakturaIspisBanka() As Boolean

        Get
            Return _IspisPosFakturaIspisBanka
        End Get

        Set(ByVal value As Boolean)
            _IspisPosFakturaIspisBanka = value
        End Set
    End Property

    Dim _IspisPosFakturaIspisKontaktTvrtka As Boolean
    ''' <summary>
    ''' Da li ce se printati Kontak telefon tvrtke na zaglavu računa
    ''' </summary>
    Public Property IspisPosFakturaIspisKontaktTvrtka() As Boolean

        Get
            Return _IspisPosFakturaIspisKontaktTvrtka
        End Get

        Set(ByVal value As Boolean)
            _IspisPosFakturaIspisKontaktTvrtka = value
        End Set
    End Property

    Dim _IspisPosFakturaIspisMail As Boolean
    ''' <summary>
    ''' Da li ce se printati Email tvrtke na zaglavu računa
    ''' </summary>
    Public Property IspisPosFakturaIspisMail() As Boolean

        Get
            Return _IspisPosFakturaIspisMail
        End Get

        Set(ByVal value As Boolean)
            _IspisPosFakturaIspisMail = value
        End Set
    End Property

    Dim _IspisPosFakturePoslovnaJedinica As Boolean
    Public Property IspisPosFakturePoslovnaJedinica() As Boolean

        Get
            Return _IspisPosFakturePoslovnaJedinica
        End Get
        Set(ByVal value As Boolean)
            _IspisPosFakturePoslovnaJedinica = value
        End Set
    End Property

    Dim _IspisPosFakturePoslovnaJedinicaTekst As String = String.Empty
    Public Property IspisPosFakturePoslovnaJedinicaTekst() As String

        Get
            Return _IspisPosFakturePoslovnaJedinicaTekst
        End Get
        Set(ByVal value As String)
            _IspisPosFakturePoslovnaJedinicaTekst = value
        End Set
    End Property


    Dim _IspisPosFaktureIzradio As Boolean
    ''' <summary>
    ''' Da li ce se ispisivati Izradio/la kod ispisa fakture-racun na zaglavu
    ''' </summary>
    Public Property IspisPosFaktureIzradio() As Boolean

        Get
            Return _IspisPosFaktureIzradio
        End Get

        Set(ByVal value As Boolean)
            _IspisPosFaktureIzradio = value
        End Set
    End Property

    Dim _IspisPosNaslovFaktura As String = String.Empty
    ''' <summary>
    ''' Upisuje se naslov koji ce biti ispisan umjesto naslova FAKTURA ili RAČUN
    ''' </summary>
    Public Property IspisPosNaslovFaktura() As String

        Get
            Return _IspisPosNaslovFaktura
        End Get

        Set(ByVal value As String)
            _IspisPosNaslovFaktura = value
        End Set
    End Property

    Dim _IspisPosNaslovFakturaMalo As String = String.Empty
    ''' <summary>
    ''' Dodatni Naslov sa strane (ako zatreba neki freetekst ubaciti)  ('R' if racun or 'F' is faktura)
    ''' </summary>
    Public Property IspisPosNaslovFakturaMalo() As String

        Get
            Return _IspisPosNaslovFakturaMalo
        End Get

        Set(ByVal value As String)
            _IspisPosNaslovFakturaMalo = value
        End Set
    End Property

    Dim _IspisPosRacunTXTDodatni As String = String.Empty
    ''' <summary>
    ''' Dodatni FreeText na footeru
    ''' </summary>
    Public Property IspisPosRacunTXTDodatni() As String

        Get
            Return _IspisPosRacunTXTDodatni
        End Get

        Set(ByVal value As String)
            _IspisPosRacunTXTDodatni = value
        End Set
    End Property

    '
    ' Radni direktorij
    '
    Dim _RadniDirektorij As String = String.Empty
    Public Property RadniDirektorij() As String
        Get
            ' An empty field falls back to a folder under My Documents. Because SpremiSettings
            ' reads through this getter, that fallback path is what gets saved, so an empty
            ' setting comes back non-empty after a save and reload.
            If _RadniDirektorij.Length = 0 Then
                Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP"
            End If

            Return _RadniDirektorij
        End Get

        Set(value As String)
            ' Any string is accepted here; the trailing backslash is removed only at load time, in
            ' UcitajXmlOpcije.
            _RadniDirektorij = value
            NotifyPropertyChanged("RadniDirektorij")
        End Set
    End Property

    'Definirano nakom što se završi sa štampom, ili treba odmah printati ili od dijalogBOX-a tražiti
    ' 0 - automatsko printanje, 1 - na upit
    Dim _PDFCreateAction As Integer

    Public Property PDFCreateAction() As Integer
        Get
            Return _PDFCreateAction
        End Get
        Set(ByVal nVar As Integer)
            ' There is no range check; values other than the two described above are stored as
            ' given.
            _PDFCreateAction = nVar
        End Set
    End Property

    'Podešavamo AutoKomplite u login-u na LOGIN ili PIN 
    Dim _AutoKompleteLogin As String = String.Empty 'Možemo staviti LOGIN ili PIN i ako nije ničeg stavljeno smatra se LOGIN

    Public Property AutoKompleteLogin() As String
        Get
            Return _AutoKompleteLogin
        End Get
        Set(ByVal nVar As String)
            _AutoKompleteLogin = nVar
        End Set
    End Property
    '
    'VRijednost zadnje obavijesti
    '
    Dim _ZadnjaObavijest As Integer = 1

    Public Property ZadnjaObavijest() As Integer
        Get
            Return _ZadnjaObavijest
        End Get
        Set(ByVal nVar As Integer)
            ' Each assignment notifies listeners, even when the number has not changed.
            _ZadnjaObavijest = nVar
            NotifyPropertyChanged("ZadnjaObavijest")
        End Set
    End Property

    '
    ' Default putanja gdje koji ce se spremati PDF-ovi
    Dim _SpremanjePdfPath As String = String.Empty

    Public Property SpremanjePdfPath() As String
        Get
            Return _SpremanjePdfPath
        End Get
        Set(ByVal nVar As String)
            _SpremanjePdfPath = nVar
        End Set
    End Property

    'Za pamćenje Default putanje gdje su slike partnera
    Dim _PartneriLogoPath As String = String.Empty
    Public Property PartneriLogoPath() As String
        Get
            Return _PartneriLogoPath
        End Get
        Set(ByVal value As String)
            _PartneriLogoPath = value
        End Set
    End Property

    'Za pamćenje Default putanje bilo kojeg printa iz program RAČUNI izvodi sve što se printa
    Dim _IzvodiPath As String = String.Empty

    Public Property IzvodiPath() As String
        Get
            Return _IzvodiPath
        End Get
        Set(ByVal value As String)
            _IzvodiPath = value
        End Set
    End Property

    ''' <summary>
    ''' Definira da li je prikazan početni prozor tip Mainframe
    ''' </summary>
    Dim _PocetniProzorPrikazan As Byte = 0
    Public Property PocetniProzorPrikazan() As Byte
        Get
            Return _PocetniProzorPrikazan
        End Get
        Set(ByVal nVar As Byte)
            _PocetniProzorPrikazan = nVar
        End Set
    End Property

    ''' <summary>
    ''' Pamti koliko je puta čovječe ispalo iz terminala, samo na lokalnoj bazi pamtimo ovo broji
    ''' </summary>
    Dim _OdrzavanjeCount As Integer

    Public Property OdrzavanjeCount() As Integer
        Get
            Return _OdrzavanjeCount
        End Get
        Set(ByVal nVar As Integer)
            _OdrzavanjeCount = nVar
            ' Each assignment immediately writes the whole option set through SpremiSettings.
            ' While Ucitavam is True that call does nothing, which stops a load from saving
            ' half-applied values.
            SpremiSettings()
        End Set
    End Property

    'Jedino na Lokalnoj pamtimo da li nadogranju sa programom ili ne
    Dim _ProvjeraZaNadogranje As Integer = 1

    Public Property ProvjeraZaNadogranje() As Integer
        Get
            Return _ProvjeraZaNadogranje
        End Get
        Set(ByVal nVar As Integer)
            _ProvjeraZaNadogranje = nVar
        End Set
    End Property

    ''' <summary>
    ''' The Category attribute keeps this Boolean view out of persistence; the integer
    ''' ProvjeraZaNadogranje is what gets stored.
    ''' </summary>
    <Category("Opcija")>
    Public Property ProvjeraZaNadogranjeBool() As Boolean
        Get
            ' Only exactly 1 reads True, so a stored 2 reads False. This is the opposite
            ' convention from ViseTvrtkiSinkroBool, where any nonzero value reads True.
            If _ProvjeraZaNadogranje = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                Me.ProvjeraZaNadogranje = 1
            Else
                Me.ProvjeraZaNadogranje = 0
            End If


        End Set
    End Property

    'OVO SE MORA VERZIJOMA SALJAT PROGRAMU
    '
    Dim _DatumZaOdrzavanje As New Date(2025, 12, 31)
    ''' <summary>
    ''' This property is read-only, so JeSpremivoSvojstvo skips it and it is neither saved nor
    ''' loaded; the value comes only from the field initializer.
    ''' </summary>
    <Category("Opcija")>
    Public ReadOnly Property DatumZaOdrzavanje() As Date
        Get
            Return _DatumZaOdrzavanje
        End Get
    End Property

    ''' <summary>
    ''' This auto-property carries no attributes and is writable, so it is saved and loaded like the
    ''' other plain options.
    ''' </summary>
    Property OznacavanjeFiskaliziraniObavijest As Boolean = False

    ''' <summary>
    ''' Prvo provjeravamo da li je postavljenje na svojstvima da se printaju računi za ispis
    ''' POS-ova ako je postavljeno onda provjeravamo u instaliranje printera dal je tu
    ''' </summary>
    Function provjeriImePos() As Byte
        ' Any exception while enumerating printers is reported in a message box and not rethrown.
        Try
            ' With no printer configured, the generic text-only driver is picked if it is
            ' installed; otherwise the name stays empty. The field is written directly, so no
            ' notification or save follows.
            If IspisPOSPrinter.Length = 0 Then
                For I As Integer = 0 To PrinterSettings.InstalledPrinters.Count - 1
                    If PrinterSettings.InstalledPrinters.Item(I) = "Generic / Text Only" Then
                        _IspisPOSPrinter = "Generic / Text Only"
                        Exit For
                    End If
                Next I
            Else

                ' A configured name is kept only if it matches an installed printer's name
                ' exactly.
                For I As Integer = 0 To PrinterSettings.InstalledPrinters.Count - 1
                    If PrinterSettings.InstalledPrinters.Item(I) = _IspisPOSPrinter Then
                        Exit Function
                    End If
                Next I

                ' When the configured printer is no longer installed, the name is cleared and
                ' stays empty until it is set again.
                _IspisPOSPrinter = String.Empty
            End If

        Catch ex As Exception
            MsgBox("Došlo je do greške kod provijere pisača !!!" & vbCrLf &
                   "Poruka greške : " & ex.Message, MsgBoxStyle.Critical, "Sistemska greška")
        End Try
    End Function

    ''' <summary>
    ''' Ucitavanje ako je dobilo imena datoteke ostali sa uzima iz baze i ga preko XMl učitava
    ''' </summary>
    Private Function UcitajOpcije() As Boolean
        ' The options are read through the local connection string, not the company connection, so
        ' they belong to this workstation whatever database the program uses.
        Dim xmlDok As New Xml.XmlDocument
        Using connect As New SQLite.SQLiteConnection(_LocalConnectionString)
            Try
                connect.Open()
                ' Only the newest row by ID is read. SpremiSettingsBaza updates every row, so
                ' after any save all rows hold the same XML.
                Dim cmd As New SQLite.SQLiteCommand("SELECT Opcije FROM OpcijeLokalno ORDER BY ID DESC LIMIT 1", connect)
                Dim sqlResult As Object = cmd.ExecuteScalar

                ' When there is no row, or the row holds an empty string, the result is False and
                ' the field defaults stay in effect.
                If sqlResult Is Nothing Then
                    UcitajOpcije = False
                ElseIf sqlResult.ToString.Length > 0 Then
                    xmlDok.LoadXml(sqlResult.ToString)
                    UcitajOpcije = True
                Else
                    UcitajOpcije = False
                End If
            Catch ex As Exception
                ' A failure to open, query or parse the stored XML gives False, so the caller sees
                ' the same result as for an empty table.
                UcitajOpcije = False
            Finally
                connect.Close()
            End Try
        End Using

        ' The XML is applied only after the connection is closed. The result then becomes whether
        ' UcitajXmlOpcije got through at least one attribute.
        If UcitajOpcije Then UcitajOpcije = UcitajXmlOpcije(xmlDok)

    End Function

    ''' <summary>
    ''' Ucitavanje opcija iz datoteke
    ''' </summary>
    ''' <param name="file_name">Putanja datoteke s opcijama</param>
    Function UcitajOpcijeFile(ByVal file_name As String) As Boolean
        Try
            Dim xmlDok As New Xml.XmlDocument
            ' A missing file or non-XML content throws here, lands in the Catch, and leaves the
            ' function's default return value of False.
            xmlDok.Load(file_name)

            ' A file that names none of this class's persisted properties is rejected, so a file
            ' for another options class is not silently applied.
            If provjeriDatotekaImaOpcije(xmlDok) = True Then
                UcitajOpcijeFile = UcitajXmlOpcije(xmlDok)
            Else
                Throw New Exception("Datoteka ne sadrži potrebne podatke.")
            End If
        Catch ex As Exception
            MsgBox("Došlo je do greške kod učitavanja opcija iz datoteke !!!" & vbCrLf & "Opis greške :" & ex.Message, MsgBoxStyle.Critical,
                   "Greška")
        End Try
    End Function

    ''' <summary>
    ''' Provjerava da li XML dokument sadrži opcije ove klase
    ''' </summary>
    ''' <param name="xmlDok">XML podatak iz kojeg se čita</param>
    Private Function provjeriDatotekaImaOpcije(xmlDok As Xml.XmlDocument) As Boolean
        Dim glXMLnode As Xml.XmlNode
        ' When the first node is exactly this XML declaration, the options element is the first
        ' child of the second node; otherwise it is the first child of the first node.
        ' SpremiSettings output, "<root><Opcije .../></root>", takes the second branch.
        If xmlDok.ChildNodes(0).InnerText = "version=""1.0"" standalone=""yes""" Then
            glXMLnode = xmlDok.ChildNodes(1).ChildNodes(0)
        Else
            glXMLnode = xmlDok.ChildNodes(0).ChildNodes(0)
        End If

        ' Returns True at the first attribute that names a persisted property. The match uses
        ' GetProperty, so names must match exactly.
        For Each xmlAttr As Xml.XmlAttribute In glXMLnode.Attributes
            Try
                ' An exception from the property lookup skips only that attribute, and the scan
                ' goes on.
                Dim _property As Reflection.PropertyInfo = Me.GetType.GetProperty(xmlAttr.Name)
                If _property IsNot Nothing AndAlso JeSpremivoSvojstvo(_property) Then
                    Return True
                End If
            Catch ex As Exception
            End Try
        Next

        Return False
    End Function

    ''' <summary>
    ''' Each attribute is applied through the property's own setter, so clamps, defaults, the range
    ''' throws and PropertyChanged all take effect during a load. Attributes naming no property, or
    ''' a property JeSpremivoSvojstvo rejects, are skipped.
    ''' </summary>
    Private Function UcitajXmlOpcije(xmlDok As Xml.XmlDocument) As Boolean
        Dim glXMLnode As Xml.XmlNode
        If xmlDok.ChildNodes(0).InnerText = "version=""1.0"" standalone=""yes""" Then
            glXMLnode = xmlDok.ChildNodes(1).ChildNodes(0)
        Else
            glXMLnode = xmlDok.ChildNodes(0).ChildNodes(0)
        End If

        ' Each attribute has its own Try, so a bad value, such as CInt on "abc" or a setter that
        ' throws, skips only that attribute and leaves its default.
        For Each xmlAttr As Xml.XmlAttribute In glXMLnode.Attributes
            Try
                Dim _property As Reflection.PropertyInfo = Me.GetType.GetProperty(xmlAttr.Name)
                If _property IsNot Nothing AndAlso JeSpremivoSvojstvo(_property) Then
                    ' The type is chosen by its full name. These cases must stay in step with the
                    ' ones in SpremiSettings, or a value will be written and read in different
                    ' forms.
                    Select Case _property.PropertyType.ToString
                        Case "System.String"
                            _property.SetValue(Me, xmlAttr.Value, Nothing)
                        Case "System.Boolean"
                            ' CBool reads "True" and "False", which is the form Boolean.ToString
                            ' writes when saving.
                            _property.SetValue(Me, CBool(xmlAttr.Value), Nothing)
                        Case "System.Byte"
                            _property.SetValue(Me, CByte(xmlAttr.Value), Nothing)
                        Case "System.Int32"
                            _property.SetValue(Me, CInt(xmlAttr.Value), Nothing)
                        Case "System.Decimal"
                            ' Decimals are stored as OLE Automation currency integers, the value
                            ' times 10000, so "125000" loads as 12.5.
                            _property.SetValue(Me, Decimal.FromOACurrency(CLng(xmlAttr.Value)), Nothing)
                        Case "System.Drawing.Color"
                            ' Colors are stored as "A;R;G;B", so "255;0;128;255" gives an opaque
                            ' color. A string with any other number of parts is ignored, and the
                            ' property keeps its value.
                            Dim components As String() = xmlAttr.Value.Split(";".ToCharArray)
                            If components.Length = 4 Then
                                Dim cA As Integer = CInt(components(0))
                                Dim cR As Integer = CInt(components(1))
                                Dim cG As Integer = CInt(components(2))
                                Dim cB As Integer = CInt(components(3))

                                _property.SetValue(Me, Color.FromArgb(cA, cR, cG, cB), Nothing)
                            End If
                        Case "System.Drawing.Font"
                            Dim _font As Font = FontUcitajFont(xmlAttr.Value.ToString)
                            ' If FontUcitajFont returns Nothing, the property keeps its current
                            ' font.
                            If _font IsNot Nothing Then _property.SetValue(Me, _font, Nothing)
                        Case "System.DateTime"
                            Try
                                ' A date that cannot be read is ignored by this inner Try, and the
                                ' property keeps its current value.
                                _property.SetValue(Me, Date.FromBinary(CLng(xmlAttr.Value)), Nothing)
                            Catch ex As Exception
                            End Try
                        Case Else
                            ' Other types receive the raw string. For a non-string property
                            ' SetValue throws, and the outer Catch skips the attribute.
                            _property.SetValue(Me, xmlAttr.Value, Nothing)
                    End Select
                End If

                ' This is set after every attribute that got through without an exception,
                ' including names that match no property. The function is False only when there
                ' are no attributes or every one failed.
                UcitajXmlOpcije = True
            Catch ex As Exception
            End Try
        Next

        ' One trailing backslash is removed, so "D:\Rad\" becomes "D:\Rad". This runs even when
        ' nothing loaded, and its assignment raises PropertyChanged.
        If RadniDirektorij.EndsWith("\") Then
            RadniDirektorij = RadniDirektorij.Remove(RadniDirektorij.Length - 1, 1)
        End If
    End Function


    ''' <summary>
    ''' Sprema postavke u bazu ili datoteku
    ''' </summary>
    ''' <param name="_FileName">Putanja datoteke; ako nije zadana sprema se u bazu</param>
    Function SpremiSettings(Optional _FileName As String = Nothing) As Boolean
        ' While Ucitavam is True nothing is written and the function returns False. This is what
        ' makes the save in the OdrzavanjeCount setter harmless during construction.
        If Not Ucitavam Then
            Dim _properties() As Reflection.PropertyInfo
            ' GetProperties returns all public properties; the filter below cuts them down to the
            ' same set that UcitajXmlOpcije accepts, so saving and loading cover identical names.
            _properties = Me.GetType.GetProperties

            Dim xmlDok As New Xml.XmlDocument
            xmlDok.LoadXml("<root></root>")

            Dim xmlRoot As Xml.XmlElement = xmlDok.DocumentElement
            Dim xmlOpcije As Xml.XmlElement = xmlDok.CreateElement("Opcije")
            xmlRoot.AppendChild(xmlOpcije)

            Dim xmlAttr As Xml.XmlAttribute

            For Each _property As Reflection.PropertyInfo In _properties
                If Not JeSpremivoSvojstvo(_property) Then Continue For

                ' Each persisted property becomes one attribute on the Opcije element, named after
                ' the property so the loader can find it with GetProperty.
                xmlAttr = xmlDok.CreateAttribute(_property.Name)
                Select Case _property.PropertyType.ToString
                    Case "System.String", "System.Int32", "System.Integer", "System.Byte", "System.Boolean"
                        ' These are written with ToString: Booleans become "True" or "False" and
                        ' numbers become their plain text, which CBool, CByte and CInt read back.
                        xmlAttr.Value = _property.GetValue(Me, Nothing).ToString
                    Case "System.Decimal"
                        ' 12.5 is written as 125000, the same scaling that Decimal.FromOACurrency
                        ' reverses at load.
                        xmlAttr.Value = Decimal.ToOACurrency(CDec(_property.GetValue(Me, Nothing))).ToString
                    Case "System.Drawing.Color"
                        Dim _Color As Color = CType(_property.GetValue(Me, Nothing), Color)
                        ' The four components are written in the A;R;G;B order that
                        ' UcitajXmlOpcije expects.
                        xmlAttr.Value = _Color.A.ToString & ";" & _Color.R.ToString & ";" & _Color.G.ToString & ";" & _Color.B.ToString
                    Case "System.Drawing.Font"
                        xmlAttr.Value = FontDajFontString(CType(_property.GetValue(Me, Nothing), Font))
                    Case "System.DateTime"
                        ' ToBinary keeps both the ticks and the DateTimeKind, and Date.FromBinary
                        ' restores both at load.
                        xmlAttr.Value = CDate(_property.GetValue(Me, Nothing)).ToBinary.ToString
                    Case Else
                        xmlAttr.Value = _property.GetValue(Me, Nothing).ToString
                End Select

                xmlOpcije.Attributes.Append(xmlAttr)
            Next

            ' In Visual Basic an empty string equals Nothing here, so both Nothing and "" send the
            ' XML to the database.
            If _FileName = Nothing Then
                SpremiSettings = SpremiSettingsBaza(xmlDok.OuterXml)
            Else
                Try
                    ' Any save error, such as a bad path or a locked file, gives False without a
                    ' message.
                    xmlDok.Save(_FileName)
                    SpremiSettings = True
                Catch ex As Exception
                    SpremiSettings = False
                End Try
            End If

            xmlDok = Nothing
        End If
    End Function

    ''' <summary>
    ''' Spremanje opcija u bazu podatak
    ''' </summary>
    ''' <param name="xmlString">XML s opcijama</param>
    Private Function SpremiSettingsBaza(ByVal xmlString As String) As Boolean
        ' This is the same local database that UcitajOpcije reads from.
        Using connection As New SQLite.SQLiteConnection(LocalConnectionString)
            Try
                connection.Open()
                Dim cmd As New SQLite.SQLiteCommand("SELECT COUNT(*) FROM OpcijeLokalno ", connection)
                Dim count As Object = cmd.ExecuteScalar

                If count IsNot Nothing Then
                    ' An empty table gets one inserted row. Otherwise an UPDATE with no WHERE
                    ' clause rewrites every row, which keeps UcitajOpcije's newest-row read
                    ' consistent.
                    If count.ToString = "0" Then
                        cmd.CommandText = "INSERT INTO OpcijeLokalno(Opcije) VALUES (@OpcijeString)"
                    Else
                        cmd.CommandText = "UPDATE OpcijeLokalno SET Opcije=@OpcijeString"
                    End If

                    cmd.Parameters.AddWithValue("@OpcijeString", xmlString)

                    ' True when at least one row was written. Any exception gives False.
                    Return cmd.ExecuteNonQuery > 0
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            Finally
                connection.Close()
            End Try
        End Using
    End Function

    Function ProvijeraUserName(UserName As String) As Boolean
        ' Two fixed operator codes are accepted without a database query.
        If UserName = "Infarkt" Or UserName = "master" Then Return True

        ' This uses the company database connection, so GenerirajConnectionString must have run
        ' first, as the constructor ensures.
        Using connection As New SQLite.SQLiteConnection(_ConnectionString)
            Try
                connection.Open()

                Dim command As SQLite.SQLiteCommand =
                    New SQLite.SQLiteCommand("SELECT Ime FROM Operateri WHERE Aktivan >0 AND Sifra = @Sifra LIMIT 1", connection)
                command.Parameters.AddWithValue("@Sifra", UserName)

                Dim ime As Object = command.ExecuteScalar

                ' A code counts as valid only if an active operator row with a non-null Ime
                ' exists.
                If ime IsNot Nothing AndAlso (Not ime.Equals(DBNull.Value)) Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                MsgBox("Došlo je do greške kod prijave operatera !!!" & vbCrLf & "Opis greške :" & ex.Message, MsgBoxStyle.Critical, "Greška")
                Return False
            Finally
                connection.Close()
                connection.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Provjera lozinke operatera
    ''' </summary>
    ''' <param name="UserName">Šifra operatera</param>
    ''' <param name="lozinka">Lozinka operatera</param>
    ''' <returns>ID operatera ili -1</returns>
    Function ProvijeraLozinka(ByVal UserName As String, ByVal lozinka As String) As Integer
        Using connection As New SQLite.SQLiteConnection(_ConnectionString)
            Try
                connection.Open()

                Dim command As SQLite.SQLiteCommand =
                    New SQLite.SQLiteCommand("SELECT Lozinka, ID FROM Operateri WHERE Aktivan >0 AND Sifra = @Sifra", connection)
                command.Parameters.AddWithValue("@Sifra", UserName)

                Dim reader As SQLite.SQLiteDataReader = command.ExecuteReader(CommandBehavior.SingleRow)

                If reader.Read Then
                    ' The stored password is decrypted with an Encoder built from the key literal,
                    ' and the plain result is compared with the typed password.
                    Dim enc As New Encoder("<OPERATER_LOZINKA_KLJUC>")

                    ' The passwords must be equal strings; on a match the operator's ID is
                    ' returned, otherwise -1.
                    If enc.EnigmaDecrypt(reader("Lozinka").ToString) = lozinka Then
                        ProvijeraLozinka = CInt(reader("ID"))
                    Else
                        ProvijeraLozinka = -1
                    End If
                Else
                    ProvijeraLozinka = -1
                End If
                reader.Close()

            Catch ex As Exception
                MsgBox("Došlo je do greške kod prijave operatera !!!" & vbCrLf & "Opis greške :" & ex.Message, MsgBoxStyle.Critical, "Greška")
                ' Any database or decryption error is reported in a message box and treated as a
                ' failed login.
                ProvijeraLozinka = -1
            Finally
                connection.Close()
                connection.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Ponaša se isto kao i SpremiSettings samo što je sada treći parametar tvrtka setera
    ''' </summary>
    ''' <param name="_FileName">Putanja datoteke</param>
    Function SpremiSettingsSVE(_FileName As String) As Boolean
        ' Like SpremiSettings, nothing is written while loading.
        If Ucitavam Then Return False

        Dim xmlDok As New Xml.XmlDocument
        xmlDok.LoadXml("<root></root>")

        Dim xmlRoot As Xml.XmlElement = xmlDok.DocumentElement
        Dim xmlOpcije As Xml.XmlElement = xmlDok.CreateElement("Opcije")
        xmlRoot.AppendChild(xmlOpcije)
        Dim xmlAttr As Xml.XmlAttribute

        ' Pass 1 writes this object, pass 2 the company options and pass 3 the operator options,
        ' all into one Opcije element. If a property name occurs in more than one object,
        ' Attributes.Append replaces the earlier attribute, so the later pass's value wins.
        For iteration As Integer = 1 To 3
            Dim classObject As Object = Nothing
            Dim _properties() As Reflection.PropertyInfo

            Select Case iteration
                Case 1
                    classObject = Me
                    _properties = Me.GetType.GetProperties
                Case 2
                    classObject = bOpcijeTvrtka
                    _properties = bOpcijeTvrtka.GetType.GetProperties
                Case 3
                    classObject = bOpcijeOperater
                    _properties = bOpcijeOperater.GetType.GetProperties
            End Select

            For Each _property As Reflection.PropertyInfo In _properties
                If Not JeSpremivoSvojstvo(_property) Then Continue For

                xmlAttr = xmlDok.CreateAttribute(_property.Name)
                Select Case _property.PropertyType.ToString
                    Case "System.String"
                        ' These four string properties are encrypted when non-empty. An empty one
                        ' still gets an attribute, with an empty value.
                        If {"eRacuniPass", "MerTpp_Password", "eRacuniCertifikatePass", "eRacuniApiKey"}.Contains(_property.Name) Then
                            If _property.GetValue(classObject, Nothing).ToString.Length > 0 Then
                                Dim enc As New Encoder("<ENCODER_KEY>")
                                xmlAttr.Value = enc.EnigmaEncrypt(_property.GetValue(classObject, Nothing).ToString)
                                enc = Nothing
                            End If
                        Else
                            xmlAttr.Value = _property.GetValue(classObject, Nothing).ToString
                        End If

                    ' These types are written in the same ToString forms as in SpremiSettings, so
                    ' this class's loader can read its own part of the combined file.
                    Case "System.Boolean", "System.Int32", "System.Byte"
                        xmlAttr.Value = _property.GetValue(classObject, Nothing).ToString
                    Case "System.Decimal"
                        xmlAttr.Value = Decimal.ToOACurrency(CDec(_property.GetValue(classObject, Nothing))).ToString
                    Case "System.Drawing.Color"
                        Dim _Color As Color = CType(_property.GetValue(classObject, Nothing), Color)
                        xmlAttr.Value = _Color.A.ToString & ";" & _Color.R.ToString & ";" & _Color.G.ToString & ";" & _Color.B.ToString
                    Case "System.Drawing.Font"
                        xmlAttr.Value = FontDajFontString(CType(_property.GetValue(classObject, Nothing), Font))
                    Case "System.DateTime"
                        xmlAttr.Value = CDate(_property.GetValue(classObject, Nothing)).ToBinary.ToString
                    Case Else
                        xmlAttr.Value = _property.GetValue(classObject, Nothing).ToString
                End Select

                xmlOpcije.Attributes.Append(xmlAttr)
            Next
        Next

        ' This export goes only to the given file, never to the database; a write failure returns
        ' False.
        Try
            xmlDok.Save(_FileName)
            SpremiSettingsSVE = True
        Catch ex As Exception
            SpremiSettingsSVE = False
        End Try
        xmlDok = Nothing
    End Function

    ''' <summary>
    ''' The combined file is offered to this object, then the operator options, then the company
    ''' options, and each one loads only if it recognises at least one attribute. The return value
    ''' is the result of the last loader that ran, and False if none ran.
    ''' </summary>
    Function UcitajOpcijeFileSVE(ByVal file_name As String) As Boolean
        Try
            Dim xmlDok As New Xml.XmlDocument
            xmlDok.Load(file_name)

            If provjeriDatotekaImaOpcije(xmlDok) = True Then
                UcitajOpcijeFileSVE = UcitajXmlOpcije(xmlDok)
            End If

            ' The load order differs from the save order in SpremiSettingsSVE. Attributes are
            ' matched by name, so the order does not change which values each object receives.
            If bOpcijeOperater.provjeriDatotekaImaOpcije(xmlDok) Then
                UcitajOpcijeFileSVE = bOpcijeOperater.UcitajXmlOpcije(xmlDok)
            End If

            If bOpcijeTvrtka.provjeriDatotekaImaOpcije(xmlDok) Then
                UcitajOpcijeFileSVE = bOpcijeTvrtka.UcitajXmlOpcije(xmlDok)
            End If
        Catch ex As Exception
            MsgBox("Došlo je do greške kod učitavanja opcija iz datoteke !!!" & vbCrLf & "Opis greške :" & ex.Message, MsgBoxStyle.Critical, "Greška")
        End Try
    End Function

    Function GenerirajConnectionString() As Byte
        ' Network mode uses the MrezniDirektorij getter, so the UNC-resolved form when available;
        ' an empty network directory falls back to the local data folder.
        If _JeMreza Then
            If (MrezniDirektorij.Length > 0) Then
                _DatabaseDirectory = MrezniDirektorij
            Else
                _DatabaseDirectory = _LocalDataFolder
            End If
        Else
            _DatabaseDirectory = _LocalDataFolder
        End If

        ' Company 0 uses the base directory, and any other ID uses a subfolder named after it, so
        ' "\\srv\Data" with ID 3 gives "\\srv\Data/3".
        If (_IDTvrtke = 0) Then
            _DatabaseTvrtkaDirectory = _DatabaseDirectory
        Else
            _DatabaseTvrtkaDirectory = _DatabaseDirectory & "/" & _IDTvrtke.ToString
        End If

        ' Backslashes become forward slashes, so that example gives "//srv/Data/3/Baza.db".
        ' FailIfMissing makes a missing file fail on Open instead of creating an empty database.
        _ConnectionString = "Data Source=" & _DatabaseTvrtkaDirectory & "/Baza.db;Version=3;New=False;Compress=True;FailIfMissing=True;"
        _ConnectionString = _ConnectionString.Replace("\", "/")

        ' The language database comes from the base directory, not the company folder, so every
        ' company shares it.
        _ConnectionStringJezici =
            "Data Source=" & _DatabaseDirectory & "/Jezici.sqlite;Version=3;New=False;Compress=True;FailIfMissing=True;"
        _ConnectionStringJezici = _ConnectionStringJezici.Replace("\", "/")

        ' The log database also sits in the base directory and is shared by all companies.
        _ConnectionStringLog =
            "Data Source=" & _DatabaseDirectory & "/FakturiranjeLog.db;Version=3;New=True;Compress=True;FailIfMissing=True;"
        _ConnectionStringLog = _ConnectionStringLog.Replace("\", "/")
    End Function

    ''' <summary>
    ''' Vraca zadanu putanju koja se može iskoristit u programu
    ''' </summary>
    ''' <param name="innPath">Originalni path koji pokazuje na datoteku unutar Maine mape</param>
    ''' <returns>Vraća putanju u skladu sa radnim direktorijem i tom ostalim</returns>
    Function DajLogoPath(innPath As String) As String
        DajLogoPath = String.Empty

        ' In network mode, a raw network directory that starts with a slash or backslash maps the
        ' logo to the local cache. With LocalDataFolder "C:\Pod", ID 3 and "x\logo.png", the
        ' result is "C:\Pod\Logo\3/logo.png". The raw field is tested, so a drive-letter setting
        ' returns innPath even when it resolved to UNC.
        If Me._JeMreza Then
            If Me._MrezniDirektorij.StartsWith("/") Or Me._MrezniDirektorij.StartsWith("\") Then
                Return Me.LocalLogoFolder & "/" & System.IO.Path.GetFileName(innPath)
            Else
                Return innPath
            End If
        Else
            Return innPath
        End If
    End Function

    ''' <summary>
    ''' Provjerava i osigurava da postoji ovo slika (samo za mrežni rad)
    ''' </summary>
    ''' <param name="innPath">Putanja slike</param>
    Function ProvijeriSliku(innPath As String) As Boolean

        ' The same conditions as DajLogoPath decide whether any copying happens; when one of them
        ' fails, the function returns its default False without touching the disk.
        If Not Me._JeMreza OrElse Me._MrezniDirektorij.Length = 0 OrElse
            ((Not Me._MrezniDirektorij.StartsWith("/")) AndAlso (Not Me._MrezniDirektorij.StartsWith("\"))) OrElse
            innPath Is Nothing OrElse innPath.Length = 0 Then

            Exit Function
        End If

        'Provjeravamo da postoji direktorij ako ne stvaramo
        If Not Directory.Exists(Me.LocalLogoFolder) Then
            ' CreateDirectory also creates any missing parent folders of the per-company logo
            ' folder.
            Directory.CreateDirectory(Me.LocalLogoFolder)
        End If

        'Provjerava da postoji mrežna slika ako ne onda ignoriramo
        If File.Exists(Me._MrezniDirektorij & "/" & System.IO.Path.GetFileName(innPath)) Then
            'Provjerava da li lokalna slika postoji ako nepostoji kopira mrežnu sliku
            If File.Exists(Me.LocalLogoFolder & "/" & Path.GetFileName(innPath)) Then
                'Ako postoji provjerava da li je velićina ista, a ako nije onda ponvono prekopiravamo sliku
                If FileLen(Me._MrezniDirektorij & "/" & Path.GetFileName(innPath)) <> FileLen(Me.LocalLogoFolder & "/" & Path.GetFileName(innPath)) Then
                    ' Only the file sizes are compared, so a changed image of the same size is not
                    ' copied again. Overwrite is allowed because the local file already exists.
                    File.Copy(Me._MrezniDirektorij & "/" & Path.GetFileName(innPath), Me.LocalLogoFolder & "/" & Path.GetFileName(innPath), True)
                End If
                ' Returns True whenever the network image exists, whether or not a copy was
                ' needed.
                Return True
            Else
                ' There is no local copy yet, so a plain copy without overwrite is enough. If the
                ' network image is missing, the function falls through and returns False.
                File.Copy(Me._MrezniDirektorij & "/" & Path.GetFileName(innPath), Me.LocalLogoFolder & "/" & Path.GetFileName(innPath))
                Return True
            End If
        End If
    End Function

    '
    ' Postava na koji način se operira ovom bazom (Desktop ili Mreza)
    '
    Dim _JeMreza As Boolean

    ''' <summary>
    ''' This property is write-only and carries an attribute, so it is never persisted; the class
    ''' reads the mode through the field.
    ''' </summary>
    <Category("READONLY")>
    Public WriteOnly Property JeMreza() As Boolean
        Set(ByVal nVar As Boolean)
            _JeMreza = nVar
        End Set
    End Property


    '
    ' ID Operatera koji se došao loginirati na radnoj stanici
    ' Postavlja se na milion načina
    '
    Dim _IDOperater As Integer = -1

    ''' <summary>
    ''' The Category attribute keeps the operator ID out of the saved options, so it lasts only for
    ''' the current session.
    ''' </summary>
    <Category("READONLY")>
    Public Property IDOperater() As Integer
        Get
            Return _IDOperater
        End Get
        Set(ByVal nVar As Integer)
            _IDOperater = nVar
        End Set
    End Property

    ''' <summary>
    ''' The ID is -1 until the constructor sets it to 0. A negative ID would produce a "/-1" company
    ''' folder if the connection strings were built with it.
    ''' </summary>
    Dim _IDTvrtke As Integer = -1
    <Category("READONLY")>
    Public Property IDTvrtke() As Integer
        Get
            Return _IDTvrtke
        End Get
        Set(ByVal nVar As Integer)
            _IDTvrtke = nVar
            ' Changing the company rebuilds all connection strings, except during a load, when the
            ' constructor rebuilds them afterwards.
            If Not Ucitavam Then GenerirajConnectionString()
        End Set
    End Property

    ''' <summary>
    ''' This flag suppresses SpremiSettings, SpremiSettingsSVE and the rebuild in the IDTvrtke
    ''' setter while options are being applied.
    ''' </summary>
    Dim _Ucitavam As Boolean = False
    <Category("READONLY")>
    Public Property Ucitavam() As Boolean
        Get
            Return _Ucitavam
        End Get
        Set(ByVal nVar As Boolean)
            _Ucitavam = nVar
        End Set
    End Property

    Dim _DatabaseTvrtkaDirectory As String = String.Empty
    ''' <summary>
    ''' This value is computed by GenerirajConnectionString; anything assigned here is overwritten
    ''' at the next rebuild.
    ''' </summary>
    <Category("READONLY")>
    Public Property DatabaseTvrtkaDirectory() As String
        Get
            Return _DatabaseTvrtkaDirectory
        End Get
        Set(ByVal nVar As String)
            _DatabaseTvrtkaDirectory = nVar
        End Set
    End Property

    Dim _DatabaseDirectory As String = String.Empty
    <Category("READONLY")>
    Public Property DatabaseDirectory() As String
        Get
            Return _DatabaseDirectory
        End Get
        Set(ByVal nVar As String)
            _DatabaseDirectory = nVar
        End Set
    End Property

    Dim _LocalConnectionString As String = String.Empty
    <Category("READONLY")>
    Public Property LocalConnectionString() As String
        Get
            Return _LocalConnectionString
        End Get
        Set(ByVal nVar As String)
            _LocalConnectionString = nVar
        End Set
    End Property

    Dim _ConnectionString As String = String.Empty
    ''' <summary>
    ''' This is the company database connection that ProvijeraUserName and ProvijeraLozinka use. It
    ''' is rebuilt whenever IDTvrtke changes outside a load.
    ''' </summary>
    <Category("READONLY")>
    Public Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(ByVal nVar As String)
            _ConnectionString = nVar
        End Set
    End Property

    Dim _ConnectionStringJezici As String = String.Empty
    <Category("READONLY")>
    Public Property ConnectionStringJezici() As String
        Get
            Return _ConnectionStringJezici
        End Get
        Set(ByVal nVar As String)
            _ConnectionStringJezici = nVar
        End Set
    End Property

    Dim _ConnectionStringLog As String = String.Empty
    <Category("READONLY")>
    Public Property ConnectionStringLog() As String
        Get
            Return _ConnectionStringLog
        End Get
        Set(ByVal nVar As String)
            _ConnectionStringLog = nVar
        End Set
    End Property

    '
    'Folder gdje se drzi Lokalna verzija Baze podataka programa
    '
    Dim _LocalDataFolder As String = String.Empty
    <Category("READONLY")>
    Public Property LocalDataFolder() As String
        Get
            Return _LocalDataFolder
        End Get
        Set(ByVal nVar As String)
            _LocalDataFolder = nVar
        End Set
    End Property

    <Category("READONLY")>
    Public ReadOnly Property LocalLogoFolder As String
        Get
            ' Built from the raw local folder and company ID: "C:\Pod" with ID 3 gives
            ' "C:\Pod\Logo\3".
            Return _LocalDataFolder & "\Logo\" & _IDTvrtke.ToString
        End Get
    End Property

    '
    'Direktorij gdje je trenutni program
    '
    Dim _ApplicationPath As String
    <Category("READONLY")>
    Public ReadOnly Property ApplicationPath() As String
        Get
            Return _ApplicationPath
        End Get
    End Property

    Sub New(ByVal inLocalDataFolder As String, ByVal inJeMreza As Boolean, ByVal inAplicationPath As String)
        ' The instance is published to bOpcijeLokalno before anything is loaded.
        bOpcijeLokalno = Me
        _ApplicationPath = inAplicationPath
        _JeMreza = inJeMreza
        _LocalDataFolder = inLocalDataFolder
        ' Backslashes become forward slashes: "C:\Pod" gives "Data
        ' Source=C:/Pod/Jezici.sqlite;...". UcitajOpcije and SpremiSettingsBaza use this
        ' connection string for the option table.
        _LocalConnectionString =
            ("Data Source=" & _LocalDataFolder & "\Jezici.sqlite;Version=3;New=False;Compress=True;FailIfMissing=True;").Replace("\", "/")

        ' The loading flag stays on for the whole load, so the setter side effects (the save in
        ' OdrzavanjeCount and the rebuild in IDTvrtke) cannot fire with half-loaded values.
        _Ucitavam = True
        UcitajOpcije()
        _Ucitavam = False
        ' IDTvrtke has a Category attribute, so it is never read from storage. Setting it now,
        ' with the flag off, makes its setter build the connection strings for company 0.
        IDTvrtke = 0 'Ovo se vrijednost mora probit iako je vec učitana iz datoteke
        ' The connection strings are built a second time from the same inputs, which gives the
        ' same result.
        GenerirajConnectionString()
    End Sub

    Private Shared Function JeSpremivoSvojstvo(svojstvo As Reflection.PropertyInfo) As Boolean
        ' A property is persisted only if it is writable and has no custom attributes, or is one
        ' of the two named Browsable(False) properties. Adding any attribute to a property
        ' therefore stops it being saved and loaded.
        Return (svojstvo IsNot Nothing _
            AndAlso svojstvo.CanWrite _
            AndAlso (svojstvo.GetCustomAttributes(False).Length = 0 OrElse svojstvo.Name = "SidreneOpcijeProzorPrikazan" OrElse svojstvo.Name = "SidreneNePitajVise"))
    End Function

    ''' <summary>
    ''' Callers pass the property names as string literals, so renaming a property needs the
    ''' matching string changed, or bound controls stop updating.
    ''' </summary>
    Public Sub NotifyPropertyChanged(info As String)

        ' With no handlers attached, RaiseEvent does nothing, so setters can call this freely
        ' before any binding exists.
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(info))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
