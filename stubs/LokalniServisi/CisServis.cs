// CisServis: a local stand-in of the tax authority's fiscalisation service (CIS), under /cis/. It is not
// that service: it checks each SOAP request's XML signature, answers the eight operations with their
// replies (a new JIR for an invoice), keeps registered working hours in memory, and signs each reply with
// its own certificate (settings "cis": {"certifikat": .p12 path, "lozinka": ...}, else one made with openssl).
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Xml;
using Newtonsoft.Json.Linq;

namespace LokalniServisi
{
    public sealed class CisServis : IServis
    {
        private const string Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        private const string F73 = "http://www.apis-it.hr/fin/2012/types/f73";

        private static readonly string[] Operacije =
        {
            "Racun", "Napojnica", "PromijeniNacPlac", "PromijeniPodatkeRacuna", "PrijaviRadnoVrijeme",
            "ObrisiRadnoVrijeme", "DohvatiRadnoVrijeme", "PrijaviRadnoVrijemeZaPoslovnice"
        };

        private string _putanja, _lozinka;
        private X509Certificate2 _certifikat;

        /// <summary>Registered working hours (Redovno and Iznimke elements) per "OIB/premises".</summary>
        private readonly Dictionary<string, List<XmlElement>> _radnaVremena = new Dictionary<string, List<XmlElement>>();
        private readonly XmlDocument _pohrana = new XmlDocument();

        public string Prefix => "/cis/";

        /// <summary>The certificate the replies are signed with.</summary>
        public X509Certificate2 Certifikat => _certifikat ?? (_certifikat = _putanja != null
            ? new X509Certificate2(_putanja, _lozinka)
            : NapraviCertifikat("/CN=CIS lokalni/O=Lokalni servisi", "cis"));

        public void Postavi(JObject postavke)
        {
            _putanja = (string)postavke.SelectToken("cis.certifikat");
            _lozinka = (string)postavke.SelectToken("cis.lozinka");
        }

        public void Obradi(HttpListenerContext ctx, string put)
        {
            var zahtjev = new XmlDocument { PreserveWhitespace = true };
            try
            {
                zahtjev.LoadXml(Posluzitelj.Tijelo(ctx));
            }
            catch (XmlException ex)
            {
                Fault(ctx, "Neispravan XML: " + ex.Message);
                return;
            }

            var ns = new XmlNamespaceManager(zahtjev.NameTable);
            ns.AddNamespace("s", Soap);
            ns.AddNamespace("f", F73);
            var poruka = zahtjev.SelectSingleNode("/s:Envelope/s:Body/*", ns) as XmlElement;
            string operacija = poruka?.NamespaceURI == F73 && poruka.LocalName.EndsWith("Zahtjev")
                ? poruka.LocalName.Substring(0, poruka.LocalName.Length - 7) : null;
            string idPoruke = poruka?.SelectSingleNode("f:Zaglavlje/f:IdPoruke", ns)?.InnerText;
            if (!Operacije.Contains(operacija) || string.IsNullOrEmpty(idPoruke))
            {
                Fault(ctx, "Nepoznata ili neispravna poruka.");
                return;
            }

            var odgovor = new XmlDocument { PreserveWhitespace = true };
            XmlElement korijen = Element(odgovor, operacija + "Odgovor");
            korijen.SetAttribute("Id", "G" + Guid.NewGuid().ToString("N"));
            XmlElement zaglavlje = Element(korijen, "Zaglavlje");
            Element(zaglavlje, "IdPoruke").InnerText = idPoruke;
            Element(zaglavlje, "DatumVrijeme").InnerText = DateTime.Now.ToString("dd.MM.yyyy'T'HH:mm:ss");

            string greska = !PotpisValjan(zahtjev, poruka) ? "s004|Neispravan digitalni potpis."
                : Odgovori(operacija, poruka, korijen, ns);
            if (greska != null)
            {
                XmlElement g = Element(Element(korijen, "Greske"), "Greska");
                Element(g, "SifraGreske").InnerText = greska.Split('|')[0];
                Element(g, "PorukaGreske").InnerText = greska.Split('|')[1];
            }
            Potpisi(odgovor, korijen);
            Posluzitelj.Odgovori(ctx, greska == null ? 200 : 500, "text/xml", Omotnica(korijen.OuterXml));
        }

