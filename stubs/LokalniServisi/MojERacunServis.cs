// MojERacunServis: a local stand-in of the moj-eRačun e-invoice service, under /mojeracun/ (the provider's
// BaseUrl is http://127.0.0.1:<port>/mojeracun/). It is not that service: it answers the calls that
// MojERacunProvider makes, knows the companies of settings "mojeracun": {"tvrtke": [...]} (see
// ERacunSpremiste) by OIB (CompanyId), Username and Password in each request body, and keeps the documents
// in memory. Status ids: 30 sent, 40 delivered, 45 rejected, 70 paid. The X-API-KEY header is not checked.
using System.Linq;
using System.Net;
using Newtonsoft.Json.Linq;

namespace LokalniServisi
{
    public sealed class MojERacunServis : IServis
    {
        private ERacunSpremiste _spremiste;

        public string Prefix => "/mojeracun/";

        public void Postavi(JObject postavke)
        {
            _spremiste = new ERacunSpremiste(postavke["mojeracun"]);
        }

        public void Obradi(HttpListenerContext ctx, string put)
        {
            put = put.TrimEnd('/').ToLowerInvariant();
            if (put == "apis/v2/ping")
            {
                Posluzitelj.Json(ctx, 200, new JObject { ["Status"] = "OK", ["Message"] = "moj-eRačun (LokalniServisi)" });
                return;
            }

            if (ctx.Request.HttpMethod != "POST")
            {
                Greska(ctx, 404, "Nepoznat poziv.");
                return;
            }

            var z = JObject.Parse(Posluzitelj.Tijelo(ctx));
            var tvrtka = _spremiste.Prijava((string)z["CompanyId"], (string)z["Username"], (string)z["Password"]);
            if (tvrtka == null)
            {
                Greska(ctx, 401, "Neispravno korisničko ime, lozinka ili OIB tvrtke.");
                return;
            }

            int? id = (int?)z["ElectronicId"];
            ERacunDokument d;
            switch (put)
            {
                case "apis/v2/send":
                    try
                    {
                        d = _spremiste.Primi(tvrtka, (string)z["File"]);
                    }
                    catch (System.FormatException ex)
                    {
                        // No ElectronicId: the reasons go back in File.Messages.
                        Posluzitelj.Json(ctx, 200, new JObject { ["ElectronicId"] = 0, ["File"] = new JObject { ["Messages"] = new JArray(ex.Message) } });
                        return;
                    }

                    Posluzitelj.Json(ctx, 200, Stavka(d));
                    return;

                case "apis/v2/queryinbox":
                    var od = ERacunSpremiste.Vrijeme((string)z["From"]);
                    bool neisporuceni = (string)z["Filter"] == "Undelivered";
                    Posluzitelj.Json(ctx, 200, new JArray(_spremiste.Dokumenti
                        .Where(x => x.PrimateljOib == tvrtka.Oib && (od == null || x.Poslan >= od) && (id == null || x.Id == id)
                            && (!neisporuceni || x.Stanje == StanjeDokumenta.Poslan))
                        .Select(Stavka)));
                    return;

                case "apis/v2/queryoutbox":
                    Posluzitelj.Json(ctx, 200, new JArray(_spremiste.Dokumenti
                        .Where(x => x.PosiljateljOib == tvrtka.Oib && (id == null || x.Id == id)).Select(Stavka)));
                    return;

                case "apis/v2/receive":
                    d = _spremiste.Nadji(tvrtka, id ?? 0);
                    if (d == null || d.PrimateljOib != tvrtka.Oib) break;
                    ERacunSpremiste.Preuzet(tvrtka, d);
                    Posluzitelj.Odgovori(ctx, 200, "application/xml", d.Xml);
                    return;

                case "api/fiscalization/markpaid":
                case "api/fiscalization/markpaidwithoutelectronicid":
                    d = id.HasValue ? _spremiste.Nadji(tvrtka, id.Value) : PoPodacima(tvrtka, z);
                    if (d == null) break;
                    d.Promijeni(StanjeDokumenta.Placen, string.Format(System.Globalization.CultureInfo.InvariantCulture,
                        "{0} {1} (način {2})", (string)z["PaymentDate"], (decimal?)z["PaymentAmount"], (int?)z["PaymentMethod"]));
                    Posluzitelj.Json(ctx, 200, Stavka(d));
                    return;

                case "api/fiscalization/reject":
                case "api/fiscalization/rejectwithoutelectronicid":
                    string vrsta = (string)(z["RejectionReasonType"] ?? z["RejectReasonCode"]);
                    if (vrsta != "N" && vrsta != "U" && vrsta != "O")
                    {
                        Greska(ctx, 400, "Nepoznata vrsta odbijanja: " + vrsta);
                        return;
                    }

                    d = id.HasValue ? _spremiste.Nadji(tvrtka, id.Value) : PoPodacima(tvrtka, z);
                    if (d == null || d.PrimateljOib != tvrtka.Oib) break;
                    d.Promijeni(StanjeDokumenta.Odbijen, vrsta + ": " + (string)(z["RejectionReasonDescription"] ?? z["RejectReason"]));
                    Posluzitelj.Json(ctx, 200, Stavka(d));
                    return;

                default:
                    Greska(ctx, 404, "Nepoznat poziv.");
                    return;
            }

            Greska(ctx, 404, "Dokument nije pronađen.");
        }

        private ERacunDokument PoPodacima(Tvrtka tvrtka, JObject z) =>
            _spremiste.Nadji(tvrtka, (string)z["InternalMark"], (string)z["SenderIdentifierValue"], (string)z["RecipientIdentifierValue"], (string)z["IssueDate"]);

        private static int StatusId(StanjeDokumenta s) =>
            s == StanjeDokumenta.Poslan ? 30 : s == StanjeDokumenta.Dostavljen ? 40 : s == StanjeDokumenta.Odbijen ? 45 : 70;

        private static JObject Stavka(ERacunDokument d) => new JObject
        {
            ["ElectronicId"] = d.Id,
            ["DocumentNr"] = d.Broj,
            ["StatusId"] = StatusId(d.Stanje),
            ["StatusName"] = ERacunSpremiste.Naziv(d.Stanje),
            ["SenderBusinessNumber"] = d.PosiljateljOib,
            ["SenderBusinessName"] = d.PosiljateljNaziv,
            ["Updated"] = d.Promijenjen.ToString("s"),
            ["Delivered"] = d.Dostavljen?.ToString("s"),
            ["Issued"] = d.Izdan,
            ["Imported"] = d.Dostavljen.HasValue
        };

        private static void Greska(HttpListenerContext ctx, int status, string poruka) =>
            Posluzitelj.Json(ctx, status, new JObject { ["Message"] = poruka });
    }
}
