Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports Xunit

Public Class OpcijeTvrtkaTests
    Inherits SBazom

    <Fact>
    Public Sub SpremljeneOpcijeSeUcitajuSLozinkomIPodobjektima()
        ' Company options are stored under the company id held in Lokalno, here 7.
        Lokalno.IDTvrtke = 7
        Dim tvrtka As New OpcijeTvrtka With {.OIB = "12345678903", .eRacuniPass = "tajna lozinka", .DnevniPolog = 12.34D,
            .SidreneDatumPrimjene = #3/4/2027#, .GDPR = True, .NacinZaokruzivanje = 0, .eProvider = " ePoslovanje "}
        Assert.True(tvrtka.SpremiSettings())
        tvrtka.OIB = "98765432106"
        ' The second save updates the same row, which the count of 1 below confirms.
        Assert.True(tvrtka.SpremiSettings())
        Assert.Equal(1L, Upit("Jezici.sqlite", "SELECT COUNT(*) FROM Opcije WHERE IDTvrtka = 7"))

        Dim doc As New XmlDocument
        doc.LoadXml(Upit("Jezici.sqlite", "SELECT OpcijeString FROM Opcije WHERE IDTvrtka = 7").ToString())
        ' The stored XML has an Opcije element as its first child. The sub-objects are saved as
        ' their own elements under the root.
        Dim opcije = CType(doc.DocumentElement.ChildNodes(0), XmlElement)
        Assert.Equal("Opcije", opcije.Name)
        Dim spremljenaLozinka = opcije.GetAttribute("eRacuniPass")
        ' The password is stored in a non-empty, non-plaintext form, and loading below turns it
        ' back into the original text.
        Assert.NotEqual("", spremljenaLozinka)
        Assert.DoesNotContain("tajna", spremljenaLozinka)
        Assert.NotNull(doc.DocumentElement("FakturaAtikliDodatno"))
        Assert.NotNull(doc.DocumentElement("EuroRujanOpcije"))

        Dim ucitana As New OpcijeTvrtka
        ' The new instance reads the row saved above because Lokalno still holds company id 7.
        Assert.True(ucitana.UcitajOpcije())
        Assert.Equal("98765432106", ucitana.OIB)
        Assert.Equal("tajna lozinka", ucitana.eRacuniPass)
        Assert.Equal(12.34D, ucitana.DnevniPolog)
        Assert.Equal(#3/4/2027#, ucitana.SidreneDatumPrimjene)
        Assert.True(ucitana.GDPR)
        ' A NacinZaokruzivanje of 0 loads as the rounding mode MidpointRounding.ToEven.
        Assert.Equal(MidpointRounding.ToEven, ucitana.ZaokruzivanjeDecimala)
        ' The surrounding spaces saved with the provider name are removed on load.
        Assert.Equal("ePoslovanje", ucitana.eProvider)
        Assert.Equal("<SOFTWARE_ID_EPOSLOVANJE>", ucitana.eSoftwareID)
        ' Loading makes this instance the global bOpcijeTvrtka.
        Assert.Same(ucitana, bOpcijeTvrtka)
    End Sub

    <Fact>
    Public Sub OpcijeIzUpdateBazeSeUcitajuBezPodobjekata()
        ' The row under company 0 has only the Opcije element and no sub-object elements, and
        ' loading still succeeds.
        Upit("Jezici.sqlite", "INSERT INTO Opcije (IDTvrtka, OpcijeString) VALUES (0, @p0)",
             "<root><Opcije NazivTvrtke=""X d.o.o."" OIB=""98765432106"" eProvider=""MojERacun"" FakturaCijenaDecimala=""4"" eRacuniEANArtikliKolona="""" /></root>")
        Dim tvrtka As New OpcijeTvrtka
        Assert.True(tvrtka.UcitajOpcije())
        Assert.Equal("98765432106", tvrtka.OIB)
        Assert.Equal(eRacunProvider.MojERacun.GetDescription(), tvrtka.eProvider)
        ' NazivTvrtke stays empty even though the XML has a name attribute.
        Assert.Equal("", tvrtka.NazivTvrtke)
        Assert.Equal(4, tvrtka.FakturaIznosiDecimala)
        ' An empty EAN-column attribute falls back to "Sifra".
        Assert.Equal("Sifra", tvrtka.eRacuniEANArtikliKolona)
        ' DajPunuAdresu joins the address and house number with one space.
        Assert.Equal("Testna 1", New OpcijeTvrtka With {.Adresa = "Testna", .AdresaKBR = "1"}.DajPunuAdresu())
    End Sub

    <Fact>
    Public Sub BezOdabranogPosrednikaJeNijeOdabrano()
        Dim tvrtka As New OpcijeTvrtka With {.eProvider = ""}
        ' An empty provider reads back as "Nije odabrano" with an empty software id.
        Assert.Equal("Nije odabrano", tvrtka.eProvider)
        Assert.Equal("", tvrtka.eSoftwareID)
        Assert.Equal("Plaćanje računa br. ", tvrtka.MerTpp_OpisPlacanja)
    End Sub

    <Fact>
    Public Sub ObavijestiNoseImeSvojstva()
        Dim imena As New List(Of String)
        Dim tvrtka As New OpcijeTvrtka
        AddHandler tvrtka.PropertyChanged, Sub(s, e) imena.Add(e.PropertyName)
        AddHandler Lokalno.PropertyChanged, Sub(s, e) imena.Add(e.PropertyName)
        tvrtka.FiskalizacijaPocetakNumeracijaOdJedan = True
        tvrtka.eRacuniTaxSchemeId = "VAT"
        Lokalno.IspisPOSBold = 1
        ' Each notification carries the exact property name, in the order set, for both classes.
        Assert.Equal({"FiskalizacijaPocetakNumeracijaOdJedan", "eRacuniTaxSchemeId", "IspisPOSBold"}, imena)
    End Sub
End Class

Public Class OpcijeLokalnoTests
    Inherits SBazom

    <Fact>
    Public Sub SpremljeneOpcijeSeUcitajuINeDiraju()
        Lokalno.DokumentSpremanjeFormula = "<BROJ>"
        Lokalno.SifreProizvodaBrojRedaka = 250
        Lokalno.ProvjeraZaNadogranje = 0
        ' The trailing backslash is dropped when the options are read back.
        Lokalno.RadniDirektorij = "/tmp/rad\"
        Lokalno.OdrzavanjeCount = 3
        ' No explicit save call precedes this read, so the setters above must already have written
        ' the row.
        Dim spremljeno = Upit("Jezici.sqlite", "SELECT Opcije FROM OpcijeLokalno").ToString()

        Dim ucitane As New OpcijeLokalno(Mapa, False, Mapa)
        Assert.Equal("<BROJ>", ucitane.DokumentSpremanjeFormula)
        Assert.Equal(250, ucitane.SifreProizvodaBrojRedaka)
        Assert.Equal(0, ucitane.ProvjeraZaNadogranje)
        Assert.Equal(3, ucitane.OdrzavanjeCount)
        Assert.Equal("/tmp/rad", ucitane.RadniDirektorij)
        ' Building a second OpcijeLokalno leaves the stored XML and the single row unchanged.
        Assert.Equal(spremljeno, Upit("Jezici.sqlite", "SELECT Opcije FROM OpcijeLokalno").ToString())
        Assert.Equal(1L, Upit("Jezici.sqlite", "SELECT COUNT(*) FROM OpcijeLokalno"))
    End Sub

    <Fact>
    Public Sub ConnectionStringoviSlijedeTvrtkuIMrezu()
        ' Connection strings use forward slashes, so expected paths are normalized.
        ' DatabaseTvrtkaDirectory, checked below, keeps Mapa as given.
        Dim put = Mapa.Replace("\", "/")
        Assert.Contains("Data Source=" & put & "/Baza.db;", Lokalno.ConnectionString)
        Assert.Contains("Data Source=" & put & "/Jezici.sqlite;", Lokalno.ConnectionStringJezici)
        Lokalno.IDTvrtke = 2
        ' A company id of 2 moves Baza.db into subfolder "2". The log database stays in the root
        ' folder.
        Assert.Contains("Data Source=" & put & "/2/Baza.db;", Lokalno.ConnectionString)
        Assert.Equal(Mapa & "/2", Lokalno.DatabaseTvrtkaDirectory)
        Assert.Contains(put & "/FakturiranjeLog.db;", Lokalno.ConnectionStringLog)

        Dim mreza = Path.Combine(Mapa, "mreza")
        Lokalno.MrezniDirektorij = mreza
        Lokalno.SpremiSettings()
        ' Passing True reads Jezici.sqlite from the saved network folder, while
        ' LocalConnectionString still points at the local folder.
        Dim mrezne As New OpcijeLokalno(Mapa, True, Mapa)
        Assert.Contains("Data Source=" & mreza.Replace("\", "/") & "/Jezici.sqlite;", mrezne.ConnectionStringJezici)
        Assert.Contains(put & "/Jezici.sqlite;", mrezne.LocalConnectionString)
    End Sub

    <Fact>
    Public Sub OperaterSePrijavljujeSifromILozinkom()
        ' The password is stored in the encrypted form that the login check compares against.
        Dim lozinka = New Encoder("<OPERATER_LOZINKA_KLJUC>").EnigmaEncrypt("Šifra 1")
        Upit("Baza.db", "INSERT OR REPLACE INTO Operateri (ID, Ime, Sifra, Lozinka, Ovlast, Aktivan, OIB, Osnovni) VALUES (5, 'Ana', 'ana', @p0, 1, 1, '', 0)", lozinka)
        Upit("Baza.db", "INSERT OR REPLACE INTO Operateri (ID, Ime, Sifra, Lozinka, Ovlast, Aktivan, OIB, Osnovni) VALUES (6, 'Bivši', 'bivsi', @p0, 1, 0, '', 0)", lozinka)
        Assert.True(Lokalno.ProvijeraUserName("ana"))
        ' An operator with Aktivan = 0 is rejected, and "master" is accepted with no row in
        ' Operateri.
        Assert.False(Lokalno.ProvijeraUserName("bivsi"))
        Assert.True(Lokalno.ProvijeraUserName("master"))
        ' A match returns the operator id, 5 here. A wrong password or an inactive operator gives
        ' -1.
        Assert.Equal(5, Lokalno.ProvijeraLozinka("ana", "Šifra 1"))
        Assert.Equal(-1, Lokalno.ProvijeraLozinka("ana", "Šifra 2"))
        Assert.Equal(-1, Lokalno.ProvijeraLozinka("bivsi", "Šifra 1"))
    End Sub

    <Fact>
    Public Sub SveOpcijeSeIzvezuIUvezu()
        Dim tvrtka As New OpcijeTvrtka With {.IBAN = "HR1723600001101234565", .FakturaCijenaDecimala = 3, .eRacuniPass = "Lozinka1",
            .MerTpp_Password = "Mer lozinka", .eRacuniCertifikatePass = "Cert 1", .eRacuniApiKey = "kljuc-1"}
        Dim operater As New OpcijeOperater
        Lokalno.BazaBackPath = "/backup"
        Dim datoteka = Path.Combine(Mapa, "sve.xml")
        Assert.True(Lokalno.SpremiSettingsSVE(datoteka))
        ' The instances are replaced and BazaBackPath is cleared, so the values checked below can
        ' only come from the exported file.
        tvrtka = New OpcijeTvrtka
        operater = New OpcijeOperater
        Lokalno.BazaBackPath = ""

        Assert.True(Lokalno.UcitajOpcijeFileSVE(datoteka))
        Assert.Equal({"HR1723600001101234565", "Lozinka1", "Mer lozinka", "Cert 1", "kljuc-1"},
                     {tvrtka.IBAN, tvrtka.eRacuniPass, tvrtka.MerTpp_Password, tvrtka.eRacuniCertifikatePass, tvrtka.eRacuniApiKey})
        Assert.Equal(3, tvrtka.FakturaCijenaDecimala)
        Assert.Equal("/backup", Lokalno.BazaBackPath)
    End Sub
End Class

Public Class OpcijeOperaterTests
    Inherits SBazom

    <Fact>
    Public Sub OpcijeSeSpremajuPoTvrtkiIOperateru()
        Lokalno.IDTvrtke = 2
        Lokalno.IDOperater = 5
        Dim operater As New OpcijeOperater
        ' With no stored row, loading reports failure.
        Assert.False(operater.UcitajOpcije())
        ' A row with IDOperater -1 for company 2 is enough for operator 5's load to succeed.
        Upit("Jezici.sqlite", "INSERT INTO OpcijeOperater (IDTvrtka, IDOperater, Opcije) VALUES (2, -1, '<root><Opcije /></root>')")
        Assert.True(operater.UcitajOpcije())

        Assert.True(operater.SpremiSettings())
        ' Saving twice leaves one row under company 2 and operator 5, and the instance becomes the
        ' global bOpcijeOperater.
        Assert.True(operater.SpremiSettings())
        Assert.Equal(1L, Upit("Jezici.sqlite", "SELECT COUNT(*) FROM OpcijeOperater WHERE IDTvrtka = 2 AND IDOperater = 5"))
        Assert.Same(operater, bOpcijeOperater)
    End Sub
End Class
