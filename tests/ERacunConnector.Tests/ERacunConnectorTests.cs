/*
 * Runs the ERacunConnector facade for the moj-eRačun and ePoslovanje providers against a
 * LokalniServisi Posluzitelj on a free loopback port. xUnit makes a new instance of the class for
 * each test, so each test gets a fresh server with empty in-memory data, and Dispose stops that
 * server. The constructor registers one seller and one buyer company under both "mojeracun" and
 * "eposlovanje". K builds a connector whose credentials match those entries unless a test
 * overrides them, and Ubl builds the invoice the seller sends. Most tests send as the seller and
 * then act as the buyer or the seller. Refusals are expected to surface as exceptions whose
 * message carries the HTTP status or the offending value.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using ERacunConnector;
using ERacunConnector.Models;
using LokalniServisi;
using Newtonsoft.Json.Linq;
using Xunit;
using Konektor = ERacunConnector.ERacunConnector;

namespace ERacunConnector.Tests
{
    /// <summary>Each test runs against its own LokalniServisi stand-in on a free port.</summary>
    public sealed class ERacunConnectorTests : IDisposable
    {
        /// <summary>
        /// K compares an OIB against Prodavatelj alone, so any other OIB, Kupac included, gets the
        /// buyer's user name "nabava".
        /// </summary>
        private const string Prodavatelj = "11111111111", Kupac = "22222222222";
        private readonly Posluzitelj _posluzitelj;

        public ERacunConnectorTests()
        {
            // Binding to port 0 makes the OS pick a free port. Stopping the listener releases that
            // port so the Posluzitelj's HttpListener can take it.
            var slobodan = new TcpListener(IPAddress.Loopback, 0);
            slobodan.Start();
            int port = ((IPEndPoint)slobodan.LocalEndpoint).Port;
            slobodan.Stop();
            // The same two companies are registered for both providers, so one test body works for
            // either ProviderType.
            var tvrtke = new JArray(Tvrtka(Prodavatelj, "prodaja"), Tvrtka(Kupac, "nabava"));
            // The Posluzitelj hands this whole object to every service it finds. The moj-eRačun
            // service reads only its "mojeracun" part. DeepClone gives "eposlovanje" its own copy
            // of the array instead of sharing one token.
            _posluzitelj = new Posluzitelj(port, new JObject
            {
                ["mojeracun"] = new JObject { ["tvrtke"] = tvrtke },
                ["eposlovanje"] = new JObject { ["tvrtke"] = tvrtke.DeepClone() }
            });
        }

        public void Dispose() => _posluzitelj.Dispose();

        /// <summary>
        /// The password is the user name plus "-lozinka" and the API key is "kljuc-" plus the OIB.
        /// K rebuilds both the same way, so a connector built without overrides always matches its
        /// company.
        /// </summary>
        private static JObject Tvrtka(string oib, string korisnik) =>
            new JObject { ["oib"] = oib, ["korisnik"] = korisnik, ["lozinka"] = korisnik + "-lozinka", ["apiKljuc"] = "kljuc-" + oib };

        /// <summary>
        /// A null lozinka or kljuc falls back to the matching default, while any other value, such
        /// as "kriva", is sent as given. The path prefix is "/mojeracun/" for MojERacun and
        /// "/eposlovanje/" for every other provider. A null softwareId leaves the "SoftwareId"
        /// entry null, which MissingRequiredSetting_Throws relies on.
        /// </summary>
        private Konektor K(ProviderType p, string oib, string lozinka = null, string kljuc = null, string softwareId = "Racuni-1")
        {
            string korisnik = oib == Prodavatelj ? "prodaja" : "nabava";
            return Konektor.Create(p, new ProviderOptions
            {
                BaseUrl = "http://127.0.0.1:" + _posluzitelj.Port + (p == ProviderType.MojERacun ? "/mojeracun/" : "/eposlovanje/"),
                ApiKey = kljuc ?? "kljuc-" + oib,
                Username = korisnik,
                Password = lozinka ?? korisnik + "-lozinka",
                AdditionalSettings = new Dictionary<string, string> { ["CompanyId"] = oib, ["CompanyBu"] = "", ["SoftwareId"] = softwareId, ["VatId"] = oib }
            });
        }

        /// <summary>
        /// Builds the invoice with a fixed issue date of 2025-03-05, EUR, a payable amount of
        /// 125.00 and the seller as supplier. The by-data MarkPaid and Reject tests repeat this
        /// date and the number, and the Receive test compares returned XML to this exact string, so
        /// any change here has to be made there too.
        /// </summary>
        private static string Ubl(string broj, string kupac = Kupac) =>
            "<Invoice xmlns=\"urn:oasis:names:specification:ubl:schema:xsd:Invoice-2\" xmlns:cac=\"urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2\" xmlns:cbc=\"urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2\">" +
            "<cbc:ID>" + broj + "</cbc:ID><cbc:IssueDate>2025-03-05</cbc:IssueDate><cbc:DocumentCurrencyCode>EUR</cbc:DocumentCurrencyCode>" +
            "<cac:AccountingSupplierParty><cac:Party><cbc:EndpointID schemeID=\"9934\">" + Prodavatelj + "</cbc:EndpointID><cac:PartyLegalEntity><cbc:RegistrationName>Prodaja d.o.o.</cbc:RegistrationName></cac:PartyLegalEntity></cac:Party></cac:AccountingSupplierParty>" +
            "<cac:AccountingCustomerParty><cac:Party><cbc:EndpointID schemeID=\"9934\">" + kupac + "</cbc:EndpointID><cac:PartyLegalEntity><cbc:RegistrationName>Nabava d.o.o.</cbc:RegistrationName></cac:PartyLegalEntity></cac:Party></cac:AccountingCustomerParty>" +
            "<cac:LegalMonetaryTotal><cbc:PayableAmount currencyID=\"EUR\">125.00</cbc:PayableAmount></cac:LegalMonetaryTotal></Invoice>";

        /// <summary>
        /// Sends Ubl(broj) as the seller and returns the ElectronicId the provider assigned.
        /// </summary>
        private async Task<string> Posalji(ProviderType p, string broj) =>
            (await K(p, Prodavatelj).SendInvoiceAsync(new InvoicePayload { PayloadXml = Ubl(broj) })).ElectronicId;

        [Theory]
        [InlineData(ProviderType.MojERacun)]
        [InlineData(ProviderType.EPoslovanje)]
        public async Task Send_ThenStatusReportsTheSentInvoice(ProviderType p)
        {
            var poslan = await K(p, Prodavatelj).SendInvoiceAsync(new InvoicePayload { PayloadXml = Ubl("1-P1-1") });
            var status = await K(p, Prodavatelj).GetInvoiceStatusAsync(poslan.ElectronicId);

            // The server is fresh for each test, so this expects the first document to get
            // ElectronicId "1".
            Assert.Equal("1", poslan.ElectronicId);
            Assert.Equal("1-P1-1", status.InvoiceNumber);
            Assert.Equal("Poslan", status.ProviderMessage);
            // moj-eRačun reports status id 30 for a sent document, while ePoslovanje is expected
            // to report "1".
            Assert.Equal(p == ProviderType.MojERacun ? "30" : "1", status.ProviderStatusCode);
        }

        [Theory]
        [InlineData(ProviderType.MojERacun)]
        [InlineData(ProviderType.EPoslovanje)]
        public async Task Receive_BuyerGetsTheSameXmlAndTheInvoiceBecomesDelivered(ProviderType p)
        {
            var prije = DateTime.Now.AddMinutes(-1);
            string id = await Posalji(p, "2-P1-1");
            var kupac = K(p, Kupac);

            // The seller sees nothing, because the inbox lists only documents whose recipient is
            // the asking company.
            Assert.Empty(await K(p, Prodavatelj).ReceiveInvoicesAsync(prije));
            Assert.Empty(await kupac.ReceiveInvoicesAsync(DateTime.Now.AddMinutes(1)));
            // The first listing must bring back exactly the XML that was sent, along with the
            // sender name taken from the invoice.
            var primljen = Assert.Single(await kupac.ReceiveInvoicesAsync(prije));
            Assert.Equal(id, primljen.ElectronicId);
            Assert.Equal("2-P1-1", primljen.InvoiceNumber);
            Assert.Equal("Prodaja d.o.o.", primljen.SenderName);
            Assert.Equal(Ubl("2-P1-1"), primljen.PayloadXml);
            // Fetching the same id again still returns the XML after the first listing has
            // delivered it.
            Assert.Equal(Ubl("2-P1-1"), Assert.Single(await kupac.ReceiveInvoiceAsync(id)).PayloadXml);
            // Receiving moves the document to delivered, and the seller sees this through its own
            // status call.
            Assert.Equal(InvoiceStatus.Delivered, (await K(p, Prodavatelj).GetInvoiceStatusAsync(id)).Status);
        }

        [Theory]
        [InlineData(ProviderType.MojERacun)]
        [InlineData(ProviderType.EPoslovanje)]
        public async Task QueryIncoming_ListsTheBuyersInvoices(ProviderType p)
        {
            await Posalji(p, "3-P1-1");
            var kupac = K(p, Kupac);

            // The amount and currency are expected to match PayableAmount and DocumentCurrencyCode
            // in Ubl.
            var ulazni = Assert.Single(await kupac.QueryIncomingInvoicesAsync());
            Assert.Equal("3-P1-1", ulazni.InvoiceNumber);
            Assert.Equal(Prodavatelj, ulazni.SenderVatId);
            Assert.Equal(125.00m, ulazni.Amount);
            Assert.Equal("EUR", ulazni.Currency);
            // moj-eRačun's query fetched the XML, so the invoice is no longer undelivered there.
            Assert.Equal(p == ProviderType.MojERacun ? 0 : 1, (await kupac.QueryIncomingInvoicesAsync()).Count);
            // With scope All, the invoice is listed whether or not it has been delivered.
            Assert.Single(await kupac.QueryIncomingInvoicesAsync(null, IncomingInvoiceQueryScope.All));
        }

        [Theory]
        [InlineData(ProviderType.MojERacun)]
        [InlineData(ProviderType.EPoslovanje)]
        public async Task MarkPaid_ByIdAndByDocumentData(ProviderType p)
        {
            string prvi = await Posalji(p, "4-P1-1"), drugi = await Posalji(p, "4-P1-2");
            var prodavatelj = K(p, Prodavatelj);

            // The first invoice is marked paid by its ElectronicId.
            await prodavatelj.MarkPaidAsync(new MarkPaidRequest { ElectronicId = prvi, PaymentDate = DateTime.Today, PaymentAmount = 125m, PaymentType = 1 });
            // The second invoice is marked paid without an id. The moj-eRačun server then finds it
            // by InternalMark, sender, recipient and IssueDate, so these must equal Ubl's number,
            // the two OIBs and 2025-03-05.
            await prodavatelj.MarkPaidBulkAsync(new[]
            {
                new MarkPaidRequest
                {
                    DocumentId = "4-P1-2", InternalMark = "4-P1-2", IssueDate = new DateTime(2025, 3, 5), DateOfFiscalization = new DateTime(2025, 3, 5),
                    SupplierPartyId = Prodavatelj, SenderIdentifierValue = Prodavatelj, CustomerPartyId = Kupac, RecipientIdentifierValue = Kupac,
                    PaymentDate = DateTime.Today, PaymentAmount = 125m, PaymentType = 1
                }
            });

            // "Plaćen" is the message for the paid state, and both invoices must reach it.
            Assert.Equal("Plaćen", (await prodavatelj.GetInvoiceStatusAsync(prvi)).ProviderMessage);
            Assert.Equal("Plaćen", (await prodavatelj.GetInvoiceStatusAsync(drugi)).ProviderMessage);
        }

        [Theory]
        [InlineData(ProviderType.MojERacun)]
        [InlineData(ProviderType.EPoslovanje)]
        public async Task Reject_ByBuyer_ByIdAndByDocumentData(ProviderType p)
        {
            string prvi = await Posalji(p, "5-P1-1"), drugi = await Posalji(p, "5-P1-2");
            // Rejection goes through the buyer because the moj-eRačun server rejects only
            // documents whose recipient is the asking company. It answers 404 to anyone else.
            var kupac = K(p, Kupac);

            // The moj-eRačun server accepts only the rejection codes N, U and O and answers 400 to
            // any other. Both RejectionType values used here therefore have to reach it as one of
            // those codes.
            await kupac.RejectAsync(new RejectInvoiceRequest { ElectronicId = prvi, RejectionDate = DateTime.Today, RejectionType = RejectionType.Other, RejectionReason = "Pogrešna cijena" });
            await kupac.RejectAsync(new RejectInvoiceRequest
            {
                DocumentId = "5-P1-2", InternalMark = "5-P1-2", IssueDate = new DateTime(2025, 3, 5), DateOfFiscalization = new DateTime(2025, 3, 5),
                SupplierPartyId = Prodavatelj, SenderIdentifierValue = Prodavatelj, CustomerPartyId = Kupac, RecipientIdentifierValue = Kupac,
                RejectionDate = DateTime.Today, RejectionType = RejectionType.DataMismatchWithTaxImpact, RejectionReason = "Pogrešan PDV"
            });

            Assert.Equal(InvoiceStatus.Rejected, (await K(p, Prodavatelj).GetInvoiceStatusAsync(prvi)).Status);
            Assert.Equal(InvoiceStatus.Rejected, (await K(p, Prodavatelj).GetInvoiceStatusAsync(drugi)).Status);
        }

        [Theory]
        [InlineData(ProviderType.MojERacun)]
        [InlineData(ProviderType.EPoslovanje)]
        public async Task Reject_UndefinedRejectionType_Throws(ProviderType p)
        {
            // Zero is not a defined RejectionType, and no document was sent first, so this expects
            // the connector to refuse the value with ArgumentOutOfRangeException.
            await Assert.ThrowsAsync<ArgumentOutOfRangeException>(() =>
                K(p, Kupac).RejectAsync(new RejectInvoiceRequest { ElectronicId = "1", RejectionType = (RejectionType)0, RejectionReason = "x" }));
        }

        [Fact]
        public async Task GetApiKey_EPoslovanje_ByUserAndPassword()
        {
            // The options carry "..." as the key, so the key that comes back has to come from the
            // server, which looks it up by user and password. The wrong password on the next line
            // gets 401.
            string kljuc = await K(ProviderType.EPoslovanje, Kupac, kljuc: "...").GetApiKeyAsync();
            var ex = await Assert.ThrowsAsync<InvalidOperationException>(() => K(ProviderType.EPoslovanje, Kupac, "kriva", "...").GetApiKeyAsync());

            Assert.Equal("kljuc-" + Kupac, kljuc);
            Assert.Contains("(401)", ex.Message);
        }

        [Theory]
        [InlineData(ProviderType.MojERacun, "OK")]
        [InlineData(ProviderType.EPoslovanje, "pong")]
        public async Task Ping_ReturnsStatusOrPlainTextBody(ProviderType p, string odgovor)
        {
            // The moj-eRačun ping answers a JSON object whose Status is "OK", and the connector
            // returns that field. For ePoslovanje the expected value is the plain-text body.
            Assert.Equal(odgovor, await K(p, Prodavatelj).PingAsync());
        }

        [Theory]
        [InlineData(ProviderType.MojERacun)]
        [InlineData(ProviderType.EPoslovanje)]
        public async Task WrongCredentials_AreRefused(ProviderType p)
        {
            // Both the password and the API key are wrong. The moj-eRačun server checks only OIB,
            // user and password, so there the 401 comes from the password.
            var ex = await Assert.ThrowsAsync<InvalidOperationException>(() =>
                K(p, Prodavatelj, "kriva", "kriv").SendInvoiceAsync(new InvoicePayload { PayloadXml = Ubl("6-P1-1") }));

            Assert.Contains("(401)", ex.Message);
        }

        [Theory]
        [InlineData(ProviderType.MojERacun)]
        [InlineData(ProviderType.EPoslovanje)]
        public async Task SendToAnUnknownBuyer_IsRefused(ProviderType p)
        {
            // The OIB 33333333333 is not a registered company. The moj-eRačun server answers a
            // refused send with HTTP 200, ElectronicId 0 and the reasons in File.Messages. This
            // test therefore passes for moj-eRačun only if the connector reads that body as a
            // failure.
            var ex = await Assert.ThrowsAsync<InvalidOperationException>(() =>
                K(p, Prodavatelj).SendInvoiceAsync(new InvoicePayload { PayloadXml = Ubl("7-P1-1", "33333333333") }));

            Assert.Contains("33333333333", ex.Message);
        }

        [Fact]
        public async Task UnknownId_MojERacun_GivesNothing_EPoslovanje_Throws()
        {
            // For an unknown id the moj-eRačun receive call gets a 404, which the connector is
            // expected to turn into an empty list.
            Assert.Empty(await K(ProviderType.MojERacun, Kupac).ReceiveInvoiceAsync("99"));
            // The outbox query for id 99 returns an empty array, which is expected to map to
            // InvoiceStatus.Unknown.
            Assert.Equal(InvoiceStatus.Unknown, (await K(ProviderType.MojERacun, Prodavatelj).GetInvoiceStatusAsync("99")).Status);
            var ex = await Assert.ThrowsAsync<InvalidOperationException>(() => K(ProviderType.EPoslovanje, Prodavatelj).GetInvoiceStatusAsync("99"));
            Assert.Contains("(404)", ex.Message);
        }

        [Theory]
        [InlineData(ProviderType.MojERacun)]
        [InlineData(ProviderType.EPoslovanje)]
        public async Task MissingRequiredSetting_Throws(ProviderType p)
        {
            var ex = await Assert.ThrowsAsync<InvalidOperationException>(() =>
                K(p, Prodavatelj, softwareId: null).SendInvoiceAsync(new InvoicePayload { PayloadXml = Ubl("8-P1-1") }));

            Assert.Contains("'SoftwareId' is required", ex.Message);
        }

        [Fact]
        public async Task Fina_RefusesEveryCall()
        {
            // ProviderType.Fina is created with empty options and no server. The test expects
            // every call to throw NotSupportedException.
            var fina = Konektor.Create(ProviderType.Fina, new ProviderOptions());

            Assert.Equal(ProviderType.Fina, fina.ProviderType);
            await Assert.ThrowsAsync<NotSupportedException>(() => fina.SendInvoiceAsync(new InvoicePayload { PayloadXml = Ubl("9-P1-1") }));
            await Assert.ThrowsAsync<NotSupportedException>(() => fina.PingAsync());
        }
    }
}