        /// <summary>Fills the reply of one operation; returns "code|message" of a refusal, or null.</summary>
        private string Odgovori(string operacija, XmlElement poruka, XmlElement korijen, XmlNamespaceManager ns)
        {
            string oib = poruka.SelectSingleNode("f:Oib|f:PoslovniProstor/f:Oib", ns)?.InnerText;
            switch (operacija)
            {
                case "PrijaviRadnoVrijeme":
                    var prostor = poruka.SelectSingleNode("f:PoslovniProstor", ns);
                    if (prostor == null) return "s006|Poslovni prostor nije naveden.";
                    Prijavi(oib, prostor.SelectSingleNode("f:OznPosPr", ns)?.InnerText, prostor.SelectNodes("f:RadnoVrijeme/*", ns));
                    return null;
                case "PrijaviRadnoVrijemeZaPoslovnice":
                    foreach (XmlNode p in poruka.SelectNodes("f:PoslovniProstori/f:Poslovnica", ns))
                        Prijavi(oib, p.SelectSingleNode("f:OznPosPr", ns)?.InnerText, p.SelectNodes("f:RadnoVrijeme/*", ns));
                    return null;
                case "ObrisiRadnoVrijeme":
                    var datumi = new HashSet<string>(poruka.SelectNodes("f:PoslovniProstor/f:BrisanjeRadnogVremena/*/*", ns)
                        .Cast<XmlNode>().Select(d => d.LocalName + d.InnerText));
                    var lista = Vremena(oib, poruka.SelectSingleNode("f:PoslovniProstor/f:OznPosPr", ns)?.InnerText);
                    return lista.RemoveAll(e => datumi.Contains(Datum(e))) == 0 ? "s201|Radno vrijeme za brisanje nije prijavljeno." : null;
                case "DohvatiRadnoVrijeme":
                    string oznaka = poruka.SelectSingleNode("f:OznPosPr", ns)?.InnerText;
                    var vremena = Vremena(oib, oznaka);
                    if (vremena.Count == 0) return "s202|Radno vrijeme poslovnog prostora nije prijavljeno.";
                    XmlElement pp = Element(korijen, "PoslovniProstor");
                    Element(pp, "Oib").InnerText = oib;
                    Element(pp, "OznPosPr").InnerText = oznaka;
                    XmlElement rv = Element(pp, "RadnoVrijeme");
                    foreach (XmlElement e in vremena) rv.AppendChild(korijen.OwnerDocument.ImportNode(e, true));
                    return null;
                default:
                    XmlNode racun = poruka.SelectSingleNode("f:Racun", ns);
                    if (new[] { "f:Oib", "f:DatVrijeme", "f:BrRac", "f:IznosUkupno", "f:NacinPlac", "f:OibOper", "f:ZastKod" }
                        .Any(n => string.IsNullOrWhiteSpace(racun?.SelectSingleNode(n, ns)?.InnerText)))
                        return "s006|Racun nema sve obvezne podatke.";
                    if (operacija == "Racun" || operacija == "Napojnica")
                        Element(korijen, "Jir").InnerText = Guid.NewGuid().ToString();
                    return null;
            }
        }

        private List<XmlElement> Vremena(string oib, string oznaka)
        {
            string kljuc = oib + "/" + oznaka;
            if (!_radnaVremena.TryGetValue(kljuc, out var lista)) _radnaVremena[kljuc] = lista = new List<XmlElement>();
            return lista;
        }

        /// <summary>A newly registered entry replaces the one of the same kind and date.</summary>
        private void Prijavi(string oib, string oznaka, XmlNodeList unosi)
        {
            var lista = Vremena(oib, oznaka);
            foreach (XmlElement e in unosi)
            {
                var kopija = (XmlElement)_pohrana.ImportNode(e, true);
                lista.RemoveAll(s => Datum(s) == Datum(kopija));
                lista.Add(kopija);
            }
        }

        /// <summary>"DatumOd…" for a regular entry, "Datum…" for an exception, as the delete request names them.</summary>
        private static string Datum(XmlElement e)
        {
            var d = e.ChildNodes.OfType<XmlElement>().FirstOrDefault();
            return d == null ? "" : d.LocalName + d.InnerText;
        }

