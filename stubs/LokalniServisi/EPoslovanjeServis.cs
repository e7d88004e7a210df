// EPoslovanjeServis: a local stand-in of the ePoslovanje e-invoice service, under /eposlovanje/ (the
// provider's BaseUrl is http://127.0.0.1:<port>/eposlovanje/). It is not that service: it answers the calls
// that EPoslovanjeProvider makes, knows the companies of settings "eposlovanje": {"tvrtke": [...]} (see
// ERacunSpremiste) by the API key in the Authorization header (the key call by username, password and
// OIB), and keeps the documents in memory. Statuses: 1 sent, 4 delivered, 6 rejected, 7 paid. Errors answer
// {"error", "details"}; the ping answers plain text.
using System.Globalization;
using System.Linq;
using System.Net;
using Newtonsoft.Json.Linq;

namespace LokalniServisi
{
    public sealed class EPoslovanjeServis : IServis
    {
        private ERacunSpremiste _spremiste;

        public string Prefix => "/eposlovanje/";

        public void Postavi(JObject postavke)
        {
            _spremiste = new ERacunSpremiste(postavke["eposlovanje"]);
        }

        public void Obradi(HttpListenerContext ctx, string put)
        {
            put = put.TrimEnd('/').ToLowerInvariant();
            // A trailing number is the document id: "api/v2/document/get/5".
            int id = 0;
            int kosa = put.LastIndexOf('/');
            if (int.TryParse(put.Substring(kosa + 1), NumberStyles.None, CultureInfo.InvariantCulture, out id)) put = put.Substring(0, kosa);
            var z = ctx.Request.HttpMethod == "POST" ? JObject.Parse(Posluzitelj.Tijelo(ctx)) : new JObject();

            if (put == "api/v2/ping")
            {
                Posluzitelj.Odgovori(ctx, 200, "text/plain", "pong");
                return;
            }

            Tvrtka tvrtka;
            if (put == "api/v2/account/apikey")
            {
                tvrtka = _spremiste.Prijava((string)z["vatId"], (string)z["username"], (string)z["password"]);
                if (tvrtka == null) Greska(ctx, 401, "Unauthorized", "Neispravno korisničko ime, lozinka ili OIB.");
                else Posluzitelj.Json(ctx, 200, new JObject { ["apiKey"] = tvrtka.ApiKljuc });
                return;
            }

            tvrtka = _spremiste.PoKljucu(ctx.Request.Headers["Authorization"]);
            if (tvrtka == null)
            {
                Greska(ctx, 401, "Unauthorized", "Neispravan API ključ.");
                return;
            }

            ERacunDokument d = id > 0 ? _spremiste.Nadji(tvrtka, id) : null;
            switch (put)
            {
                case "api/v2/document/send":
                    try
                    {
                        d = _spremiste.Primi(tvrtka, (string)z["document"]);
                    }
                    catch (System.FormatException ex)
                    {
                        Greska(ctx, 400, "Dokument nije prihvaćen", ex.Message);
                        return;
                    }

                    Posluzitelj.Json(ctx, 200, new JObject { ["id"] = d.Id, ["insertedOn"] = d.Poslan.ToString("o"), ["message"] = "OK" });
                    return;

                case "api/v2/document/incoming":
                    var od = ERacunSpremiste.Vrijeme(ctx.Request.QueryString["insertedFrom"]);
                    Posluzitelj.Json(ctx, 200, new JArray(_spremiste.Dokumenti
                        .Where(x => x.PrimateljOib == tvrtka.Oib && (od == null || x.Poslan >= od)).Select(Stavka)));
                    return;

                case "api/v2/document/get":
                    if (d == null) break;
                    ERacunSpremiste.Preuzet(tvrtka, d);
                    Posluzitelj.Json(ctx, 200, new JObject { ["document"] = d.Xml });
                    return;

                case "api/v2/document/status":
                    if (d == null) break;
                    Posluzitelj.Json(ctx, 200, Stavka(d));
                    return;

                case "api/v2/document/changestatus":
                    if (d == null || d.PrimateljOib != tvrtka.Oib) break;
                    if ((int?)z["status"] != 6)
                    {
                        Greska(ctx, 400, "Bad request", "Status " + z["status"] + " se ne može postaviti.");
                        return;
                    }

                    if (d.Stanje != StanjeDokumenta.Odbijen) d.Promijeni(StanjeDokumenta.Odbijen, (string)z["note"]);
                    Posluzitelj.Json(ctx, 200, Stavka(d));
                    return;

                case "api/v2/ereporting/paid":
                    d = d ?? PoPodacima(tvrtka, z);
                    if (d == null) break;
                    d.Promijeni(StanjeDokumenta.Placen, string.Format(CultureInfo.InvariantCulture,
                        "{0} {1} (način {2})", (string)z["paymentDate"], (decimal?)z["paidAmount"], (int?)z["paymentType"]));
                    Posluzitelj.Json(ctx, 200, Stavka(d));
                    return;

                case "api/v2/ereporting/rejected":
                    int vrsta = (int?)z["rejectionType"] ?? 0;
                    if (vrsta < 1 || vrsta > 3)
                    {
                        Greska(ctx, 400, "Bad request", "Nepoznata vrsta odbijanja: " + vrsta);
                        return;
                    }

                    d = d ?? PoPodacima(tvrtka, z);
                    if (d == null || d.PrimateljOib != tvrtka.Oib) break;
                    if (d.Stanje != StanjeDokumenta.Odbijen) d.Promijeni(StanjeDokumenta.Odbijen, (string)z["rejectionReason"]);
                    Posluzitelj.Json(ctx, 200, Stavka(d));
                    return;

                default:
                    Greska(ctx, 404, "Not found", "Nepoznat poziv.");
                    return;
            }

            Greska(ctx, 404, "Not found", "Dokument nije pronađen.");
        }

        private ERacunDokument PoPodacima(Tvrtka tvrtka, JObject z) =>
            _spremiste.Nadji(tvrtka, (string)z["documentId"], (string)z["supplierPartyId"], (string)z["customerPartyId"], (string)z["issueDate"]);

        private static int Status(StanjeDokumenta s) =>
            s == StanjeDokumenta.Poslan ? 1 : s == StanjeDokumenta.Dostavljen ? 4 : s == StanjeDokumenta.Odbijen ? 6 : 7;

        private static JObject Stavka(ERacunDokument d) => new JObject
        {
            ["id"] = d.Id,
            ["insertedOn"] = d.Poslan.ToString("o"),
            ["modifiedOn"] = d.Promijenjen.ToString("o"),
            ["documentId"] = d.Broj,
            ["issuedOn"] = d.Izdan,
            ["amount"] = d.Iznos,
            ["currency"] = d.Valuta,
            ["supplierPartyName"] = d.PosiljateljNaziv,
            ["supplierPartyVATId"] = d.PosiljateljOib,
            ["customerPartyName"] = d.PrimateljNaziv,
            ["customerPartyVATId"] = d.PrimateljOib,
            ["status"] = Status(d.Stanje),
            ["statusHistory"] = new JArray(d.Povijest.Select(p => new JObject
            {
                ["status"] = Status(p.Stanje),
                ["statusText"] = ERacunSpremiste.Naziv(p.Stanje),
                ["createdOn"] = p.Vrijeme.ToString("o"),
                ["note"] = p.Napomena
            }))
        };

        private static void Greska(HttpListenerContext ctx, int status, string greska, string opis) =>
            Posluzitelj.Json(ctx, status, new JObject { ["error"] = greska, ["details"] = opis });
    }
}
