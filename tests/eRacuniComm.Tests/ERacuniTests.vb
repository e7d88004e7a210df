Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Data.SQLite
Imports System.Xml
Imports ERacunConnector
Imports LokalniServisi
Imports Newtonsoft.Json.Linq
Imports Tipovi
Imports Xunit

''' <summary>
''' The e-invoice register of companies whose Baza.db UpdateBaze makes in a temp folder, with the
''' e-invoice services of stubs/LokalniServisi on a free port, reached through Module1's base URLs.
''' </summary>
Public Class ERacuniTests
    Implements IDisposable

    ''' <summary>
    ''' OibA and OibB have accounts in the stub configuration. OibC has none and appears only as a
    ''' third party on received documents.
    ''' </summary>
    Private Const OibA As String = "69435151530"
    Private Const OibB As String = "94577403194"
    Private Const OibC As String = "11111111119"
    ''' <summary>
    ''' Namespace declarations for the cac and cbc prefixes, added to each UBL root element.
    ''' </summary>
    Private Const Ubl As String = "xmlns:cac=""urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"" xmlns:cbc=""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"""
    ''' <summary>
    ''' A fixed attachment body that is compared byte for byte after download.
    ''' </summary>
    Private Shared ReadOnly Pdf As Byte() = Text.Encoding.ASCII.GetBytes("%PDF-1.4 racun")
    Private ReadOnly _korijen As String = Path.Combine(Path.GetTempPath(), "eRacuniTests" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _posluzitelj As Posluzitelj
    ''' <summary>
    ''' Today's date as an ISO string, used as the issue date. Envelope imports also build
    ''' ElectronicIDs from it.
    ''' </summary>
    Private ReadOnly _danas As String = Date.Today.ToString("yyyy-MM-dd")

    Public Sub New()
        ' Binding port 0 lets the system choose a free loopback port. The port is read, then
        ' released for the stub server.
        Dim slusac As New TcpListener(IPAddress.Loopback, 0)
        slusac.Start()
        Dim port = CType(slusac.LocalEndpoint, IPEndPoint).Port
        slusac.Stop()
        Dim tvrtke = "{tvrtke: [{oib: '" & OibA & "', korisnik: 'uA', lozinka: 'p', apiKljuc: 'kA'}, {oib: '" & OibB & "', korisnik: 'uB', lozinka: 'p', apiKljuc: 'kB'}]}"
        ' The same company list goes under both provider keys, so either provider accepts the same
        ' users, passwords and API keys.
        _posluzitelj = New Posluzitelj(port, JObject.Parse("{mojeracun: " & tvrtke & ", eposlovanje: " & tvrtke & "}"))
        ' These base URLs are shared Module1 globals, so every test talks to this stub.
        eRacuniComm.Module1.MojERacunBaseUrl = "http://127.0.0.1:" & port & "/mojeracun/"
        eRacuniComm.Module1.EPoslovanjeBaseUrl = "http://127.0.0.1:" & port & "/eposlovanje/"
        Directory.CreateDirectory(_korijen)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _posluzitelj.Dispose()
        ' The pools are cleared and finalizers are run to release SQLite file handles before the
        ' delete. A failed delete is swallowed, so cleanup cannot fail a test.
        SQLiteConnection.ClearAllPools()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Try
            Directory.Delete(_korijen, True)
        Catch
        End Try
    End Sub

    ''' <summary>Opens the register of company ime, making its data folder with UpdateBaze the first time.</summary>
    Private Function Tvrtka(ime As String, oib As String, provider As String) As ERacuni
        Dim folder = Path.Combine(_korijen, ime)
        ' UpdateBaze builds the company's database only on the first call. Later calls reopen the
        ' same data, as the reopening of A for polling does.
        If Not Directory.Exists(folder) Then
            Directory.CreateDirectory(folder)
            Dim installer As New UpdateBaze.DatabaseSchemaInstaller(0, folder)
        End If
        Dim lokalno As New OpcijeLokalno(folder, False, folder)
        ' The user "u" & ime and key "k" & ime match the stub entries uA/kA and uB/kB for
        ' companies A and B.
        Dim opcije As New OpcijeTvrtka With {.OIB = oib, .NazivTvrtke = ime & " d.o.o.", .eProvider = provider,
            .eRacuniUser = "u" & ime, .eRacuniPass = "p", .eRacuniApiKey = "k" & ime}
        Return New ERacuni(New Baza.Glavna(), opcije, New OpcijeOperater(), lokalno)
    End Function

    Private Function Skalar(ime As String, sql As String, Optional vrijednost As Object = Nothing) As Object
        ' Every statement gets an @v parameter, even when the SQL does not use it. For INSERT and
        ' UPDATE, ExecuteScalar returns Nothing, which callers ignore.
        Using db As New SQLiteConnection("Data Source=" & Path.Combine(_korijen, ime, "Baza.db"))
            db.Open()
            Using cmd As New SQLiteCommand(sql, db)
                cmd.Parameters.AddWithValue("@v", vrijednost)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' One line of 4 × 22.50 = 90.00 at 13 %, plus a 10.00 charge at 13 %. The attachment name
    ''' "R/15.pdf" holds a slash, and PaymentID combines a model with a reference.
    ''' </summary>
    Private Function Racun(broj As String, prodavatelj As String, kupac As String) As String
        Return "<Invoice xmlns=""urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"" " & Ubl & ">" &
            "<cbc:ID>" & broj & "</cbc:ID><cbc:IssueDate>" & _danas & "</cbc:IssueDate><cbc:IssueTime>10:15:00</cbc:IssueTime><cbc:DocumentCurrencyCode>EUR</cbc:DocumentCurrencyCode>" &
            "<cac:AdditionalDocumentReference><cbc:ID>" & broj & "</cbc:ID><cac:Attachment><cbc:EmbeddedDocumentBinaryObject mimeCode=""application/pdf"" filename=""R/15.pdf"">" &
            Convert.ToBase64String(Pdf) & "</cbc:EmbeddedDocumentBinaryObject></cac:Attachment></cac:AdditionalDocumentReference>" &
            "<cac:AccountingSupplierParty><cac:Party><cbc:EndpointID schemeID=""9934"">" & prodavatelj & "</cbc:EndpointID>" &
            "<cac:PostalAddress><cbc:StreetName>Ilica 1</cbc:StreetName><cbc:CityName>Zagreb</cbc:CityName><cbc:PostalZone>10000</cbc:PostalZone></cac:PostalAddress>" &
            "<cac:PartyLegalEntity><cbc:RegistrationName>Prodavatelj d.o.o.</cbc:RegistrationName><cbc:CompanyID>" & prodavatelj & "</cbc:CompanyID></cac:PartyLegalEntity>" &
            "<cac:Contact><cbc:Name>Ana Anić</cbc:Name><cbc:ElectronicMail>ana@prodavatelj.hr</cbc:ElectronicMail></cac:Contact></cac:Party></cac:AccountingSupplierParty>" &
            "<cac:AccountingCustomerParty><cac:Party><cbc:EndpointID schemeID=""9934"">" & kupac & "</cbc:EndpointID>" &
            "<cac:PartyLegalEntity><cbc:RegistrationName>Kupac d.o.o.</cbc:RegistrationName><cbc:CompanyID>" & kupac & "</cbc:CompanyID></cac:PartyLegalEntity></cac:Party>" &
            "<cac:AccountingContact><cbc:ElectronicMail>nabava@kupac.hr</cbc:ElectronicMail></cac:AccountingContact></cac:AccountingCustomerParty>" &
            "<cac:PaymentMeans><cbc:PaymentMeansCode>30</cbc:PaymentMeansCode><cbc:PaymentID>HR01 1234-5678</cbc:PaymentID></cac:PaymentMeans>" &
            "<cac:AllowanceCharge><cbc:ChargeIndicator>true</cbc:ChargeIndicator><cbc:AllowanceChargeReason>Prijevoz</cbc:AllowanceChargeReason><cbc:Amount>10.00</cbc:Amount>" &
            "<cac:TaxCategory><cbc:ID>S</cbc:ID><cbc:Percent>13</cbc:Percent></cac:TaxCategory></cac:AllowanceCharge>" &
            "<cac:LegalMonetaryTotal><cbc:PayableAmount currencyID=""EUR"">112.97</cbc:PayableAmount></cac:LegalMonetaryTotal>" &
            "<cac:InvoiceLine><cbc:ID>1</cbc:ID><cbc:InvoicedQuantity unitCode=""H87"">4</cbc:InvoicedQuantity><cbc:LineExtensionAmount currencyID=""EUR"">90.00</cbc:LineExtensionAmount>" &
            "<cac:Item><cbc:Name>Olovka</cbc:Name><cac:ClassifiedTaxCategory><cbc:ID>S</cbc:ID><cbc:Percent>13</cbc:Percent></cac:ClassifiedTaxCategory></cac:Item>" &
            "<cac:Price><cbc:PriceAmount currencyID=""EUR"">22.50</cbc:PriceAmount></cac:Price></cac:InvoiceLine></Invoice>"
    End Function

    ''' <summary>
    ''' A credit note from the third party, OibC, to A, with a negative payable amount and an
    ''' attachment named after the document number.
    ''' </summary>
    Private Function Odobrenje(broj As String, prodavatelj As String) As String
        Return "<CreditNote xmlns=""urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2"" " & Ubl & ">" &
            "<cbc:ID>" & broj & "</cbc:ID><cbc:IssueDate>" & _danas & "</cbc:IssueDate>" &
            "<cac:AdditionalDocumentReference><cbc:ID>1</cbc:ID><cac:Attachment><cbc:EmbeddedDocumentBinaryObject filename=""" & broj & ".pdf"">" & Convert.ToBase64String(Pdf) &
            "</cbc:EmbeddedDocumentBinaryObject></cac:Attachment></cac:AdditionalDocumentReference>" &
            "<cac:AccountingSupplierParty><cac:Party><cac:PartyLegalEntity><cbc:RegistrationName>Treći d.o.o.</cbc:RegistrationName><cbc:CompanyID>" & prodavatelj & "</cbc:CompanyID></cac:PartyLegalEntity></cac:Party></cac:AccountingSupplierParty>" &
            "<cac:AccountingCustomerParty><cac:Party><cac:PartyLegalEntity><cbc:RegistrationName>A d.o.o.</cbc:RegistrationName><cbc:CompanyID>" & OibA & "</cbc:CompanyID></cac:PartyLegalEntity></cac:Party></cac:AccountingCustomerParty>" &
            "<cac:LegalMonetaryTotal><cbc:PayableAmount currencyID=""EUR"">-20.00</cbc:PayableAmount></cac:LegalMonetaryTotal></CreditNote>"
    End Function

    ''' <summary>Sends invoice broj from A to B through ERacuniSlanjeRacuna, as a resend of stari or a copy.</summary>
    Private Async Function Posalji(slanje As ERacuniSlanjeRacuna, broj As String, provider As ProviderType, Optional stari As String = Nothing, Optional kopija As Boolean = False) As Task(Of String)
        Dim r = slanje.TablicaDokumenti.NewRow()
        ' IDDokument 5 is what the ERacuniDodatno row inserted later refers to.
        r("IDDokument") = 5
        r("NAZIV_SENDER") = "A d.o.o." : r("OIB_SENDER") = OibA : r("NAZIV_PRIMATELJ") = "Kupac d.o.o." : r("OIB_PRIMATELJ") = OibB
        r("BROJ_RACUNA") = broj : r("DATUM_RACUNA") = _danas : r("VRIJEME_RACUNA") = "10:15:00"
        r("FULL_FILE_NAME") = Path.Combine(_korijen, broj & ".xml") : r("VALUTA") = "EUR" : r("IZNOS_UKUPNO") = 112.97D
        ' StariElectronicID makes this a resend, which replaces the earlier record. CopyIndicator
        ' keeps the earlier record and stores a copy.
        If stari IsNot Nothing Then r("StariElectronicID") = stari
        If kopija Then r("CopyIndicator") = 1
        slanje.TablicaDokumenti.Rows.Add(r)
        ' After a successful send the row is marked POSLANO = 1, and the reply carries the new
        ' ElectronicId.
        Dim odgovor = Await slanje.SaljiXMLInvoiceAsync(r, Racun(broj, OibA, OibB), provider, 1)
        Assert.Equal(1, CInt(r("POSLANO")))
        Return odgovor.ElectronicId
    End Function

    <Theory>
    <InlineData("MojERacun")>
    <InlineData("ePoslovanje")>
    Public Async Function PoslaniRacunKupacPreuzimaAPosiljateljVidiDostavu(provider As String) As Task
        ' The provider string itself is stored as eProvider in the company options, while the enum
        ' picks the send path.
        Dim vrsta = If(provider = "MojERacun", ProviderType.MojERacun, ProviderType.EPoslovanje)
        Dim a = Tvrtka("A", OibA, provider)
        Dim id = Await Posalji(New ERacuniSlanjeRacuna(a), "R-1", vrsta)
        Dim poslan = Assert.Single(a.TablicaDokumenti.Select("ElectronicID = '" & id & "'"))
        ' A sent row has kind 1, and its KolonaOIB shows the buyer's OIB.
        Assert.Equal({"1", OibB}, {poslan("VrstaDokumenta").ToString, poslan("KolonaOIB").ToString})
        Assert.Equal(vrsta.ToString(), Skalar("A", "SELECT eProvider FROM ERacuni WHERE ElectronicID = @v", id))
        ' Status 30 right after sending. Delivery, 40, shows up only after polling.
        Assert.Equal(30, CInt(Skalar("A", "SELECT StatusDokumenta FROM ERacuni WHERE ElectronicID = @v", id)))

        Dim b = Tvrtka("B", OibB, provider)
        ' An empty argument downloads everything waiting for B.
        b.PreuzmiDokumente(String.Empty)
        Assert.Equal(1, b.UkupnoPreuzetoDokumenata)
        Dim primljen = Assert.Single(b.TablicaDokumenti.Rows.Cast(Of DataRow))
        ' Received rows have kind -2, and the sender comes from the supplier party. The attachment
        ' name has its slash replaced by an underscore so it can be used as a file name.
        Assert.Equal({id, "-2", "Prodavatelj d.o.o.", OibA, "nabava@kupac.hr", "R_15.pdf"},
                     {primljen("ElectronicID"), primljen("VrstaDokumenta"), primljen("NAZIV_SENDER"), primljen("OIB_SENDER"), primljen("MAIL_PRIMATELJ"), primljen("Privitci")}.Select(Function(v) v.ToString()))
        Assert.Equal(112.97D, CDec(primljen("Iznos")))
        ' Downloaded files are kept under IN in a folder named after the ElectronicID.
        Dim mapa = Path.Combine(b.PutDoRootDirektorija, "IN", id)
        Assert.Equal(Pdf, File.ReadAllBytes(Path.Combine(mapa, "R_15.pdf")))
        ' In the view, KolonaOIB shows the counterpart's OIB, here seller A.
        Assert.Equal(1L, CLng(Skalar("B", "SELECT COUNT(*) FROM ERacuniView WHERE ElectronicID = @v AND KolonaOIB = '" & OibA & "'", id)))

        ' The received invoice becomes an incoming invoice; the seller and the 13 % rate are new to B.
        Dim xml As New XmlDocument()
        xml.Load(Path.Combine(mapa, "Invoice.xml"))
        Dim ulazni = b.DodajUlazniRacun(xml.DocumentElement, id)
        ' Importing creates a partner for the seller's OIB and links the invoice to it.
        Assert.Equal(CLng(ulazni.PartnerID), CLng(Skalar("B", "SELECT ID FROM Partneri WHERE OIB = @v", OibA)))
        ' The issue date plus IssueTime 10:15 gives today plus 10.25 hours.
        Assert.Equal(Date.Today.AddHours(10.25), ulazni.Datum)
        ' "HR01 1234-5678" is split into the model "HR01 ", keeping its trailing space, and the
        ' reference "1234-5678".
        Assert.Equal({"R-1", "HR01 ", "1234-5678", id}, {ulazni.BrojDobavljaca, ulazni.Model, ulazni.PozivNaBroj, ulazni.ElectronicID})
        Dim stavka = Assert.Single(ulazni.TablaArtikli.Rows.Cast(Of DataRow))
        ' The line tax is 90.00 × 13 % = 11.70.
        Assert.Equal({"Olovka", "4", "90.00", "11.70"}, {stavka("Naziv").ToString, CDec(stavka("Kolicina")).ToString("0"), CDec(stavka("Iznos")).ToString("0.00", Globalization.CultureInfo.InvariantCulture), CDec(stavka("PorezNabava")).ToString("0.00", Globalization.CultureInfo.InvariantCulture)})
        Dim porez = CLng(Skalar("B", "SELECT ID FROM Porezi WHERE XMLOznaka = 'S' AND Stopa = @v", 13))
        ' The item and the charge both point to the same 13 % tax row.
        Assert.Equal(porez, CLng(stavka("TBPNabava")))
        Dim trosak = Assert.Single(ulazni.DodatniTroskovi.Rows.Cast(Of DataRow))
        ' ChargeIndicator true gives charge kind 1, and its amount 10.00 shows as "10".
        Assert.Equal({"1", "Prijevoz", "10", porez.ToString}, {trosak("Vrsta").ToString, trosak("Razlog").ToString, CDec(trosak("Iznos")).ToString("0"), trosak("IDPorez").ToString})

        ' The sender polls all its sent ones (10, 20, 30) and sees the delivery.
        a = Tvrtka("A", OibA, provider)
        Assert.Equal(30, a.StatusElectronicID(id))
        ' AzurirajDokumente returns the ids whose status changed.
        Assert.Equal({id}, a.AzurirajDokumente(String.Empty))
        ' The new status, 40, is in both the loaded table and the database.
        Assert.Equal(40, a.StatusElectronicID(id))
        Assert.Equal(40L, CLng(Skalar("A", "SELECT StatusDokumenta FROM ERacuni WHERE ElectronicID = @v", id)))
    End Function

    <Fact>
    Public Async Function PonovnoSlanjeZamjenjujeZapisAKopijaGaCuva() As Task
        Dim a = Tvrtka("A", OibA, "MojERacun")
        Dim slanje As New ERacuniSlanjeRacuna(a)
        Dim prvi = Await Posalji(slanje, "R-2", ProviderType.MojERacun)
        Dim drugi = Await Posalji(slanje, "R-2", ProviderType.MojERacun, prvi)
        ' A resend deletes the first record, and the table keeps only the replacement.
        Assert.Equal(0L, CLng(Skalar("A", "SELECT COUNT(*) FROM ERacuni WHERE ElectronicID = @v", prvi)))
        Assert.Equal(drugi, Assert.Single(a.TablicaDokumenti.Rows.Cast(Of DataRow))("ElectronicID"))
        ' A copy keeps the record it copies. The table then holds two rows, and only the copy has
        ' CopyIndicator 1.
        Dim kopija = Await Posalji(slanje, "R-2", ProviderType.MojERacun, drugi, True)
        Assert.Equal(1L, CLng(Skalar("A", "SELECT COUNT(*) FROM ERacuni WHERE ElectronicID = @v", drugi)))
        Assert.Equal("1", Skalar("A", "SELECT CopyIndicator FROM ERacuni WHERE ElectronicID = @v", kopija).ToString)
        Assert.Equal(2, a.TablicaDokumenti.Rows.Count)

        ' Extra document data for the rows of one kind, and an API key from ePoslovanje.
        Skalar("A", "INSERT INTO ERacuniDodatno (IDDokument, VrstaDokument, RefNarudzbenica) VALUES (5, 1, @v)", "N-7")
        ' Only row 0 gets kind 1. PopuniDodatno(1) fills extra data for rows of that kind whose
        ' document matches.
        slanje.TablicaDokumenti.Rows(0)("Vrsta") = "1"
        slanje.PopuniDodatno(1)
        Assert.Equal("N-7", slanje.TablicaDokumenti.Rows(0)("RefNarudzbenica"))
        Assert.Equal(DBNull.Value, slanje.TablicaDokumenti.Rows(1)("RefNarudzbenica"))
        ' The ePoslovanje stub returns the API key configured for uA.
        Assert.Equal("kA", Await slanje.GetApiKeyAsync(ProviderType.EPoslovanje, "uA", "p"))
    End Function

    <Fact>
    Public Sub PopisSeFiltrira()
        Dim a = Tvrtka("A", OibA, "MojERacun")
        ' UblXmltoDataRow stores received documents directly, without any network call.
        a.UblXmltoDataRow(Racun("E-10", OibB, OibA), "E-10")
        a.UblXmltoDataRow(Odobrenje("O-1", OibC), "O-1")
        ' A sent row is inserted straight into the database with today's dates.
        Skalar("A", "INSERT INTO ERacuni (VrstaDokumenta, ElectronicID, StatusDokumenta, DatumObrade, NazivPrimatelj, OIBPrimatelj, DatumDokumenta, FileName) " &
               "VALUES (1, 'S-1', 30, @v, 'Kupac d.o.o.', '" & OibC & "', @v, 'S-1.xml')", Date.Now)
        Dim popis = Function()
                        a.Popuni()
                        Return a.TablicaDokumenti.Rows.Cast(Of DataRow).Select(Function(r) r("ElectronicID").ToString).OrderBy(Function(s) s).ToArray()
                    End Function
        ' With no filters, all three rows are listed.
        Assert.Equal({"E-10", "O-1", "S-1"}, popis())
        ' VrstaPregled 0 lists sent rows, 1 lists received ones (an invoice and a credit note),
        ' and -1 lists all.
        a.VrstaPregled = 0
        Assert.Equal({"S-1"}, popis())
        a.VrstaPregled = 1
        Assert.Equal({"E-10", "O-1"}, popis())
        a.VrstaPregled = -1
        ' The OIB filter matches a prefix: O-1's sender and S-1's recipient both start with 1111.
        a.FilterOIB = "1111"
        Assert.Equal({"O-1", "S-1"}, popis())
        ' The lower-case "treći" still matches O-1's counterpart name.
        a.FilterPrimatelj = "treći"
        Assert.Equal({"O-1"}, popis())
        ' CistiFilter clears the OIB and name filters.
        a.CistiFilter()
        a.FilterStatusDokumenta = 30
        Assert.Equal({"S-1"}, popis())
        ' -1 turns the status filter off.
        a.FilterStatusDokumenta = -1
        a.DatumDo = Date.Today.AddDays(1)
        a.DatumOd = Date.Today.AddDays(1)
        ' Every row is dated today, so a range that starts and ends tomorrow lists nothing.
        Assert.Empty(popis())

        ' One row is refreshed from the database in place.
        a.DatumOd = Date.Today
        popis()
        Skalar("A", "UPDATE ERacuni SET StatusDokumenta = 50 WHERE ElectronicID = @v", "E-10")
        ' Only E-10 is reloaded, and it picks up the status changed directly in the database.
        a.Popuni("E-10")
        Assert.Equal(50, a.StatusElectronicID("E-10"))
        ' An unknown ElectronicID gives -1.
        Assert.Equal(-1, a.StatusElectronicID("X-1"))
    End Sub

    <Fact>
    Public Sub OdobrenjeSeUpisujeIBrise()
        Dim a = Tvrtka("A", OibA, "MojERacun")
        Dim redak = a.UblXmltoDataRow(Odobrenje("O-2", OibC), "O-2")
        ' A credit note has kind -4, is saved as CreditNote.xml and keeps its negative amount. Its
        ' name comes from the supplier party.
        Assert.Equal({"-4", "CreditNote.xml", "O-2.pdf", "-20.00", "Treći d.o.o."},
                     {redak("VrstaDokumenta"), redak("FILE_NAME"), redak("Privitci"), CDec(redak("Iznos")).ToString("0.00", Globalization.CultureInfo.InvariantCulture), redak("KolonaNaziv")}.Select(Function(v) v.ToString()))
        Dim mapa = Path.Combine(a.PutDoRootDirektorija, "IN", "O-2")
        Assert.True(File.Exists(Path.Combine(mapa, "CreditNote.xml")))
        Assert.True(a.ImaElectronicId("O-2"))
        Dim xml As New XmlDocument()
        xml.LoadXml(Odobrenje("O-2", OibC))
        ' A credit note cannot be turned into an incoming invoice.
        Assert.ThrowsAny(Of Exception)(Function() a.DodajUlazniRacun(xml.DocumentElement, "O-2"))

        ' Deleting the row also removes the database record and the downloaded folder.
        Assert.True(a.ObrisiRedak(redak))
        Assert.False(a.ImaElectronicId("O-2"))
        Assert.False(Directory.Exists(mapa))
    End Sub

    <Fact>
    Public Sub StariOmotnicaSeUvoziJednom()
        Dim a = Tvrtka("A", OibA, "MojERacun")
        ' Builds one item of the older envelope format, with the sender in an attached document
        ' instead of in the invoice.
        Dim stavka = Function(broj As String, oib As String, naziv As String)
                         Return "<OutgoingInvoicesData><OutgoingInvoice><InvoiceEnvelope><Invoice><cbc:ID>" & broj & "</cbc:ID><cbc:IssueDate>" & _danas & "</cbc:IssueDate>" &
                             "<cac:AccountingCustomerParty><cac:Party><cac:PartyName><cbc:Name>A d.o.o.</cbc:Name></cac:PartyName></cac:Party></cac:AccountingCustomerParty>" &
                             "<cac:LegalMonetaryTotal><cbc:PayableAmount currencyID=""EUR"">50.00</cbc:PayableAmount></cac:LegalMonetaryTotal></Invoice></InvoiceEnvelope>" &
                             "<AttachedDocumentEnvelope><AttachedDocument><cac:SenderParty><cac:PartyLegalEntity><cbc:RegistrationName>" & naziv & "</cbc:RegistrationName><cbc:CompanyID>" & oib & "</cbc:CompanyID></cac:PartyLegalEntity></cac:SenderParty>" &
                             "<cac:ReceiverParty><cac:PartyLegalEntity><cbc:CompanyID>" & OibA & "</cbc:CompanyID></cac:PartyLegalEntity></cac:ReceiverParty>" &
                             "<cac:Attachment><cbc:EmbeddedDocumentBinaryObject filename=""" & broj & ".pdf"">" & Convert.ToBase64String(Pdf) & "</cbc:EmbeddedDocumentBinaryObject></cac:Attachment>" &
                             "</AttachedDocument></AttachedDocumentEnvelope></OutgoingInvoice></OutgoingInvoicesData>"
                     End Function
        Dim omotnica As New XmlDocument()
        omotnica.LoadXml("<ArrayOfInvoices " & Ubl & ">" & stavka("L-1", OibB, "Kupac d.o.o.") & stavka("L-2", OibC, "Treći d.o.o.") & "</ArrayOfInvoices>")

        a.ObradiPreuzimanjeDokumenata(omotnica)
        Assert.Equal(2, a.UkupnoPreuzetoDokumenata)
        Dim redovi = a.TablicaDokumenti.Rows.Cast(Of DataRow).ToArray()
        ' The old envelope has no ElectronicID, so one is built from the sender OIB, the invoice
        ' number and the issue date.
        Assert.Equal({OibB & "L-1" & _danas, OibC & "L-2" & _danas}, redovi.Select(Function(r) r("ElectronicID").ToString))
        Assert.Equal({"Kupac d.o.o.", "Treći d.o.o."}, redovi.Select(Function(r) r("NAZIV_SENDER").ToString))
        ' The recipient name comes from the invoice's customer PartyName.
        Assert.Equal({"A d.o.o.", "A d.o.o."}, redovi.Select(Function(r) r("NAZIV_PRIMATELJ").ToString))
        Assert.Equal(Pdf, File.ReadAllBytes(Path.Combine(a.PutDoRootDirektorija, "IN", OibC & "L-2" & _danas, "L-2.pdf")))

        ' Importing the same envelope again adds nothing, because both ids are already stored.
        a.ObradiPreuzimanjeDokumenata(omotnica)
        Assert.Equal(0, a.UkupnoPreuzetoDokumenata)
        Assert.Equal(2L, CLng(Skalar("A", "SELECT COUNT(*) FROM ERacuni WHERE VrstaDokumenta = @v", -2)))
    End Sub

    <Fact>
    Public Sub ProvjeraPrijeSlanjaNavodiSvakiNedostatak()
        Dim a = Tvrtka("A", OibA, "MojERacun")
        Dim slanje As New ERacuniSlanjeRacuna(a)
        Dim r = slanje.TablicaDokumenti.NewRow()
        ' Required header fields are filled with placeholders. BROJ_RACUNA is left unset, so it is
        ' the one header gap reported.
        For Each stupac In {"DATUM_RACUNA", "DATUM_PLACANJA", "VRIJEME_RACUNA", "VALUTA", "OIB_PRIMATELJ", "NAZIV_PRIMATELJ", "ADRESA_PRIMATELJ", "SJEDISTE_PRIMATELJ", "POSTA_PRIMATELJ", "OperaterOIB", "OperaterNaziv", "MODEL"}
            r(stupac) = "x"
        Next
        ' A one-digit hour such as "9:05" is accepted as an issue time.
        r("DATUM_RACUNA") = _danas : r("DATUM_PLACANJA") = _danas : r("VRIJEME_RACUNA") = "9:05"
        Dim s = slanje.TablicaArtikli.NewRow()
        ' The line uses exempt category E at 0 % with neither a KPD2025 code nor an exemption
        ' reason, so two line messages follow.
        s("RBR") = 1 : s("Naziv") = "Olovka" : s("unitCode") = "H87" : s("CategoryID") = "E" : s("POREZ_STOPA") = 0
        s("InvoicedQuantity") = 1 : s("LineExtensionAmount") = 1 : s("Cijena") = 1
        ' Validation reads the issuer from the Module1.kOpcijeTvrtka global, so issuer data is set
        ' here completely.
        eRacuniComm.Module1.kOpcijeTvrtka = New OpcijeTvrtka With {.OIB = OibA, .NazivTvrtke = "A d.o.o.", .Adresa = "Ilica 1", .Sjediste = "Zagreb", .Posta = "10000",
            .eRacuniCountryCode = "HR", .eRacuniTaxSchemeId = "VAT", .OdgovornaOsoba = "Ana", .Mail = "a@a.hr", .IBAN = "HR1210010051863000160", .eRacuniInvoiceOpisPlacanja = "Plaćanje"}
        ' Header gaps come first, then line gaps prefixed with the line number from RBR.
        Assert.Equal({"- Broj računa (cbc:ID)", "- Stavka 1: KPD2025 (cbc:ItemClassificationCode)", "- Stavka 1: Razlog oslobođenja (cbc:TaxExemptionReason)"},
                     a.ValidirajZaSlanjeERacuna(r, {s}, {}))

        r("BROJ_RACUNA") = "R-3" : s("KPD2025") = "17.23.13" : s("XMLReason") = "Oslobođeno"
        Assert.Empty(a.ValidirajZaSlanjeERacuna(r, {s}, {}))
        ' An unparsable time, a missing model, an empty IBAN and no lines give four messages, in
        ' this order.
        r("MODEL") = DBNull.Value : r("VRIJEME_RACUNA") = "kasno"
        eRacuniComm.Module1.kOpcijeTvrtka.IBAN = ""
        Assert.Equal({"- Vrijeme izdavanja (cbc:IssueTime)", "- IBAN izdavatelja (cac:PayeeFinancialAccount/cbc:ID)", "- Poziv na broj / model (cbc:PaymentID)", "- Nema stavki (cac:InvoiceLine)"},
                     a.ValidirajZaSlanjeERacuna(r, {}, {}))
    End Sub

    <Fact>
    Public Sub OibIPartnerZaERacun()
        ' An "HR" prefix is accepted. A changed last digit, ten digits or a letter in place of a
        ' digit is rejected.
        Assert.True(eRacuniComm.Module1.CheckOIB(OibA))
        Assert.True(eRacuniComm.Module1.CheckOIB("HR" & OibB))
        Assert.False(eRacuniComm.Module1.CheckOIB("69435151531"))
        Assert.False(eRacuniComm.Module1.CheckOIB("6943515153"))
        Assert.False(eRacuniComm.Module1.CheckOIB("HR6943515153A"))

        Dim partneri As New DataTable()
        For Each stupac In {"OIB", "Adresa", "Mjesto", "Posta", "Drzava"}
            partneri.Columns.Add(stupac)
        Next
        ' An address with a house number, a valid OIB, a place, a postcode and a country pass.
        Dim partner = partneri.Rows.Add(OibA, "Ilica 12a", "Zagreb", "10000", "HR")
        Assert.True(eRacuniComm.Module1.ProvijeraERacuniPartner(partner))
        ' The address then contains no digit, and the check fails.
        partner("Adresa") = "Ilica bb"
        Assert.False(eRacuniComm.Module1.ProvijeraERacuniPartner(partner))
        ' A digit in the address does not save a row whose OIB is invalid.
        partner("Adresa") = "Ilica 12" : partner("OIB") = "69435151531"
        Assert.False(eRacuniComm.Module1.ProvijeraERacuniPartner(partner))
        ' An empty country fails even when everything else is valid.
        partner("OIB") = OibA : partner("Drzava") = ""
        Assert.False(eRacuniComm.Module1.ProvijeraERacuniPartner(partner))
    End Sub

End Class
