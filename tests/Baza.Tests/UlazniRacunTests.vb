Imports System.IO
Imports System.Xml

''' <summary>
''' The job Baza serves: ERacuni.DodajUlazniRacun turns a received UBL invoice into a NovaUFaktura
''' through Glavna, KlasaKontakti and NovaUFaktura, on a Baza.db made by UpdateBaze.
''' </summary>
Public Class UlazniRacunTests
    Implements IDisposable

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "BazaUlazni" & Guid.NewGuid.ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        SQLiteConnection.ClearAllPools()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Try
            Directory.Delete(_folder, True)
        Catch
        End Try
    End Sub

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

    <Fact>
    Public Sub UlazniRacunStvaraPartneraKontaktIPorezJednom()
        Directory.CreateDirectory(_folder)
        Dim installer As New UpdateBaze.DatabaseSchemaInstaller(0, _folder)
        Dim opcije As New Tipovi.OpcijeLokalno(_folder, False, _folder)
        Using db As New SQLiteConnection(opcije.ConnectionString)
            db.Open()
            Using cmd As New SQLiteCommand("INSERT INTO Artikli (ID, Sifra, Naziv, Cijena, MaloprodajnaCijena, TBP, Grupa, Mjera, IDSkladiste) VALUES (9, '3850000000011', 'Olovka', 2.5, 3.1, 0, 0, 1, 0)", db)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Dim eRacuni As New eRacuniComm.ERacuni(New Baza.Glavna(), New Tipovi.OpcijeTvrtka, New Tipovi.OpcijeOperater, opcije)
        Dim xml As New XmlDocument
        xml.LoadXml(Racun)

        Dim prvi = eRacuni.DodajUlazniRacun(xml.DocumentElement, "E-1")
        Dim drugi = eRacuni.DodajUlazniRacun(xml.DocumentElement, "E-2")

        Using db As New SQLiteConnection(opcije.ConnectionString)
            db.Open()
            Dim partner = New SQLiteCommand("SELECT ID FROM Partneri WHERE OIB = '94577403194'", db).ExecuteScalar()
            Assert.Equal(CLng(partner), CLng(prvi.PartnerID))
            Assert.Equal(prvi.PartnerID, drugi.PartnerID)
            Assert.Equal("ana@papirna.hr", New SQLiteCommand("SELECT Email FROM PartneriKontakti WHERE Ime = 'Ana Anić' AND IDPartner = " & prvi.PartnerID.ToString, db).ExecuteScalar())
            Assert.Equal(1L, CLng(New SQLiteCommand("SELECT COUNT(*) FROM Porezi WHERE XMLOznaka = 'S' AND Stopa = 13", db).ExecuteScalar()))
        End Using
        Dim stavka = prvi.TablaArtikli.Rows(0)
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
