// MerTppServis: a local stand-in of the e-plati payments service (the MerTppApi client), under /mertpp/. It is
// not that service: it takes the POSTs the client sends (Payments, getPayments, getPaymentStatus,
// getPaymentDetails, getAccounts, getBankStatements, getTransactions, getConsentURL, getConsents), checks the
// credentials of its settings ("mertpp": {"username", "password", "companyId", "accounts": [iban…]}), and keeps
// payments and consents in memory. A payment from one of its accounts waits (RCVD) until its scaRedirect is
// opened (GET), then it is booked (ACSC); a payment from another account is rejected (RJCT). Statements and
// transactions are derived from the booked payments; a consent is granted when its URL is opened.
// Errors are {"code", "message"} with a non-2xx status.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using Newtonsoft.Json.Linq;

namespace LokalniServisi
{
    public sealed class MerTppServis : IServis
    {
        private const string Valuta = "EUR";
        private static readonly string[] Obvezna = { "merERPPaymentId", "DEBTAccount", "CREDAccount", "CREDName", "paymentCurrency" };

        private string _korisnik, _lozinka, _tvrtka;
        private List<string> _racuni = new List<string>();
        private readonly List<JObject> _placanja = new List<JObject>();
        private readonly List<JObject> _privole = new List<JObject>();

        public string Prefix => "/mertpp/";

        public void Postavi(JObject postavke)
        {
            _korisnik = (string)postavke.SelectToken("mertpp.username");
            _lozinka = (string)postavke.SelectToken("mertpp.password");
            _tvrtka = (string)postavke.SelectToken("mertpp.companyId");
            _racuni = postavke.SelectToken("mertpp.accounts")?.Values<string>().ToList() ?? new List<string>();
        }

        public void Obradi(HttpListenerContext ctx, string put)
        {
            // Here a plain GET on the scaRedirect or consent link is enough to book the payment or
            // grant the consent. No login, second factor or bank page comes first. A real
            // scaRedirect leads instead to the strong customer authentication that PSD2 requires
            // of the payer.
            if (ctx.Request.HttpMethod == "GET" && put.StartsWith("sca/"))
            {
                Autoriziraj(ctx, put.Substring(4));
                return;
            }
            JObject z;
            try { z = JObject.Parse(Posluzitelj.Tijelo(ctx)); }
            catch (Exception) { Greska(ctx, 400, "Tijelo zahtjeva nije JSON objekt."); return; }
            if (_korisnik == null || (string)z["username"] != _korisnik || (string)z["password"] != _lozinka
                || (_tvrtka != null && (string)z["companyId"] != _tvrtka))
            {
                Greska(ctx, 401, "Neispravno korisničko ime, lozinka ili tvrtka.");
                return;
            }
            string adresa = "http://" + ctx.Request.Url.Authority + Prefix + "sca/";
            switch (put)
            {
                case "Payments": Plati(ctx, z, adresa); break;
                case "getPayments":
                    Uspjeh(ctx, new JArray(_placanja.Where(p => UPeriodu(z, (DateTime)p["merChangeTime"]))));
                    break;
                case "getPaymentStatus":
                case "getPaymentDetails":
                    var placanje = _placanja.FirstOrDefault(p => (z["merPaymentId"] != null && (string)p["merPaymentId"] == (string)z["merPaymentId"])
                        || (z["merERPPaymentId"] != null && (string)p["merERPPaymentId"] == (string)z["merERPPaymentId"]));
                    if (placanje == null) Greska(ctx, 404, "Plaćanje nije pronađeno.");
                    else Uspjeh(ctx, put == "getPaymentDetails" ? placanje : new JObject(
                        new[] { "merPaymentId", "merERPPaymentId", "transactionStatus", "merChangeTime" }.Select(n => new JProperty(n, placanje[n]))));
                    break;
                case "getAccounts":
                    Uspjeh(ctx, new JArray(_racuni.Select(r => new JObject { ["iban"] = r, ["currency"] = Valuta })));
                    break;
                case "getBankStatements":
                    Uspjeh(ctx, new JArray(Knjizenja().Where(k => UPeriodu(z, (DateTime)k["merChangeTime"]))
                        .GroupBy(k => new { iban = (string)k["iban"], dan = ((DateTime)k["merChangeTime"]).Date })
                        .Select(g => new JObject
                        {
                            ["iban"] = g.Key.iban, ["currency"] = Valuta, ["statementDate"] = g.Key.dan,
                            ["openingBalance"] = (decimal)g.First()["balanceAfterTransaction"] - (decimal)g.First()["transactionAmount"],
                            ["closingBalance"] = g.Last()["balanceAfterTransaction"]
                        })));
                    break;
                case "getTransactions":
                    string iban = (string)z.SelectToken("ownerAccount.iban");
                    Uspjeh(ctx, new JArray(Knjizenja().Where(k => (iban == null || (string)k["iban"] == iban) && UPeriodu(z, (DateTime)k["merChangeTime"]))));
                    break;
                case "getConsentURL":
                    var ibani = (z["debtorAccount"] as JArray)?.Select(a => (string)a["iban"]).ToList();
                    if (ibani == null || ibani.Count == 0 || ibani.Any(i => !_racuni.Contains(i)))
                    {
                        Greska(ctx, 400, "Privola se traži samo za poznate račune.");
                        break;
                    }
                    string id = Guid.NewGuid().ToString("N");
                    foreach (var i in ibani) _privole.Add(new JObject { ["consentId"] = id, ["iban"] = i, ["consentStatus"] = 0, ["validTo"] = null });
                    Uspjeh(ctx, new JObject { ["consentUrl"] = adresa + id });
                    break;
                case "getConsents": Uspjeh(ctx, new JArray(_privole)); break;
                default: Greska(ctx, 404, "Nepoznata metoda: " + put); break;
            }
        }

