Imports System.IO
Imports System.Xml

''' <summary>
''' Each test gets its own Baza.db made by UpdateBaze in a fresh temp folder, reached the way the
''' program does it: OpcijeLokalno.ConnectionString, then New Glavna.
''' </summary>
Public Class BazaTests
    Implements IDisposable

    ''' <summary>
    ''' A new GUID in "N" form (32 hex digits, no dashes) names the folder, so each test instance
    ''' works on its own Baza.db, and Dispose deletes that folder again.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "BazaTests" & Guid.NewGuid.ToString("N"))
    Private ReadOnly _opcije As Tipovi.OpcijeLokalno
    Private ReadOnly _glavna As Glavna

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test repeats this setup. New Glavna
    ''' comes after the inserts, and the first test expects the seeded partner and article in
    ''' Glavna's tables.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(_folder)
        Dim installer As New UpdateBaze.DatabaseSchemaInstaller(0, _folder)
        _opcije = New Tipovi.OpcijeLokalno(_folder, False, _folder)
        Using db As New SQLiteConnection(_opcije.ConnectionString)
            db.Open()
            ' Both INSERTs run in one ExecuteNonQuery, separated by a semicolon. Later tests rely
            ' on these IDs: partner 7 comes back from DajParametarPartneri, and the imported
            ' invoice line, whose seller item ID equals this Sifra, must resolve to article 9 with
            ' Mjera 1.
            Using cmd As New SQLiteCommand("INSERT INTO Partneri (ID, Naziv, OIB, Aktivan, GDRP, GDRPZasticen) VALUES (7, 'Dobavljač d.o.o.', '69435151530', 1, 0, 0);" &
                                           "INSERT INTO Artikli (ID, Sifra, Naziv, Cijena, MaloprodajnaCijena, TBP, Grupa, Mjera, IDSkladiste) VALUES (9, '3850000000011', 'Olovka', 2.5, 3.1, 0, 0, 1, 0)", db)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        _glavna = New Glavna()
    End Sub

    ''' <summary>
    ''' Clearing the SQLite pools and running the finalizers releases connections the tests left
    ''' behind, so no open handle keeps Baza.db locked when the folder is deleted. A failed delete
    ''' is ignored and leaves the folder in the temp path.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SQLiteConnection.ClearAllPools()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Try
            Directory.Delete(_folder, True)
        Catch
        End Try
    End Sub

    Private Function Procitaj(ByVal sql As String, ParamArray vrijednosti() As Object) As Object
        Using db As New SQLiteConnection(_opcije.ConnectionString)
            db.Open()
            Using cmd As New SQLiteCommand(sql, db)
                For i = 0 To vrijednosti.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i.ToString, vrijednosti(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    <Fact>
    Public Sub TabliceSeUcitavajuIzBaze()
        ' The KOM unit and the single S tax at rate 25 with ID 0 come from the installed schema,
        ' not from the constructor. The article's asserted IDMjera, IDGrupa and IDPorez match the
        ' inserted Mjera, Grupa and TBP values.
        Assert.Equal("H87", _glavna.TablaMjere.Select("Naziv = 'KOM'")(0)("XMLOznaka"))
        Dim porez = _glavna.TablaPorezi.Select("XMLOznaka = 'S' AND StopaUkupno = 25")
        Assert.Single(porez)
        Assert.Equal(0L, CLng(porez(0)("ID")))
        Assert.Equal("Dobavljač d.o.o.", _glavna.TablaPartneri.Select("ID = 7")(0)("Naziv"))
        Dim artikl = _glavna.SifrarnikArtikli.Select("Sifra = '3850000000011'")
        Assert.Single(artikl)
        Assert.Equal(9L, CLng(artikl(0)("ID")))
        Assert.Equal(1L, CLng(artikl(0)("IDMjera")))
        Assert.Equal(0L, CLng(artikl(0)("IDGrupa")))
        Assert.Equal(0L, CLng(artikl(0)("IDPorez")))
        Assert.Equal(0L, CLng(artikl(0)("IDSkladiste")))
        Assert.Equal(2.5D, CDec(artikl(0)("Cijena")))
        Assert.Equal(3.1D, CDec(artikl(0)("MaloprodajnaCijena")))
        Assert.False(_glavna.Popunjavam)
    End Sub

    <Fact>
    Public Sub RedakDodanDokSePopunjavaNeUpisujeSe()
        ' While Popunjavam is True, a row added to TablaPartneri is not written, so the database
        ' still holds only partner 7. After ZavrsiObraduPartnera(True) the table holds one row
        ' again, so the blank row does not survive.
        _glavna.Popunjavam = True
        _glavna.TablaPartneri.Rows.Add(_glavna.TablaPartneri.NewRow)
        Assert.Equal(1L, CLng(Procitaj("SELECT COUNT(*) FROM Partneri")))
        _glavna.ZavrsiObraduPartnera(True)
        Assert.Equal(1, _glavna.TablaPartneri.Rows.Count)
    End Sub

    <Fact>
    Public Sub DajParametarPartneriPoOIBuINazivu()
        ' The third argument names the column to return, given as text. Nothing means no row
        ' matched. "00000000001" passes CheckOIB but belongs to no partner. The quoted last value
        ' is compared as a literal name and does not widen the match to every row.
        Assert.Equal("7", _glavna.DajParametarPartneri("OIB", "69435151530", "ID"))
        Assert.Equal("7", _glavna.DajParametarPartneri("Naziv", "Dobavljač d.o.o.", "ID"))
        Assert.Equal("69435151530", _glavna.DajParametarPartneri("Naziv", "Dobavljač d.o.o.", "OIB"))
        Assert.Null(_glavna.DajParametarPartneri("OIB", "00000000001", "ID"))
        Assert.Null(_glavna.DajParametarPartneri("Naziv", "x' OR '1'='1", "ID"))
    End Sub

    <Fact>
    Public Sub KontaktSeUpisujeZaPartnera()
        ' Adding a row writes it at once for the IDPartner set beforehand. The ID passed as
        ' Nothing is filled in after Rows.Add. A second instance for partner 7 reads the contact
        ' back, and COUNT 1 shows it was stored once.
        Dim kontakti As New KlasaKontakti
        kontakti.IDPartner = 7
        kontakti.TablicaKontakti.Rows.Add(Nothing, "Ana Anić", "ana@dobavljac.hr", String.Empty)

        Dim id = CInt(kontakti.TablicaKontakti.Rows(0)("ID"))
        Assert.Equal(7L, CLng(Procitaj("SELECT IDPartner FROM PartneriKontakti WHERE ID = @p0", id)))
        Assert.Equal("ana@dobavljac.hr", Procitaj("SELECT Email FROM PartneriKontakti WHERE ID = @p0", id))
        Dim ponovo As New KlasaKontakti
        ponovo.IDPartner = 7
        Assert.Equal("Ana Anić", ponovo.TablicaKontakti.Rows(0)("Ime"))
        Assert.Equal(1L, CLng(Procitaj("SELECT COUNT(*) FROM PartneriKontakti")))
    End Sub

    ''' <summary>
    ''' Builds a purchase line with no rebate and no dependent cost. Cijena 30 is what Ukupno
    ''' follows in the test: 4 × 30 gives 120.
    ''' </summary>
    Private Shared Function DodajStavku(ByVal faktura As NovaUFaktura, ByVal kolicina As Decimal, ByVal bruto As Decimal, ByVal skonto As Decimal, ByVal porezStopa As Decimal) As DataRow
        Dim redak = faktura.TablaArtikli.NewRow
        redak("Kolicina") = kolicina
        redak("KupovnaUkupno") = bruto
        redak("Skonto") = skonto
        redak("RabatPosto") = 0D
        redak("Ovisni") = 0D
        redak("PorezStopaNabava") = porezStopa
        redak("Cijena") = 30D
        faktura.TablaArtikli.Rows.Add(redak)
        Return redak
    End Function

    ''' <summary>
    ''' The row is added empty first and filled through the table's last row. Vrsta 0 is the
    ''' allowance case used at the end of the test, and vrsta 1 is a cost.
    ''' </summary>
    Private Shared Sub DodajTrosak(ByVal faktura As NovaUFaktura, ByVal vrsta As Integer, ByVal iznos As Decimal, ByVal uNabavnu As Boolean)
        faktura.DodatniTroskovi.Rows.Add(faktura.DodatniTroskovi.NewRow)
        Dim trosak = faktura.DodatniTroskovi.Rows(faktura.DodatniTroskovi.Rows.Count - 1)
        trosak("Vrsta") = vrsta
        trosak("Iznos") = iznos
        trosak("UkljuciUNabavnuCijenu") = uNabavnu
    End Sub

    <Fact>
    Public Sub UFakturaIznosiSRabatomIDodatnimTroskom()
        ' While Mjenjam is True, TablaArtikliCalculate leaves the amounts DBNull. The second line
        ' gets a 10 % rebate before calculation.
        Dim faktura As New NovaUFaktura With {.Mjenjam = True}
        Dim prva = DodajStavku(faktura, 4D, 100D, 10D, 25D)
        Dim druga = DodajStavku(faktura, 3D, 30D, 0D, 13D)
        druga("RabatPosto") = 10D
        DodajTrosak(faktura, 1, 11.7D, True)
        DodajTrosak(faktura, 1, 50D, False)

        faktura.TablaArtikliCalculate()
        Assert.True(IsDBNull(prva("Iznos")))

        ' Line one: 100 less skonto 10 gives Iznos 90, 25 % tax gives 22.5 and 112.5 in total, and
        ' 90 / 4 gives nabCijena 22.5. Line two: 10 % of 30 is rebate 3, giving Iznos 27 and 13 %
        ' tax of 3.51.
        faktura.Mjenjam = False
        faktura.TablaArtikliCalculate()
        Assert.Equal(100D, CDec(prva("IznosSkonto")))
        Assert.Equal(90D, CDec(prva("Iznos")))
        Assert.Equal(22.5D, CDec(prva("PorezNabava")))
        Assert.Equal(112.5D, CDec(prva("UkupnoNabava")))
        Assert.Equal(22.5D, CDec(prva("nabCijena")))
        Assert.Equal(120D, CDec(prva("Ukupno")))
        Assert.Equal(3D, CDec(druga("RabatUkupno")))
        Assert.Equal(27D, CDec(druga("Iznos")))
        Assert.Equal(3.51D, CDec(druga("PorezNabava")))

        ' Only the cost marked for the purchase price is spread, by net amount: 90 : 27.
        faktura.OsvjeziOvisniIzDodatnihTroskova()
        ' 11.7 × 90 / 117 = 9 and 11.7 × 27 / 117 = 2.7. The 50 not marked for the purchase price
        ' adds nothing. nabCijena becomes (90 + 9) / 4 = 24.75 and (27 + 2.7) / 3 = 9.9.
        Assert.Equal(9D, CDec(prva("Ovisni")))
        Assert.Equal(2.7D, CDec(druga("Ovisni")))
        Assert.Equal(24.75D, CDec(prva("nabCijena")))
        Assert.Equal(9.9D, CDec(druga("nabCijena")))

        ' An allowance lowers the lines; the rounding rest goes to the last line.
        faktura.DodatniTroskovi.Clear()
        DodajTrosak(faktura, 0, 1D, True)
        faktura.OsvjeziOvisniIzDodatnihTroskova()
        ' −1 × 90 / 117 = −0.769 rounds to −0.77. The last line gets −1 + 0.77 = −0.23, so the two
        ' parts add up to exactly −1.
        Assert.Equal(-0.77D, CDec(prva("Ovisni")))
        Assert.Equal(-0.23D, CDec(druga("Ovisni")))
    End Sub

    <Fact>
    Public Sub DajDataRowsSqlInDajeCijeluListu()
        ' Integer values are listed bare. Strings are single-quoted with inner quotes doubled. The
        ' real query finds only seeded partner 7 among IDs 7, 8 and 9, so the count is 1.
        Dim tablica As New DataTable
        tablica.Columns.Add("IDDokument", GetType(Integer))
        tablica.Columns.Add("Naziv", GetType(String))
        tablica.Rows.Add(7, "a")
        tablica.Rows.Add(8, "O'Brien")
        tablica.Rows.Add(9, "c")
        Assert.Equal("(7,8,9)", Baza.DajDataRowsSqlIn(tablica.Select(), "IDDokument"))
        Assert.Equal("('a','O''Brien','c')", Baza.DajDataRowsSqlIn(tablica.Select(), "Naziv"))
        Assert.Equal(1L, CLng(Procitaj("SELECT COUNT(*) FROM Partneri WHERE ID IN " & Baza.DajDataRowsSqlIn(tablica.Select(), "IDDokument"))))
    End Sub

    <Fact>
    Public Sub FormatXmlEscapira()
        ' Each of &, <, >, " and ' becomes its entity. Text without them, like the joined address
        ' TDUAdresaOneLine builds, passes through unchanged.
        Assert.Equal("Ilica 1 &amp; 2, &lt;10000&gt; &quot;Zagreb&quot; &apos;", Baza.Module1.FormatXml("Ilica 1 & 2, <10000> ""Zagreb"" '"))
        Assert.Equal("Ilica 1, 10000 Zagreb", Baza.Module1.FormatXml("Ilica 1, 10000 Zagreb"))
    End Sub

    ''' <summary>
    ''' A minimal UBL invoice with a supplier name, OIB and contact, payment means, and a
    ''' document-level charge of 10.00 at S 13 %. It has one line of 4 H87 units worth 90.00 after a
    ''' 10.00 allowance on 100.00, also S 13 %.
    ''' </summary>
    Private Const Racun As String =
        "<Invoice xmlns=""urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"" xmlns:cac=""urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"" xmlns:cbc=""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"">" &
        "<cbc:ID>7-1-1</cbc:ID><cbc:IssueDate>2025-03-04</cbc:IssueDate>" &
        "<cac:AccountingSupplierParty><cac:Party><cac:PartyLegalEntity><cbc:RegistrationName>Papirna d.o.o.</cbc:RegistrationName><cbc:CompanyID>94577403194</cbc:CompanyID></cac:PartyLegalEntity>" &
        "<cac:Contact><cbc:Name>Ana Anić</cbc:Name><cbc:ElectronicMail>ana@papirna.hr</cbc:ElectronicMail></cac:Contact></cac:Party></cac:AccountingSupplierParty>" &
        "<cac:PaymentMeans><cbc:PaymentMeansCode>30</cbc:PaymentMeansCode><cbc:PaymentID>HR01 1234-5678</cbc:PaymentID></cac:PaymentMeans>" &
        "<cac:AllowanceCharge><cbc:ChargeIndicator>true</cbc:ChargeIndicator><cbc:AllowanceChargeReason>Prijevoz</cbc:AllowanceChargeReason><cbc:Amount>10.00</cbc:Amount>" &
        "<cac:TaxCategory><cbc:ID>S</cbc:ID><cbc:Percent>13</cbc:Percent></cac:TaxCategory></cac:AllowanceCharge>" &
        "<cac:InvoiceLine><cbc:ID>1</cbc:ID><cbc:InvoicedQuantity unitCode=""H87"">4</cbc:InvoicedQuantity><cbc:LineExtensionAmount>90.00</cbc:LineExtensionAmount>" &
        "<cac:AllowanceCharge><cbc:ChargeIndicator>false</cbc:ChargeIndicator><cbc:Amount>10.00</cbc:Amount><cbc:BaseAmount>100.00</cbc:BaseAmount></cac:AllowanceCharge>" &
        "<cac:Item><cbc:Name>Olovka</cbc:Name><cac:SellersItemIdentification><cbc:ID>3850000000011</cbc:ID></cac:SellersItemIdentification>" &
        "<cac:ClassifiedTaxCategory><cbc:ID>S</cbc:ID><cbc:Percent>13</cbc:Percent></cac:ClassifiedTaxCategory></cac:Item><cac:Price><cbc:PriceAmount>25</cbc:PriceAmount></cac:Price></cac:InvoiceLine>" &
        "</Invoice>"

    ''' <summary>
    ''' The job Baza serves: ERacuni.DodajUlazniRacun turns a received UBL invoice into a NovaUFaktura
    ''' through Glavna, KlasaKontakti and NovaUFaktura.
    ''' </summary>
    <Fact>
    Public Sub UlazniRacunStvaraPartneraKontaktIPorezJednom()
        ' ERacuni receives this test's Glavna and OpcijeLokalno, so everything it writes lands in
        ' this test's database.
        Dim eRacuni As New eRacuniComm.ERacuni(_glavna, New Tipovi.OpcijeTvrtka, New Tipovi.OpcijeOperater, _opcije)
        Dim xml As New XmlDocument
        xml.LoadXml(Racun)

        ' The same element is imported twice under different second arguments. The checks below
        ' show the second import reuses the partner, contact and tax rather than adding new ones.
        Dim prvi = eRacuni.DodajUlazniRacun(xml.DocumentElement, "E-1")
        Dim drugi = eRacuni.DodajUlazniRacun(xml.DocumentElement, "E-2")

        Using db As New SQLiteConnection(_opcije.ConnectionString)
            db.Open()
            ' The partner is found by the supplier's CompanyID. The Porezi count shows exactly one
            ' S 13 % row after both imports.
            Dim partner = New SQLiteCommand("SELECT ID FROM Partneri WHERE OIB = '94577403194'", db).ExecuteScalar()
            Assert.Equal(CLng(partner), CLng(prvi.PartnerID))
            Assert.Equal(prvi.PartnerID, drugi.PartnerID)
            Assert.Equal("ana@papirna.hr", New SQLiteCommand("SELECT Email FROM PartneriKontakti WHERE Ime = 'Ana Anić' AND IDPartner = " & prvi.PartnerID.ToString, db).ExecuteScalar())
            Assert.Equal(1L, CLng(New SQLiteCommand("SELECT COUNT(*) FROM Porezi WHERE XMLOznaka = 'S' AND Stopa = 13", db).ExecuteScalar()))
        End Using
        Dim stavka = prvi.TablaArtikli.Rows(0)
        ' The line amount 90 comes from LineExtensionAmount, and 13 % of it is tax 11.7. Both
        ' imports use the same tax, and so does the document-level charge stored in
        ' DodatniTroskovi. BrojDobavljaca is the invoice's cbc:ID, and Mjenjam is False once the
        ' import finishes.
        Assert.Equal(9, CInt(stavka("ID_Artikla")))
        Assert.Equal(1, CInt(stavka("Mjera")))
        Assert.Equal(90D, CDec(stavka("Iznos")))
        Assert.Equal(11.7D, CDec(stavka("PorezNabava")))
        Assert.Equal(10D, CDec(stavka("Ukupno")))
        Assert.Equal(CInt(stavka("TBPNabava")), CInt(drugi.TablaArtikli.Rows(0)("TBPNabava")))
        Assert.Equal(CInt(stavka("TBPNabava")), CInt(prvi.DodatniTroskovi.Rows(0)("IDPorez")))
        Assert.Equal("7-1-1", prvi.BrojDobavljaca)
        Assert.False(prvi.Mjenjam)
    End Sub

End Class
