/*
 * Builds each kind of fiscal request as XML through XmlPoruke, signs it with the caller's
 * certificate, wraps it in a SOAP envelope and posts it to CisUrl. Each synchronous method blocks
 * on the same async pipeline, so both paths share validation, file logging and error handling. The
 * request and the response can be saved as files when the NazivMape folders are set. A non-success
 * HTTP status returns null and leaves the parsed body in OdgovorGreska; on success the response
 * signature is checked when ProvjeriPotpisOdgovora is on. OdgovorGreska and OdgovorGreskaStatus
 * are instance state that every send resets, so they only describe the latest call on that
 * instance.
 */
using Fiskalizacija.PopratneFunkcije;
using Fiskalizacija.Schema;
using Fiskalizacija.Soap;
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;

namespace Fiskalizacija
{
    /// <summary>
    /// Klasa, koja obavlja komunikaciju sa CIS serverom
    /// </summary>
    public sealed class CentralniInformacijskiSustav
    {
        public const string TestUrl = "https://cistest.apis-it.hr:8449/FiskalizacijaServiceTest";

        public const string ProdukcijaUrl = "https://cis.porezna-uprava.hr:8449/FiskalizacijaService";


        public string NazivMapeZahtjev { get; set; } // predstavlja mjesto gdje ce se snimati xml, zahtjev koji se saljemo na server

        public string NazivMapeOdgovor { get; set; } // predstavlja mjesto gdje ce se snimati odgovor od servera

        public bool NazivAutoGeneriranje { get; set; } // govori nam ukoliko je potrebno da se automatski generira nazivi za new snimanje xml u Zahtjevi i novi file u odgovori


        /// <summary>
        /// Parsed response body of the latest call that got a non-success HTTP status; it is null
        /// after any other call that reached the reset in PosaljiAsync.
        /// </summary>
        public XmlDocument OdgovorGreska { get; private set; }

        /// <summary>
        /// Set to ProtocolError together with OdgovorGreska, otherwise null after each send that
        /// passes the argument checks.
        /// </summary>
        public WebExceptionStatus? OdgovorGreskaStatus { get; private set; }

        /// <summary>
        /// Timeout, sa defaultnom vrijednosti od 10s (10000 ms)
        /// </summary>
        public int TimeOut { get; set; }


        /// <summary>
        /// CIS Url od ministarstva financija, samo koristiti kada je potrebno promijeniti Url-a
        /// </summary>
        public string CisUrl { get; set; }

        /// <summary>
        /// Određuje je li odgovor CIS-a trebat sadržavati valjan XML potpis.
        /// </summary>
        public bool ProvjeriPotpisOdgovora { get; set; }

        /// <summary>
        /// Defaults target the test endpoint with a 10000 ms timeout and the response signature
        /// check on; production use needs CisUrl set to ProdukcijaUrl.
        /// </summary>
        public CentralniInformacijskiSustav()
        {
            CisUrl = TestUrl;
            TimeOut = 10000;
            ProvjeriPotpisOdgovora = true;
        }

        /// <summary>
        /// Each public send method pairs one XmlPoruke builder with Posalji or PosaljiAsync and
        /// returns the CIS response, or null when the HTTP status was not a success.
        /// </summary>
        public XmlDocument PosaljiRacun(RacunType racun, X509Certificate2 certifikat)
        {
            return Posalji(KreirajXmlRacuna(racun), certifikat);
        }

        public Task<XmlDocument> PosaljiRacunAsync(RacunType racun, X509Certificate2 certifikat, CancellationToken cancellationToken = default)
        {
            return PosaljiAsync(KreirajXmlRacuna(racun), certifikat, cancellationToken);
        }

        public XmlDocument PosaljiNapojnicu(RacunNapojnicaType racun, X509Certificate2 certifikat)
        {
            return Posalji(KreirajXmlNapojnice(racun), certifikat);
        }

        public Task<XmlDocument> PosaljiNapojnicuAsync(RacunNapojnicaType racun, X509Certificate2 certifikat, CancellationToken cancellationToken = default)
        {
            return PosaljiAsync(KreirajXmlNapojnice(racun), certifikat, cancellationToken);
        }

        public XmlDocument PromijeniNacinPlacanja(RacunPromjenaNacinaPlacanjaType racun, X509Certificate2 certifikat)
        {
            return Posalji(KreirajXmlPromjeneNacinaPlacanja(racun), certifikat);
        }

        public XmlDocument PromijeniPodatkeRacuna(RacunPromjenaPodatakaType racun, X509Certificate2 certifikat)
        {
            return Posalji(KreirajXmlPromjenePodatakaRacuna(racun), certifikat);
        }

