' Holds one record's options as change-notifying properties and round-trips them through an XML
' string of attributes on /root/Opcije. Both XmlOpcije and the constructor find the writable
' public properties by reflection, so adding a property with a setter adds it to the stored
' format. Every setter raises PropertyChanged only on a real change and refuses changes once the
' record is marked executed. ID and the executed flag come only from the constructor. The enum
' lists selectable choices with display descriptions.
Imports System.Globalization
Imports System.Reflection
Imports System.Xml

Public Class SidreneCijeneOpcije
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    'OPCIJE
    Public ReadOnly Property ID As Integer
    ''' <summary>
    ''' Set only in the constructor; once True, every setter below throws on any value that differs
    ''' from the current one, while assigning the same value is still allowed.
    ''' </summary>
    Public ReadOnly Property IsExecuted As Boolean
    ''' <summary>
    ''' Stored as a byte that defaults to 1, so the flag starts True; any non-zero byte reads as
    ''' True.
    ''' </summary>
    Private _aktivno As Byte = 1
    Public Property TvrtkaSidrenaCijena As Boolean
        Get
            Return _aktivno <> 0
        End Get
        Set(value As Boolean)
            ' Bypasses Postavi because the backing byte and the Boolean value differ in type, so
            ' it repeats the same change check, lock and notification by hand.
            Dim vrijednost As Byte = CByte(If(value, 1, 0))
            If _aktivno <> vrijednost Then
                If IsExecuted Then Throw New InvalidOperationException("Opcije izvršenog sidrenja nije moguće mijenjati.")
                _aktivno = vrijednost
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(TvrtkaSidrenaCijena)))
            End If
        End Set
    End Property
    Private _automatskiExport As Boolean = True
    Public Property SidreneAutomatskiExport As Boolean
        Get
            Return _automatskiExport
        End Get
        Set(value As Boolean)
            Postavi(_automatskiExport, value, NameOf(SidreneAutomatskiExport))
        End Set
    End Property

    Private _datum As Date = New Date(2026, 11, 17)
    Public Property SidreneDatumPrimjene As Date
        Get
            Return _datum
        End Get
        Set(value As Date)
            ' The time of day is dropped before comparing, so assigning another time on the same
            ' day is not a change and raises nothing.
            Postavi(_datum, value.Date, NameOf(SidreneDatumPrimjene))
        End Set
    End Property

    ''' <summary>
    ''' Captured when the object is created, but returned only after execution.
    ''' </summary>
    Private _referentni As Date = Date.Now.Date
    Public Property SidreneReferentniDatum As Date
        Get
            ' Until execution the reference date always follows today's date, so a stored value
            ' matters only for executed records.
            If Not IsExecuted Then Return Date.Now.Date
            Return _referentni
        End Get
        Set(value As Date)
            Postavi(_referentni, value.Date, NameOf(SidreneReferentniDatum))
        End Set
    End Property

    Private _oblik As String = ""
    Public Property SidreneOblikObjekta As String
        Get
            Return _oblik
        End Get
        Set(value As String)
            ' Null is stored as an empty string, so readers never see Nothing.
            Postavi(_oblik, If(value, ""), NameOf(SidreneOblikObjekta))
        End Set
    End Property

    Private _oznaka As String = ""
    Public Property SidreneOznakaObjekta As String
        Get
            Return _oznaka
        End Get
        Set(value As String)
            Postavi(_oznaka, If(value, ""), NameOf(SidreneOznakaObjekta))
        End Set
    End Property

    Private _adresa As String = ""
    Public Property SidreneAdresaObjekta As String
        Get
            Return _adresa
        End Get
        Set(value As String)
            Postavi(_adresa, If(value, ""), NameOf(SidreneAdresaObjekta))
        End Set
    End Property

    ''' <summary>
    ''' Shared change routine: the default equality comparer decides whether anything changed, the
    ''' executed lock is checked only then, and the event carries the property name passed in.
    ''' </summary>
    Private Sub Postavi(Of T)(ByRef polje As T, value As T, naziv As String)
        If Not EqualityComparer(Of T).Default.Equals(polje, value) Then
            If IsExecuted Then Throw New InvalidOperationException("Opcije izvršenog sidrenja nije moguće mijenjati.")
            polje = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(naziv))
        End If
    End Sub
    'KONSTUKTOR
    Public Sub New(Optional xml As String = Nothing, Optional idZapisa As Integer = 0, Optional izvrseno As Boolean = False)
        ' Options load before _IsExecuted is set, while it is still False, so restoring saved
        ' values through the setters cannot hit the executed lock.
        If Not String.IsNullOrEmpty(xml) Then UcitajXmlOpcije(xml)
        _ID = idZapisa
        _IsExecuted = izvrseno
    End Sub

    ''' <summary>
    ''' When given, datumZakljucivanja replaces only the written reference date and leaves the
    ''' object unchanged.
    ''' </summary>
    Public Function XmlOpcije(Optional datumZakljucivanja As Date? = Nothing) As String
        Dim xmlString As String = "<root><Opcije /></root>"
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(xmlString)
        Dim el As Xml.XmlElement = CType(doc.DocumentElement.FirstChild(), Xml.XmlElement)

        Dim svojstva = GetType(SidreneCijeneOpcije).GetProperties()
        For Each svojstvo In svojstva

            ' Only properties with a setter are written, so ID and IsExecuted are left out and
            ' must be passed to the constructor again.
            If svojstvo.CanWrite Then
                Dim vrijednost = svojstvo.GetValue(Me, Nothing)
                If svojstvo.Name = NameOf(SidreneReferentniDatum) AndAlso datumZakljucivanja.HasValue Then
                    vrijednost = datumZakljucivanja.Value.Date
                End If
                ' Dates are written as DateTime.ToBinary numbers, which keep ticks and Kind; other
                ' values use invariant formatting, so Booleans become "True" or "False".
                el.SetAttribute(svojstvo.Name, If(svojstvo.PropertyType Is GetType(Date), CDate(vrijednost).ToBinary().ToString(CultureInfo.InvariantCulture),
                                    Convert.ToString(vrijednost, CultureInfo.InvariantCulture)))
            End If
        Next
        Return doc.OuterXml
    End Function

    Private Sub UcitajXmlOpcije(xml As String)
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(xml)

        Dim opcije As Xml.XmlNode = doc.SelectSingleNode("/root/Opcije")
        ' A missing Opcije element throws here, while malformed XML already fails in LoadXml.
        If opcije Is Nothing Then Throw New InvalidOperationException("Neispravan XML opcija sidrenja.")

        ' Attributes without a matching writable property are ignored; a non-numeric date or an
        ' unparsable value throws from Long.Parse or Convert.ChangeType.
        For Each atribut As XmlAttribute In opcije.Attributes
            Dim svojstvo As PropertyInfo = GetType(SidreneCijeneOpcije).GetProperty(atribut.Name)
            If svojstvo IsNot Nothing AndAlso svojstvo.CanWrite Then
                Dim vrijednost As Object

                If svojstvo.PropertyType Is GetType(Date) Then
                    vrijednost = Date.FromBinary(Long.Parse(atribut.Value, CultureInfo.InvariantCulture))
                Else
                    vrijednost = Convert.ChangeType(atribut.Value, svojstvo.PropertyType, CultureInfo.InvariantCulture)
                End If

                ' Values go through the public setters, so times of day are dropped and
                ' PropertyChanged is raised as on any assignment.
                svojstvo.SetValue(Me, vrijednost, Nothing)
            End If
        Next
    End Sub

End Class
''' <summary>
''' Each member's Description attribute holds its display text; zero means nothing is chosen.
''' </summary>
Public Enum eRacunProvider
	<ComponentModel.Description("Nije odabrano")> NijeOdabrano = 0
	<ComponentModel.Description("MojERacun")> MojERacun = 1
	<ComponentModel.Description("ePoslovanje")> ePoslovanje = 2
End Enum
