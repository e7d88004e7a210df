// ERacunSpremiste: the in-memory document store of the local stand-ins of the two e-invoice services
// (MojERacunServis, EPoslovanjeServis); each service keeps its own. It knows the companies the service
// is set up with (settings "<service>": {"tvrtke": [{"oib", "korisnik", "lozinka", "apiKljuc"}]}),
// keeps each UBL document it is sent under a new id, routes it to the company whose OIB the buyer
// party names, and keeps each document's status history.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using Newtonsoft.Json.Linq;

namespace LokalniServisi
{
    public enum StanjeDokumenta { Poslan, Dostavljen, Odbijen, Placen }

    public sealed class Tvrtka
    {
        public string Oib, Korisnik, Lozinka, ApiKljuc;
    }

    public sealed class PromjenaStanja
    {
        public StanjeDokumenta Stanje;
        public DateTime Vrijeme;
        public string Napomena;
    }

    public sealed class ERacunDokument
    {
        public int Id;
        public string Xml, Broj, Izdan, Valuta, PosiljateljOib, PosiljateljNaziv, PrimateljOib, PrimateljNaziv;
        public decimal? Iznos;
        public DateTime Poslan;
        public DateTime? Dostavljen;
        /// <summary>Newest first.</summary>
        public readonly List<PromjenaStanja> Povijest = new List<PromjenaStanja>();

        public StanjeDokumenta Stanje => Povijest[0].Stanje;
        public DateTime Promijenjen => Povijest[0].Vrijeme;

        public void Promijeni(StanjeDokumenta stanje, string napomena)
        {
            Povijest.Insert(0, new PromjenaStanja { Stanje = stanje, Vrijeme = DateTime.Now, Napomena = napomena });
        }
    }

    public sealed class ERacunSpremiste
    {
        public readonly List<Tvrtka> Tvrtke = new List<Tvrtka>();
        public readonly List<ERacunDokument> Dokumenti = new List<ERacunDokument>();

        public ERacunSpremiste(JToken postavke)
        {
            foreach (var t in postavke?["tvrtke"] ?? new JArray())
                Tvrtke.Add(new Tvrtka { Oib = (string)t["oib"], Korisnik = (string)t["korisnik"], Lozinka = (string)t["lozinka"], ApiKljuc = (string)t["apiKljuc"] });
        }

        public Tvrtka Prijava(string oib, string korisnik, string lozinka) =>
            Tvrtke.FirstOrDefault(t => t.Oib == oib && t.Korisnik == korisnik && t.Lozinka == lozinka && !string.IsNullOrEmpty(korisnik));

        public Tvrtka PoKljucu(string kljuc) =>
            string.IsNullOrEmpty(kljuc) ? null : Tvrtke.FirstOrDefault(t => t.ApiKljuc == kljuc);

        /// <summary>Keeps a sent UBL document under a new id; FormatException tells why it can't be taken.</summary>
        public ERacunDokument Primi(Tvrtka posiljatelj, string xml)
        {
            XElement root;
            try
            {
                root = XDocument.Parse(xml ?? "").Root;
            }
            catch (XmlException ex)
            {
                throw new FormatException("XML nije ispravan: " + ex.Message);
            }

            string broj = Dijete(root, "ID");
            if (string.IsNullOrWhiteSpace(broj)) throw new FormatException("Nedostaje broj računa (cbc:ID).");
            var kupac = root.Elements().FirstOrDefault(e => e.Name.LocalName == "AccountingCustomerParty");
            string primatelj = Oib(kupac);
            if (primatelj.Length == 0) throw new FormatException("Nedostaje OIB kupca (cac:AccountingCustomerParty).");
            if (!Tvrtke.Any(t => t.Oib == primatelj)) throw new FormatException("Kupac " + primatelj + " nije korisnik servisa.");

            var ukupno = root.Descendants().FirstOrDefault(e => e.Name.LocalName == "PayableAmount" && e.Parent.Name.LocalName == "LegalMonetaryTotal");
            decimal iznos;
            var dokument = new ERacunDokument
            {
                Id = Dokumenti.Count + 1,
                Xml = xml,
                Broj = broj,
                Izdan = Dijete(root, "IssueDate"),
                Valuta = (string)ukupno?.Attribute("currencyID") ?? Dijete(root, "DocumentCurrencyCode"),
                Iznos = ukupno != null && decimal.TryParse(ukupno.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out iznos) ? iznos : (decimal?)null,
                PosiljateljOib = posiljatelj.Oib,
                PosiljateljNaziv = Naziv(root.Elements().FirstOrDefault(e => e.Name.LocalName == "AccountingSupplierParty")),
                PrimateljOib = primatelj,
                PrimateljNaziv = Naziv(kupac),
                Poslan = DateTime.Now
            };
            dokument.Promijeni(StanjeDokumenta.Poslan, null);
            Dokumenti.Add(dokument);
            return dokument;
        }