        /// <summary>The request's one signature must sign the message that holds it and verify with its certificate.</summary>
        private static bool PotpisValjan(XmlDocument dokument, XmlElement poruka)
        {
            var potpisi = poruka.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl);
            if (potpisi.Count != 1 || potpisi[0].ParentNode != poruka) return false;
            try
            {
                var sx = new SignedXml(dokument);
                sx.LoadXml((XmlElement)potpisi[0]);
                var cert = sx.KeyInfo.OfType<KeyInfoX509Data>().SelectMany(d => d.Certificates.Cast<X509Certificate2>()).FirstOrDefault();
                // This accepts any certificate carried in KeyInfo, a self-signed one included, as
                // long as the signature verifies with it. The real CIS accepts only certificates
                // issued for fiscalisation.
                return sx.SignedInfo.References.Count == 1 && ((Reference)sx.SignedInfo.References[0]).Uri == "#" + poruka.GetAttribute("Id")
                    && cert != null && sx.CheckSignature(cert, true);
            }
            catch (CryptographicException)
            {
                return false;
            }
        }

        private void Potpisi(XmlDocument dokument, XmlElement korijen)
        {
            var sx = new SignedXml(dokument) { SigningKey = Certifikat.GetRSAPrivateKey() };
            sx.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl;
            sx.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA1Url;
            var referenca = new Reference("#" + korijen.GetAttribute("Id")) { DigestMethod = SignedXml.XmlDsigSHA1Url };
            referenca.AddTransform(new XmlDsigEnvelopedSignatureTransform());
            referenca.AddTransform(new XmlDsigExcC14NTransform());
            sx.AddReference(referenca);
            sx.KeyInfo = new KeyInfo();
            sx.KeyInfo.AddClause(new KeyInfoX509Data(Certifikat));
            sx.ComputeSignature();
            korijen.AppendChild(dokument.ImportNode(sx.GetXml(), true));
        }

        private static XmlElement Element(XmlNode roditelj, string naziv)
        {
            var dokument = roditelj as XmlDocument ?? roditelj.OwnerDocument;
            return (XmlElement)roditelj.AppendChild(dokument.CreateElement("tns", naziv, F73));
        }

        private static string Omotnica(string tijelo)
        {
            return "<soapenv:Envelope xmlns:soapenv=\"" + Soap + "\"><soapenv:Body>" + tijelo + "</soapenv:Body></soapenv:Envelope>";
        }

        private static void Fault(HttpListenerContext ctx, string poruka)
        {
            Posluzitelj.Odgovori(ctx, 500, "text/xml", Omotnica("<soapenv:Fault><faultcode>soapenv:Client</faultcode><faultstring>"
                + SecurityElement.Escape(poruka) + "</faultstring></soapenv:Fault>"));
        }

        /// <summary>
        /// Makes a self-signed certificate with openssl and loads it. The .p12 is 3DES-encrypted, which
        /// Mono can read; with a folder given it is kept there as "certifikat.p12", else deleted.
        /// </summary>
        public static X509Certificate2 NapraviCertifikat(string subjekt, string lozinka, string mapa = null)
        {
            string radna = mapa ?? Path.Combine(Path.GetTempPath(), "cis_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(radna);
            try
            {
                Openssl(radna, "req -x509 -newkey rsa:2048 -nodes -keyout kljuc.pem -out cert.pem -days 365 -subj \"" + subjekt + "\"");
                Openssl(radna, "pkcs12 -export -inkey kljuc.pem -in cert.pem -out certifikat.p12 -passout pass:" + lozinka
                    + " -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1");
                return new X509Certificate2(Path.Combine(radna, "certifikat.p12"), lozinka);
            }
            finally
            {
                if (mapa == null) Directory.Delete(radna, true);
            }
        }

        private static void Openssl(string mapa, string argumenti)
        {
            var psi = new ProcessStartInfo("openssl", argumenti)
            {
                WorkingDirectory = mapa, UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true
            };
            using (var p = Process.Start(psi))
            {
                string greske = p.StandardError.ReadToEnd();
                p.WaitForExit();
                if (p.ExitCode != 0) throw new InvalidOperationException("openssl: " + greske);
            }
        }
    }
}