        public Task<XmlDocument> PromijeniPodatkeRacunaAsync(RacunPromjenaPodatakaType racun, X509Certificate2 certifikat, CancellationToken cancellationToken = default)
        {
            return PosaljiAsync(KreirajXmlPromjenePodatakaRacuna(racun), certifikat, cancellationToken);
        }

        public XmlDocument PrijaviRadnoVrijeme(PoslovniProstorRadnoVrijemeType prostor, X509Certificate2 certifikat)
        {
            return Posalji(KreirajXmlPrijaveRadnogVremena(prostor), certifikat);
        }

        public XmlDocument ObrisiRadnoVrijeme(PoslovniProstorBrisanjeRadnogVremenaType prostor, X509Certificate2 certifikat)
        {
            return Posalji(KreirajXmlBrisanjaRadnogVremena(prostor), certifikat);
        }

        public XmlDocument DohvatiRadnoVrijeme(DohvatRadnogVremenaType zahtjev, X509Certificate2 certifikat)
        {
            return Posalji(KreirajXmlDohvataRadnogVremena(zahtjev), certifikat);
        }

        public XmlDocument PrijaviRadnoVrijemeZaPoslovnice(RadnoVrijemeZaPoslovniceType zahtjev, X509Certificate2 certifikat)
        {
            return Posalji(KreirajXmlPrijaveRadnogVremenaZaPoslovnice(zahtjev), certifikat);
        }

        public Task<XmlDocument> PrijaviRadnoVrijemeAsync(PoslovniProstorRadnoVrijemeType prostor, X509Certificate2 certifikat, CancellationToken cancellationToken = default)
        {
            return PosaljiAsync(KreirajXmlPrijaveRadnogVremena(prostor), certifikat, cancellationToken);
        }

        public Task<XmlDocument> ObrisiRadnoVrijemeAsync(PoslovniProstorBrisanjeRadnogVremenaType prostor, X509Certificate2 certifikat, CancellationToken cancellationToken = default)
        {
            return PosaljiAsync(KreirajXmlBrisanjaRadnogVremena(prostor), certifikat, cancellationToken);
        }

        public Task<XmlDocument> DohvatiRadnoVrijemeAsync(DohvatRadnogVremenaType zahtjev, X509Certificate2 certifikat, CancellationToken cancellationToken = default)
        {
            return PosaljiAsync(KreirajXmlDohvataRadnogVremena(zahtjev), certifikat, cancellationToken);
        }

        public Task<XmlDocument> PrijaviRadnoVrijemeZaPoslovniceAsync(RadnoVrijemeZaPoslovniceType zahtjev, X509Certificate2 certifikat, CancellationToken cancellationToken = default)
        {
            return PosaljiAsync(KreirajXmlPrijaveRadnogVremenaZaPoslovnice(zahtjev), certifikat, cancellationToken);
        }

        /// <summary>
        /// The KreirajXml methods only build the unsigned request body; the signature and the SOAP
        /// envelope are added later in PosaljiAsync, so their output can be inspected before
        /// sending.
        /// </summary>
        public XmlDocument KreirajXmlRacuna(RacunType racun)
        {
            return XmlPoruke.Racun(racun);
        }

        public XmlDocument KreirajXmlNapojnice(RacunNapojnicaType racun)
        {
            return XmlPoruke.Napojnica(racun);
        }

        public XmlDocument KreirajXmlPromjeneNacinaPlacanja(RacunPromjenaNacinaPlacanjaType racun)
        {
            return XmlPoruke.PromijeniNacinPlacanja(racun);
        }

        public XmlDocument KreirajXmlPromjenePodatakaRacuna(RacunPromjenaPodatakaType racun)
        {
            return XmlPoruke.PromijeniPodatkeRacuna(racun);
        }

        public XmlDocument KreirajXmlPrijaveRadnogVremena(PoslovniProstorRadnoVrijemeType prostor)
        {
            return XmlPoruke.PrijaviRadnoVrijeme(prostor);
        }

        public XmlDocument KreirajXmlBrisanjaRadnogVremena(PoslovniProstorBrisanjeRadnogVremenaType prostor)
        {
            return XmlPoruke.ObrisiRadnoVrijeme(prostor);
        }

        public XmlDocument KreirajXmlDohvataRadnogVremena(DohvatRadnogVremenaType zahtjev)
        {
            return XmlPoruke.DohvatiRadnoVrijeme(zahtjev);
        }

        public XmlDocument KreirajXmlPrijaveRadnogVremenaZaPoslovnice(RadnoVrijemeZaPoslovniceType zahtjev)
        {
            return XmlPoruke.PrijaviRadnoVrijemeZaPoslovnice(zahtjev);
        }