        /// <summary>The document with this id if the company is one of its two parties.</summary>
        public ERacunDokument Nadji(Tvrtka tvrtka, int id) =>
            Dokumenti.FirstOrDefault(d => d.Id == id && (d.PosiljateljOib == tvrtka.Oib || d.PrimateljOib == tvrtka.Oib));

        /// <summary>The document named by its number, issuer and buyer (and issue date when given), if the company is a party.</summary>
        public ERacunDokument Nadji(Tvrtka tvrtka, string broj, string posiljatelj, string primatelj, string izdan) =>
            Dokumenti.FirstOrDefault(d => d.Broj == broj && d.PosiljateljOib == Znamenke(posiljatelj) && d.PrimateljOib == Znamenke(primatelj)
                && (izdan == null || d.Izdan == izdan) && (d.PosiljateljOib == tvrtka.Oib || d.PrimateljOib == tvrtka.Oib));

        /// <summary>The buyer has fetched the document: a sent one becomes delivered.</summary>
        public static void Preuzet(Tvrtka tvrtka, ERacunDokument d)
        {
            if (d.PrimateljOib != tvrtka.Oib || d.Dostavljen.HasValue) return;
            d.Dostavljen = DateTime.Now;
            if (d.Stanje == StanjeDokumenta.Poslan) d.Promijeni(StanjeDokumenta.Dostavljen, null);
        }

        public static string Naziv(StanjeDokumenta s) =>
            s == StanjeDokumenta.Poslan ? "Poslan" : s == StanjeDokumenta.Dostavljen ? "Dostavljen" : s == StanjeDokumenta.Odbijen ? "Odbijen" : "Plaćen";

        /// <summary>Reads a time a caller sends; without an offset it is local time.</summary>
        public static DateTime? Vrijeme(string tekst) =>
            string.IsNullOrWhiteSpace(tekst) ? (DateTime?)null : DateTime.Parse(tekst, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal);

        private static string Dijete(XElement e, string ime) =>
            e.Elements().FirstOrDefault(x => x.Name.LocalName == ime)?.Value.Trim();

        /// <summary>A party's OIB: its EndpointID, else its first CompanyID, digits only ("HR" dropped).</summary>
        private static string Oib(XElement stranka) =>
            stranka?.Descendants().Where(e => e.Name.LocalName == "EndpointID" || e.Name.LocalName == "CompanyID")
                .Select(e => Znamenke(e.Value)).FirstOrDefault(o => o.Length > 0) ?? "";

        private static string Naziv(XElement stranka) =>
            stranka?.Descendants().FirstOrDefault(e => e.Name.LocalName == "RegistrationName"
                || (e.Name.LocalName == "Name" && e.Parent.Name.LocalName == "PartyName"))?.Value.Trim() ?? "";

        private static string Znamenke(string s) => new string((s ?? "").Where(char.IsDigit).ToArray());
    }
}