        /// <summary>Keeps a basket of payments; the reply lists them, and a basket of one carries that payment at its top too.</summary>
        private void Plati(HttpListenerContext ctx, JObject z, string adresa)
        {
            var stavke = (z["payments"] as JArray)?.OfType<JObject>().ToList();
            if (stavke == null || stavke.Count == 0
                || stavke.Any(p => Obvezna.Any(n => string.IsNullOrWhiteSpace((string)p[n]))
                    || !(p["paymentAmount"] is JValue iznos && (iznos.Type == JTokenType.Float || iznos.Type == JTokenType.Integer) && (decimal)iznos > 0)))
            {
                Greska(ctx, 400, "Plaćanje nema sve obvezne podatke: " + string.Join(", ", Obvezna) + ", paymentAmount.");
                return;
            }
            var odgovor = new JArray();
            foreach (var p in stavke)
            {
                var placanje = (JObject)p.DeepClone();
                placanje["merPaymentId"] = Guid.NewGuid().ToString("N");
                bool nas = _racuni.Contains((string)p["DEBTAccount"]);
                placanje["transactionStatus"] = nas ? "RCVD" : "RJCT";
                placanje["merChangeTime"] = DateTime.Now;
                if (nas) placanje["scaRedirect"] = adresa + placanje["merPaymentId"];
                _placanja.Add(placanje);
                odgovor.Add(placanje);
            }
            var tijelo = stavke.Count == 1 ? (JObject)odgovor[0].DeepClone() : new JObject();
            tijelo["payments"] = odgovor;
            Uspjeh(ctx, tijelo);
        }

        /// <summary>The page a scaRedirect or consent URL opens: books the waiting payment, or grants the consent.</summary>
        private void Autoriziraj(HttpListenerContext ctx, string id)
        {
            var placanje = _placanja.FirstOrDefault(p => (string)p["merPaymentId"] == id && (string)p["transactionStatus"] == "RCVD");
            var privole = _privole.Where(p => (string)p["consentId"] == id).ToList();
            if (placanje != null)
            {
                placanje["transactionStatus"] = "ACSC";
                placanje["merChangeTime"] = DateTime.Now;
            }
            foreach (var p in privole)
            {
                p["consentStatus"] = 1;
                p["validTo"] = DateTime.Today.AddDays(90);
            }
            bool nadjeno = placanje != null || privole.Count > 0;
            Posluzitelj.Odgovori(ctx, nadjeno ? 200 : 404, "text/plain", nadjeno ? "Odobreno." : "Nema zahtjeva za odobrenje.");
        }

        /// <summary>Entries of the booked payments on this service's accounts, in booking order, with running balances.</summary>
        private List<JObject> Knjizenja()
        {
            var stanja = new Dictionary<string, decimal>();
            var knjizenja = new List<JObject>();
            foreach (var p in _placanja.Where(p => (string)p["transactionStatus"] == "ACSC").OrderBy(p => (DateTime)p["merChangeTime"]))
                foreach (var strana in new[] { "DEBTAccount", "CREDAccount" })
                {
                    string iban = (string)p[strana];
                    if (!_racuni.Contains(iban)) continue;
                    decimal iznos = strana == "DEBTAccount" ? -(decimal)p["paymentAmount"] : (decimal)p["paymentAmount"];
                    stanja.TryGetValue(iban, out decimal stanje);
                    stanja[iban] = stanje + iznos;
                    DateTime dan = ((DateTime)p["merChangeTime"]).Date;
                    knjizenja.Add(new JObject
                    {
                        ["iban"] = iban, ["transactionId"] = p["merPaymentId"] + (iznos < 0 ? "-D" : "-C"),
                        ["entryReference"] = (knjizenja.Count(k => (string)k["iban"] == iban) + 1).ToString(),
                        ["endToEndId"] = p["endToEndIdentification"], ["bookingDate"] = dan, ["valueDate"] = dan,
                        ["transactionAmount"] = iznos, ["transactionAmountCurrency"] = p["paymentCurrency"],
                        ["creditorName"] = p["CREDName"], ["creditorIBAN"] = p["CREDAccount"], ["debtorIBAN"] = p["DEBTAccount"],
                        ["balanceAfterTransaction"] = stanja[iban], ["merChangeTime"] = p["merChangeTime"]
                    });
                }
            return knjizenja;
        }

        /// <summary>Whether a time falls on the days from merDateFrom to merDateTo (either may be absent).</summary>
        private static bool UPeriodu(JObject z, DateTime vrijeme) =>
            (z["merDateFrom"] == null || vrijeme.Date >= ((DateTime)z["merDateFrom"]).Date)
            && (z["merDateTo"] == null || vrijeme.Date <= ((DateTime)z["merDateTo"]).Date);

        private static void Uspjeh(HttpListenerContext ctx, JToken tijelo) =>
            Posluzitelj.Json(ctx, 200, tijelo);

        private static void Greska(HttpListenerContext ctx, int status, string poruka) =>
            Posluzitelj.Json(ctx, status, new JObject { ["code"] = status.ToString(), ["message"] = poruka });
    }
}
