/*
 * Checks the CentralniInformacijskiSustav client against the /cis/ service of a LokalniServisi
 * Posluzitelj. CisOkolina is an xUnit class fixture, made once for all CisTests. It creates a
 * client certificate with CisServis.NapraviCertifikat in a temp folder, starts the server on a
 * free port, and on Dispose stops the server and deletes the folder. Server state therefore lasts
 * across tests, so each test that registers working hours uses its own premises label (RV1, PA,
 * PB), and tests that check saved files use their own subfolder. Tests send signed requests, read
 * answers through Tekst's XPath and check error handling, signature checking, document typing and
 * certificate loading.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using System.Xml;
using Fiskalizacija.PopratneFunkcije;
using Fiskalizacija.Schema;
using LokalniServisi;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Fiskalizacija.Tests
{
    /// <summary>The CIS stand-in on a free port and a client certificate made with openssl.</summary>
    public sealed class CisOkolina : IDisposable
    {
        /// <summary>
        /// This OIB goes into the certificate subject as organizationIdentifier "VATHR-" plus the
        /// OIB. Certifikat_IzDatoteke_IOib expects GetOwnerOib to read it back from there.
        /// </summary>
        public const string Oib = "12345678903";
        /// <summary>
        /// The password of the certificate file. Certifikat_IzDatoteke_IOib reopens the file with
        /// it and with a wrong one.
        /// </summary>
        public const string Lozinka = "tajna";
        /// <summary>
        /// Guid format "N" gives 32 hex digits, so each fixture gets a folder of its own.
        /// </summary>
        public readonly string Mapa = Path.Combine(Path.GetTempPath(), "fisk_" + Guid.NewGuid().ToString("N"));
        public readonly X509Certificate2 Certifikat;
        public readonly Posluzitelj Posluzitelj;

        public CisOkolina()
        {
            // Certifikat_IzDatoteke_IOib relies on this call leaving "certifikat.p12" in Mapa.
            Certifikat = CisServis.NapraviCertifikat("/C=HR/O=Test d.o.o./organizationIdentifier=VATHR-" + Oib + "/CN=FISKAL 1", Lozinka, Mapa);
            var slusac = new TcpListener(IPAddress.Loopback, 0);
            slusac.Start();
            int port = ((IPEndPoint)slusac.LocalEndpoint).Port;
            slusac.Stop();
            // Free port found as in the connector tests. The settings are empty because the CIS
            // service is given no companies here.
            Posluzitelj = new Posluzitelj(port, new JObject());
        }

        /// <summary>
        /// Without mapa both folder names stay null. With mapa, requests and responses are saved
        /// under its "zahtjevi" and "odgovori" subfolders.
        /// </summary>
        public CentralniInformacijskiSustav Klijent(string mapa = null) => new CentralniInformacijskiSustav
        {
            CisUrl = "http://127.0.0.1:" + Posluzitelj.Port + "/cis/",
            NazivMapeZahtjev = mapa == null ? null : Path.Combine(mapa, "zahtjevi"),
            NazivMapeOdgovor = mapa == null ? null : Path.Combine(mapa, "odgovori")
        };

        /// <summary>
        /// The server stops before the folder goes. The recursive delete also removes every
        /// per-test subfolder and the certificate file.
        /// </summary>
        public void Dispose()
        {
            Posluzitelj.Dispose();
            Directory.Delete(Mapa, true);
        }
    }

    public class CisTests : IClassFixture<CisOkolina>
    {
        private readonly CisOkolina o;

        public CisTests(CisOkolina okolina) => o = okolina;

        /// <summary>
        /// Joins the InnerText of every node matching the XPath with "|". A result of "" therefore
        /// means no node matched or all were empty, and tests use it that way to assert that no
        /// Greske appear. Two matches with texts A and B give "A|B".
        /// </summary>
        private static string Tekst(XmlDocument d, string put)
        {
            var ns = new XmlNamespaceManager(d.NameTable);
            ns.AddNamespace("s", "http://schemas.xmlsoap.org/soap/envelope/");
            ns.AddNamespace("f", "http://www.apis-it.hr/fin/2012/types/f73");
            return string.Join("|", d.SelectNodes(put, ns).Cast<XmlNode>().Select(n => n.InnerText));
        }

        /// <summary>
        /// Fills the fields common to every RacunType subtype and returns the same object, so
        /// callers can set subtype fields afterwards. The numbers agree with each other: 25% of a
        /// base of 100.00 is 25.00 tax, and the total is 125.00. DatVrijeme is the current time.
        /// </summary>
        private static T Racun<T>(T r, string posPr = "PP1") where T : RacunType
        {
            r.Oib = CisOkolina.Oib;
            r.USustPdv = true;
            r.DatVrijeme = Razno.DohvatiFormatiranoTrenutnoDatumVrijeme();
            r.OznSlijed = OznakaSlijednostiType.P;
            r.BrRac = new BrojRacunaType { BrOznRac = "1", OznPosPr = posPr, OznNapUr = "1" };
            r.Pdv = new List<PorezType> { new PorezType { Stopa = "25.00", Osnovica = "100.00", Iznos = "25.00" } };
            r.IznosUkupno = "125.00";
            r.NacinPlac = NacinPlacanjaType.G;
            r.OibOper = CisOkolina.Oib;
            r.ZastKod = "e4d909c290d0fb1ca068ffaddf22cbd0";
            return r;
        }

        /// <summary>
        /// One regular schedule starting on od, with one day interval from 08:00 to 16:00.
        /// </summary>
        private static RedovnoRadnoVrijemeType Redovno(DateTime od) => new RedovnoRadnoVrijemeType
        {
            DatumOd = od,
            Jednokratno = new List<JednokratnoRadnoVrijemeType> { new JednokratnoRadnoVrijemeType { DanUTjednu = 1, RadnoVrijemeOd = "08:00", RadnoVrijemeDo = "16:00" } }
        };

        /// <summary>
        /// Returns null when the service answers with an error, as
        /// OdgovorSGreskom_VracaNull_IOdgovorGreska shows for an unknown label.
        /// </summary>
        private XmlDocument Dohvati(CentralniInformacijskiSustav cis, string posPr) => cis.DohvatiRadnoVrijeme(new DohvatRadnogVremenaType
        {
            Oib = CisOkolina.Oib, OznPosPr = posPr, VrstaRadnogVremena = VrstaRadnogVremenaType.Fiskalizacija, OibOper = CisOkolina.Oib
        }, o.Certifikat);

        [Fact]
        public void Racun_VracaJir_ISnimaZahtjevIOdgovor()
        {
            // A fresh subfolder, because the fixture is shared and the file count at the end must
            // see only this test's files.
            string mapa = Path.Combine(o.Mapa, Guid.NewGuid().ToString("N"));
            var cis = o.Klijent(mapa);
            XmlDocument odgovor = cis.PosaljiRacun(Racun(new RacunType()), o.Certifikat);

            // The JIR has to parse as a GUID, and no Greske element may appear.
            Assert.True(Guid.TryParse(Tekst(odgovor, "//f:RacunOdgovor/f:Jir"), out _));
            Assert.Equal("", Tekst(odgovor, "//f:Greske"));
            var zahtjev = new XmlDocument();
            zahtjev.Load(Path.Combine(mapa, "zahtjevi", "RacunZahtjev.xml"));
            // The response repeats the request's IdPoruke. The saved request holds exactly one
            // Signature, so it is written after signing.
            Assert.Equal(Tekst(zahtjev, "//f:IdPoruke"), Tekst(odgovor, "//f:IdPoruke"));
            Assert.Equal(1, zahtjev.GetElementsByTagName("Signature", "http://www.w3.org/2000/09/xmldsig#").Count);
            Assert.True(File.Exists(Path.Combine(mapa, "odgovori", "RacunOdgovor.xml")));

            // With name autogeneration on, the second response is saved under a new name beside
            // the first, giving two files. Only the generated name has an underscore, so "*_*"
            // picks it alone.
            cis.NazivAutoGeneriranje = true;
            cis.PosaljiRacun(Racun(new RacunType()), o.Certifikat);
            Assert.Equal(2, Directory.GetFiles(Path.Combine(mapa, "odgovori")).Length);
            Assert.Matches("^RacunOdgovor_[0-9a-f]{32}\\.xml$", Directory.GetFiles(Path.Combine(mapa, "odgovori"), "*_*").Select(Path.GetFileName).Single());
        }

        [Fact]
        public async Task Napojnica_VracaJir()
        {
            // Racun fills the base fields, and the tip amount and its payment method are added on
            // top.
            var racun = Racun(new RacunNapojnicaType());
            racun.Napojnica = new NapojnicaType { IznosNapojnice = "5.00", NacinPlacanjaNapojnice = NacinPlacanjaType.K };
            XmlDocument odgovor = await o.Klijent().PosaljiNapojnicuAsync(racun, o.Certifikat);
            Assert.True(Guid.TryParse(Tekst(odgovor, "//f:NapojnicaOdgovor/f:Jir"), out _));
        }

        [Fact]
        public async Task PromjeneRacuna_Prihvacene()
        {
            var cis = o.Klijent();
            var nacin = Racun(new RacunPromjenaNacinaPlacanjaType());
            nacin.PromijenjeniNacinPlac = NacinPlacanjaType.K;
            // The synchronous call changes the payment method. The async call below sends a data
            // change with a new payment method and recipient OIB.
            XmlDocument odgovor = cis.PromijeniNacinPlacanja(nacin, o.Certifikat);
            Assert.Equal(1, odgovor.GetElementsByTagName("PromijeniNacPlacOdgovor", "http://www.apis-it.hr/fin/2012/types/f73").Count);
            Assert.Equal("", Tekst(odgovor, "//f:Greske"));

            var podaci = Racun(new RacunPromjenaPodatakaType());
            podaci.PromijenjeniNacinPlac = NacinPlacanjaType.K;
            podaci.PromijenjeniOibPrimateljaRacuna = CisOkolina.Oib;
            odgovor = await cis.PromijeniPodatkeRacunaAsync(podaci, o.Certifikat);
            Assert.NotEqual("", Tekst(odgovor, "//f:PromijeniPodatkeRacunaOdgovor/f:Zaglavlje/f:IdPoruke"));
            Assert.Equal("", Tekst(odgovor, "//f:Greske"));
        }

        [Fact]
        public async Task RadnoVrijeme_Prijava_Dohvat_Brisanje()
        {
            var cis = o.Klijent();
            // The label RV1 is used only by this test, so the shared server's earlier
            // registrations do not affect the fetches below.
            var prostor = new PoslovniProstorRadnoVrijemeType
            {
                Oib = CisOkolina.Oib, OznPosPr = "RV1", OibOper = CisOkolina.Oib,
                RadnoVrijeme = new RadnoVrijemeType
                {
                    Redovno = new List<RedovnoRadnoVrijemeType> { Redovno(new DateTime(2025, 3, 1)) },
                    Iznimke = new List<IznimkaRadnogVremenaType> { new IznimkaRadnogVremenaType { Datum = new DateTime(2025, 12, 24), Jednokratno = new VremenskiIntervalType { RadnoVrijemeOd = "08:00", RadnoVrijemeDo = "12:00" } } }
                }
            };
            Assert.NotNull(cis.PrijaviRadnoVrijeme(prostor, o.Certifikat));

            XmlDocument dohvat = Dohvati(cis, "RV1");
            // Dates come back as dd.MM.yyyy: the regular schedule from 1 March 2025 and the
            // exception on 24 December 2025.
            Assert.Equal("01.03.2025", Tekst(dohvat, "//f:RadnoVrijeme/f:Redovno/f:DatumOd"));
            Assert.Equal("24.12.2025", Tekst(dohvat, "//f:RadnoVrijeme/f:Iznimke/f:Datum"));

            // Deletes only the exception for 24 December, so the regular schedule must remain
            // while Iznimke comes back empty.
            Assert.NotNull(await cis.ObrisiRadnoVrijemeAsync(new PoslovniProstorBrisanjeRadnogVremenaType
            {
                Oib = CisOkolina.Oib, OznPosPr = "RV1", OibOper = CisOkolina.Oib,
                BrisanjeRadnogVremena = new BrisanjeRadnogVremenaType { IznimkeDatum = new List<DateTime> { new DateTime(2025, 12, 24) } }
            }, o.Certifikat));
            dohvat = Dohvati(cis, "RV1");
            Assert.Equal("01.03.2025", Tekst(dohvat, "//f:RadnoVrijeme/f:Redovno/f:DatumOd"));
            Assert.Equal("", Tekst(dohvat, "//f:RadnoVrijeme/f:Iznimke"));
        }

        [Fact]
        public async Task RadnoVrijemeZaPoslovnice_DohvatSvake()
        {
            var cis = o.Klijent();
            // One call registers two premises: PA with only a regular schedule and PB with only an
            // exception date. Each is then fetched on its own.
            Assert.NotNull(await cis.PrijaviRadnoVrijemeZaPoslovniceAsync(new RadnoVrijemeZaPoslovniceType
            {
                Oib = CisOkolina.Oib, OibOper = CisOkolina.Oib,
                PoslovniProstori = new List<PoslovnicaRadnoVrijemeType>
                {
                    new PoslovnicaRadnoVrijemeType { OznPosPr = "PA", Redovno = Redovno(new DateTime(2025, 1, 2)) },
                    new PoslovnicaRadnoVrijemeType { OznPosPr = "PB", Iznimka = new IznimkaRadnogVremenaType { Datum = new DateTime(2025, 5, 1) } }
                }
            }, o.Certifikat));
            Assert.Equal("02.01.2025", Tekst(Dohvati(cis, "PA"), "//f:Redovno/f:DatumOd"));
            Assert.Equal("01.05.2025", Tekst(Dohvati(cis, "PB"), "//f:Iznimke/f:Datum"));
        }

        [Fact]
        public void OdgovorSGreskom_VracaNull_IOdgovorGreska()
        {
            string mapa = Path.Combine(o.Mapa, Guid.NewGuid().ToString("N"));
            var cis = o.Klijent(mapa);
            // "NEMA" is never registered, so the fetch fails. The method returns null, the status
            // is ProtocolError, and the error response is both kept in OdgovorGreska and saved to
            // the odgovori folder.
            Assert.Null(Dohvati(cis, "NEMA"));
            Assert.Equal(WebExceptionStatus.ProtocolError, cis.OdgovorGreskaStatus);
            Assert.NotEqual("", Tekst(cis.OdgovorGreska, "//f:DohvatiRadnoVrijemeOdgovor/f:Greske/f:Greska/f:SifraGreske"));
            Assert.True(File.Exists(Path.Combine(mapa, "odgovori", "DohvatiRadnoVrijemeOdgovor.xml")));

            // A later successful call clears OdgovorGreska and OdgovorGreskaStatus, so they
            // describe only the last call.
            Assert.NotNull(cis.PosaljiRacun(Racun(new RacunType()), o.Certifikat));
            Assert.Null(cis.OdgovorGreska);
            Assert.Null(cis.OdgovorGreskaStatus);
        }

        [Fact]
        public void Kreiraj_GradiNepotpisanuPoruku()
        {
            // Builds the message without sending or signing it. The header time has the form
            // dd.MM.yyyyTHH:mm:ss, and no Signature element may be present.
            XmlDocument xml = o.Klijent().KreirajXmlPrijaveRadnogVremena(new PoslovniProstorRadnoVrijemeType
            {
                Oib = CisOkolina.Oib, OznPosPr = "PP1", OibOper = CisOkolina.Oib,
                RadnoVrijeme = new RadnoVrijemeType { Redovno = new List<RedovnoRadnoVrijemeType> { Redovno(new DateTime(2025, 7, 9)) } }
            });
            Assert.Equal(TipDokumentaEnum.PrijaviRadnoVrijemeZahtjev, XmlDokumenti.OdrediTipDokumenta(xml));
            Assert.Matches(@"^\d{2}\.\d{2}\.\d{4}T\d{2}:\d{2}:\d{2}$", Tekst(xml, "//f:Zaglavlje/f:DatumVrijeme"));
            Assert.Equal("09.07.2025", Tekst(xml, "//f:DatumOd"));
            Assert.Equal(0, xml.GetElementsByTagName("Signature", "http://www.w3.org/2000/09/xmldsig#").Count);
        }

        [Fact]
        public void ProvjeriPotpis_OdbijaIzmijenjenINepotpisanOdgovor()
        {
            var cis = o.Klijent();
            // The client's own response check is turned off. The test then calls
            // Potpisivanje.ProvjeriPotpis itself three times: on the untouched response, after the
            // Jir text is changed, and after the Signature is removed.
            cis.ProvjeriPotpisOdgovora = false;
            XmlDocument odgovor = cis.PosaljiRacun(Racun(new RacunType()), o.Certifikat);
            Assert.True(Potpisivanje.ProvjeriPotpis(odgovor));

            XmlNode jir = odgovor.GetElementsByTagName("Jir", "http://www.apis-it.hr/fin/2012/types/f73")[0];
            jir.InnerText = Guid.NewGuid().ToString();
            Assert.False(Potpisivanje.ProvjeriPotpis(odgovor));

            XmlNode potpis = odgovor.GetElementsByTagName("Signature", "http://www.w3.org/2000/09/xmldsig#")[0];
            potpis.ParentNode.RemoveChild(potpis);
            Assert.False(Potpisivanje.ProvjeriPotpis(odgovor));
        }

        [Fact]
        public void Slanje_BezCertifikataIliUrla_Baca()
        {
            var cis = o.Klijent();
            // A null certificate throws ArgumentNullException. A URL of only whitespace throws
            // InvalidOperationException.
            Assert.Throws<ArgumentNullException>(() => cis.PosaljiRacun(Racun(new RacunType()), null));
            cis.CisUrl = " ";
            Assert.Throws<InvalidOperationException>(() => cis.PosaljiRacun(Racun(new RacunType()), o.Certifikat));
        }

        [Fact]
        public void OdrediTipDokumenta_FaultINepoznato()
        {
            // A SOAP Fault is typed SoapFault. A body element named RacunOdgovor outside the f73
            // namespace is Nepoznato, and so is an empty document.
            var fault = new XmlDocument();
            fault.LoadXml("<s:Envelope xmlns:s='http://schemas.xmlsoap.org/soap/envelope/'><s:Body><s:Fault><faultcode>s:Client</faultcode></s:Fault></s:Body></s:Envelope>");
            Assert.Equal(TipDokumentaEnum.SoapFault, XmlDokumenti.OdrediTipDokumenta(fault));
            var tudi = new XmlDocument();
            tudi.LoadXml("<s:Envelope xmlns:s='http://schemas.xmlsoap.org/soap/envelope/'><s:Body><RacunOdgovor/></s:Body></s:Envelope>");
            Assert.Equal(TipDokumentaEnum.Nepoznato, XmlDokumenti.OdrediTipDokumenta(tudi));
            Assert.Equal(TipDokumentaEnum.Nepoznato, XmlDokumenti.OdrediTipDokumenta(new XmlDocument()));
        }

        [Fact]
        public void Certifikat_IzDatoteke_IOib()
        {
            // The fixture's certificate file, loaded with the right password and then with a wrong
            // one.
            string putanja = Path.Combine(o.Mapa, "certifikat.p12");
            var tip = new CertificateType();
            Assert.True(tip.GetCetificateByFileNamePath(putanja, CisOkolina.Lozinka));
            Assert.True(tip.CertifikatFiskal.HasPrivateKey);
            Assert.Equal(CisOkolina.Oib, tip.GetOwnerOib());
            Assert.Equal("FISKAL - DOSTUPAN", tip.StatusString);

            // With a wrong password loading fails and IsCertificateIstalled reads false, yet
            // CertifikateLocation still holds the path that was tried.
            Assert.False(tip.GetCetificateByFileNamePath(putanja, "kriva"));
            Assert.False(tip.IsCertificateIstalled);
            Assert.Equal(putanja, tip.CertifikateLocation);
        }
    }
}