        /// <summary>
        /// Blocks on the async path with no cancellation, so a synchronous caller waits for the
        /// whole exchange or the timeout.
        /// </summary>
        private XmlDocument Posalji(XmlDocument zahtjev, X509Certificate2 certifikat)
        {
            return PosaljiAsync(zahtjev, certifikat, CancellationToken.None).GetAwaiter().GetResult();
        }

        private async Task<XmlDocument> PosaljiAsync(
            XmlDocument zahtjev,
            X509Certificate2 certifikat,
            CancellationToken cancellationToken)
        {
            // These checks run before the error state is reset, so a missing certificate or a
            // blank URL leaves OdgovorGreska from the previous call in place.
            if (certifikat == null) throw new ArgumentNullException(nameof(certifikat));
            if (string.IsNullOrWhiteSpace(CisUrl)) throw new InvalidOperationException("CisUrl nije postavljen.");

            OdgovorGreska = null;
            OdgovorGreskaStatus = null;

            // The body is signed before it is wrapped, so the envelope built next carries the
            // signed request; reversing the order would leave the envelope without the signature.
            Potpisivanje.PotpisiXmlDokument(zahtjev, certifikat);
            XmlDocument soap = XmlPoruke.DodajSoapEnvelope(zahtjev);
            // Saved before sending, so the file holds exactly the envelope that is posted, even if
            // the request then fails.
            Snimi(NazivMapeZahtjev, soap);

            // This is a process-wide setting on ServicePointManager, not scoped to the client
            // created below.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

            // A fresh handler and client are created per call and disposed once the response has
            // been read.
            using (var handler = new HttpClientHandler())
            using (var client = new HttpClient(handler))
            {
                // A positive TimeOut is in milliseconds, e.g. the default 10000 gives 10 s; zero
                // or a negative value falls back to 100 s.
                client.Timeout = TimeOut > 0
                    ? TimeSpan.FromMilliseconds(TimeOut)
                    : TimeSpan.FromSeconds(100);

                using (var content = new StringContent(soap.OuterXml, Encoding.UTF8, "text/xml"))
                using (HttpResponseMessage response = await client.PostAsync(CisUrl, content, cancellationToken).ConfigureAwait(false))
                {
                    // The body is read and parsed before the status check, so SOAP faults returned
                    // with an error status are kept; an empty body throws InvalidDataException and
                    // malformed XML throws from LoadXml.
                    XmlDocument odgovor = UcitajXmlOdgovor(await response.Content.ReadAsStringAsync().ConfigureAwait(false));
                    Snimi(NazivMapeOdgovor, odgovor);

                    // Non-success statuses do not throw: callers must treat null as failure and
                    // read OdgovorGreska for the fault.
                    if (!response.IsSuccessStatusCode)
                    {
                        OdgovorGreska = odgovor;
                        OdgovorGreskaStatus = WebExceptionStatus.ProtocolError;
                        return null;
                    }

                    // Only successful responses are verified; an invalid signature throws instead
                    // of returning the document.
                    if (ProvjeriPotpisOdgovora && !Potpisivanje.ProvjeriPotpis(odgovor))
                    {
                        throw new CryptographicException("Digitalni potpis odgovora CIS-a nije valjan.");
                    }

                    return odgovor;
                }
            }
        }

        private static XmlDocument UcitajXmlOdgovor(string xml)
        {
            if (string.IsNullOrWhiteSpace(xml))
            {
                throw new InvalidDataException("CIS je vratio prazan odgovor.");
            }

            // Whitespace is preserved because reformatting the loaded XML would change the signed
            // content and make the signature check fail.
            var dokument = new XmlDocument { PreserveWhitespace = true };
            dokument.LoadXml(xml);
            return dokument;
        }

        /// <summary>
        /// Does nothing when the folder is blank or the document is null; otherwise it creates the
        /// folder if needed and names the file after the detected document type.
        /// </summary>
        private void Snimi(string mapa, XmlDocument dokument)
        {
            if (string.IsNullOrWhiteSpace(mapa) || dokument == null)
            {
                return;
            }

            Directory.CreateDirectory(mapa);
            TipDokumentaEnum tip = XmlDokumenti.OdrediTipDokumenta(dokument);
            // With auto naming the name gets an underscore and a 32-digit hex GUID; without it
            // every save of the same document type overwrites one file, e.g. <tip>.xml.
            string dodatak = NazivAutoGeneriranje ? "_" + Guid.NewGuid().ToString("N") : string.Empty;
            string putanja = Path.Combine(mapa, tip + dodatak + ".xml");
            dokument.Save(putanja);
        }
    }
}
