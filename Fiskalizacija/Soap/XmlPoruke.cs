/*
 * Builds the XML request documents for the fiscalization service from the schema objects and wraps
 * a finished request in a SOAP envelope. Each public builder checks its input with the Validiraj
 * helpers and throws ArgumentException or ArgumentNullException on the first failure. It then
 * creates a tns root carrying the Id attribute, adds the Zaglavlje header and appends the body
 * through the shared Element and Tekst helpers. Invoice requests share DodajRacun and add their
 * own fields through a callback. Working-hours requests share DodajRedovno, DodajIznimku and
 * DodajInterval.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;
using Fiskalizacija.PopratneFunkcije;
using Fiskalizacija.Schema;

namespace Fiskalizacija.Soap
{
    internal static class XmlPoruke
    {
        /// <summary>
        /// Every request element, from the header down to the leaves, is created in this namespace
        /// with the tns prefix.
        /// </summary>
        internal const string FiskalizacijaNamespace = "http://www.apis-it.hr/fin/2012/types/f73";
        internal const string SoapNamespace = "http://schemas.xmlsoap.org/soap/envelope/";
        /// <summary>
        /// Value of the Id attribute set on the root of every request, the same for all request
        /// kinds.
        /// </summary>
        private const string SignatureId = "signXmlId";

        /// <summary>
        /// All validation runs before any XML is created. DodajRacun gets no callback here, so only
        /// the common invoice fields are written.
        /// </summary>
        internal static XmlDocument Racun(RacunType racun)
        {
            ValidirajRacun(racun);
            XmlDocument xml = NoviDokument("RacunZahtjev");
            DodajZaglavlje(xml.DocumentElement);
            DodajRacun(xml.DocumentElement, racun, null);
            return xml;
        }

        internal static XmlDocument Napojnica(RacunNapojnicaType racun)
        {
            ValidirajRacun(racun);
            // A tip request needs the tip object and a non-blank amount. The tip's payment method
            // goes through the same C check as the invoice's own method.
            if (racun.Napojnica == null || string.IsNullOrWhiteSpace(racun.Napojnica.IznosNapojnice))
                throw new ArgumentException("Napojnica i iznos napojnice su obvezni.", "racun");
            ValidirajNacinPlacanja(racun.Napojnica.NacinPlacanjaNapojnice);

            XmlDocument xml = NoviDokument("NapojnicaZahtjev");
            DodajZaglavlje(xml.DocumentElement);
            // The callback runs after all common invoice fields, so Napojnica becomes the last
            // child of Racun.
            DodajRacun(xml.DocumentElement, racun, racunElement =>
            {
                XmlElement element = Element(racunElement, "Napojnica");
                Tekst(element, "iznosNapojnice", racun.Napojnica.IznosNapojnice);
                Tekst(element, "nacinPlacanjaNapojnice", racun.Napojnica.NacinPlacanjaNapojnice.ToString());
            });
            return xml;
        }

        /// <summary>
        /// The changed payment method is validated separately from the original NacinPlac and
        /// appended after the common fields.
        /// </summary>
        internal static XmlDocument PromijeniNacinPlacanja(RacunPromjenaNacinaPlacanjaType racun)
        {
            ValidirajRacun(racun);
            ValidirajNacinPlacanja(racun.PromijenjeniNacinPlac);
            XmlDocument xml = NoviDokument("PromijeniNacPlacZahtjev");
            DodajZaglavlje(xml.DocumentElement);
            DodajRacun(xml.DocumentElement, racun, racunElement =>
                Tekst(racunElement, "PromijenjeniNacinPlac", racun.PromijenjeniNacinPlac.ToString()));
            return xml;
        }

        internal static XmlDocument PromijeniPodatkeRacuna(RacunPromjenaPodatakaType racun)
        {
            ValidirajRacun(racun);
            ValidirajNacinPlacanja(racun.PromijenjeniNacinPlac);
            // Applies ValidirajRacun's transaction rule to the changed values: a changed method of
            // T together with a changed recipient OIB throws.
            if (racun.PromijenjeniNacinPlac == NacinPlacanjaType.T && !string.IsNullOrWhiteSpace(racun.PromijenjeniOibPrimateljaRacuna))
                throw new ArgumentException("OIB primatelja ne smije se slati uz transakcijski nacin placanja.", "racun");

            XmlDocument xml = NoviDokument("PromijeniPodatkeRacunaZahtjev");
            DodajZaglavlje(xml.DocumentElement);
            DodajRacun(xml.DocumentElement, racun, racunElement =>
            {
                Tekst(racunElement, "PromijenjeniNacinPlac", racun.PromijenjeniNacinPlac.ToString());
                // Passing true with an empty fallback always writes this element, leaving it empty
                // when there is no changed recipient.
                Tekst(racunElement, "PromijenjeniOibPrimateljaRacuna", racun.PromijenjeniOibPrimateljaRacuna ?? string.Empty, true);
            });
            return xml;
        }

        /// <summary>
        /// Validates the OIBs, the premises mark and the hours before building. It then writes Oib,
        /// OznPosPr, RadnoVrijeme and OibOper under PoslovniProstor, in that order.
        /// </summary>
        internal static XmlDocument PrijaviRadnoVrijeme(PoslovniProstorRadnoVrijemeType prostor)
        {
            if (prostor == null) throw new ArgumentNullException("prostor");
            ValidirajOib(prostor.Oib, "OIB obveznika");
            ValidirajOib(prostor.OibOper, "OIB operatera");
            ValidirajOznakuPoslovnogProstora(prostor.OznPosPr);
            ValidirajRadnoVrijeme(prostor.RadnoVrijeme);

            XmlDocument xml = NoviDokument("PrijaviRadnoVrijemeZahtjev");
            DodajZaglavlje(xml.DocumentElement);
            XmlElement prostorElement = Element(xml.DocumentElement, "PoslovniProstor");
            Tekst(prostorElement, "Oib", prostor.Oib);
            Tekst(prostorElement, "OznPosPr", prostor.OznPosPr);
            DodajRadnoVrijeme(Element(prostorElement, "RadnoVrijeme"), prostor.RadnoVrijeme);
            Tekst(prostorElement, "OibOper", prostor.OibOper);
            return xml;
        }

        internal static XmlDocument ObrisiRadnoVrijeme(PoslovniProstorBrisanjeRadnogVremenaType prostor)
        {
            // A missing deletion block is reported as a null prostor argument.
            if (prostor == null || prostor.BrisanjeRadnogVremena == null)
                throw new ArgumentNullException("prostor");
            ValidirajOib(prostor.Oib, "OIB obveznika");
            ValidirajOib(prostor.OibOper, "OIB operatera");
            ValidirajOznakuPoslovnogProstora(prostor.OznPosPr);

            int redovni = Count(prostor.BrisanjeRadnogVremena.RedovnoDatumOd);
            int iznimke = Count(prostor.BrisanjeRadnogVremena.IznimkeDatum);
            // Count treats null lists as empty. For example, 0 regular and 0 exception dates
            // throws, and 4 regular dates throws even with no exceptions.
            if (redovni + iznimke == 0)
                throw new ArgumentException("Treba navesti barem jedno radno vrijeme za brisanje.", "prostor");
            if (redovni > 3 || iznimke > 10)
                throw new ArgumentException("Dozvoljeno je najvise 3 redovna i 10 iznimki.", "prostor");

            XmlDocument xml = NoviDokument("ObrisiRadnoVrijemeZahtjev");
            DodajZaglavlje(xml.DocumentElement);
            XmlElement prostorElement = Element(xml.DocumentElement, "PoslovniProstor");
            Tekst(prostorElement, "Oib", prostor.Oib);
            Tekst(prostorElement, "OznPosPr", prostor.OznPosPr);
            XmlElement brisanje = Element(prostorElement, "BrisanjeRadnogVremena");
            // Each date gets its own Redovno wrapper, so two dates give two Redovno elements with
            // one DatumOd each.
            if (prostor.BrisanjeRadnogVremena.RedovnoDatumOd != null)
            {
                foreach (DateTime value in prostor.BrisanjeRadnogVremena.RedovnoDatumOd)
                    Tekst(Element(brisanje, "Redovno"), "DatumOd", Razno.FormatirajDatum(value));
            }
            // Exception dates follow the same pattern under Iznimke wrappers, after all regular
            // dates.
            if (prostor.BrisanjeRadnogVremena.IznimkeDatum != null)
            {
                foreach (DateTime value in prostor.BrisanjeRadnogVremena.IznimkeDatum)
                    Tekst(Element(brisanje, "Iznimke"), "Datum", Razno.FormatirajDatum(value));
            }
            Tekst(prostorElement, "OibOper", prostor.OibOper);
            return xml;
        }

        /// <summary>
        /// Needs the same OIB and premises checks as the other working-hours requests, but no hours
        /// data.
        /// </summary>
        internal static XmlDocument DohvatiRadnoVrijeme(DohvatRadnogVremenaType zahtjev)
        {
            if (zahtjev == null) throw new ArgumentNullException("zahtjev");
            ValidirajOib(zahtjev.Oib, "OIB obveznika");
            ValidirajOib(zahtjev.OibOper, "OIB operatera");
            ValidirajOznakuPoslovnogProstora(zahtjev.OznPosPr);

            // Unlike the other working-hours requests, these fields sit directly under the root
            // with no PoslovniProstor wrapper. The kind is written by enum name, for example RNE.
            XmlDocument xml = NoviDokument("DohvatiRadnoVrijemeZahtjev");
            DodajZaglavlje(xml.DocumentElement);
            Tekst(xml.DocumentElement, "Oib", zahtjev.Oib);
            Tekst(xml.DocumentElement, "OznPosPr", zahtjev.OznPosPr);
            Tekst(xml.DocumentElement, "VrstaRadnogVremena", zahtjev.VrstaRadnogVremena.ToString());
            Tekst(xml.DocumentElement, "OibOper", zahtjev.OibOper);
            return xml;
        }

        internal static XmlDocument PrijaviRadnoVrijemeZaPoslovnice(RadnoVrijemeZaPoslovniceType zahtjev)
        {
            if (zahtjev == null) throw new ArgumentNullException("zahtjev");
            ValidirajOib(zahtjev.Oib, "OIB obveznika");
            ValidirajOib(zahtjev.OibOper, "OIB operatera");
            // Only the count of premises is checked before building. The per-premises checks run
            // inside the loop, so a bad entry throws after the root was started, and no document
            // is returned.
            int count = Count(zahtjev.PoslovniProstori);
            if (count < 1 || count > 100)
                throw new ArgumentException("Masovna prijava mora sadrzavati 1 do 100 poslovnih prostora.", "zahtjev");

            XmlDocument xml = NoviDokument("PrijaviRadnoVrijemeZaPoslovniceZahtjev");
            DodajZaglavlje(xml.DocumentElement);
            Tekst(xml.DocumentElement, "Oib", zahtjev.Oib);
            XmlElement prostori = Element(xml.DocumentElement, "PoslovniProstori");
            foreach (var prostor in zahtjev.PoslovniProstori)
            {
                ValidirajOznakuPoslovnogProstora(prostor.OznPosPr);
                // The comparison is true when both are null or both are set, so exactly one of
                // them must be present.
                if ((prostor.Redovno == null) == (prostor.Iznimka == null))
                    throw new ArgumentException("Poslovnica mora imati tocno jedno redovno vrijeme ili iznimku.", "zahtjev");
                XmlElement element = Element(prostori, "Poslovnica");
                Tekst(element, "OznPosPr", prostor.OznPosPr);
                // Both branches use a RadnoVrijeme wrapper. DodajRedovno adds Redovno inside it,
                // and DodajIznimku adds Iznimke.
                if (prostor.Redovno != null)
                    DodajRedovno(Element(element, "RadnoVrijeme"), prostor.Redovno);
                else
                    DodajIznimku(Element(element, "RadnoVrijeme"), prostor.Iznimka);
            }
            Tekst(xml.DocumentElement, "OibOper", zahtjev.OibOper);
            return xml;
        }

        /// <summary>
        /// Wraps a finished request in a soapenv Envelope and Body, with no Header. ImportNode with
        /// deep set to true copies the whole request tree into the new document, leaving the input
        /// document's own nodes in place.
        /// </summary>
        internal static XmlDocument DodajSoapEnvelope(XmlDocument zahtjev)
        {
            // With PreserveWhitespace set, saving writes the nodes built here without added
            // indentation.
            XmlDocument omotnica = new XmlDocument { PreserveWhitespace = true };
            XmlElement envelope = omotnica.CreateElement("soapenv", "Envelope", SoapNamespace);
            omotnica.AppendChild(envelope);
            XmlElement body = omotnica.CreateElement("soapenv", "Body", SoapNamespace);
            envelope.AppendChild(body);
            body.AppendChild(omotnica.ImportNode(zahtjev.DocumentElement, true));
            return omotnica;
        }

        /// <summary>
        /// Creates a document whose root is in the fiscalization namespace and carries Id set to
        /// SignatureId. Every later element hangs off this root.
        /// </summary>
        private static XmlDocument NoviDokument(string rootName)
        {
            XmlDocument xml = new XmlDocument { PreserveWhitespace = true };
            XmlElement root = xml.CreateElement("tns", rootName, FiskalizacijaNamespace);
            root.SetAttribute("Id", SignatureId);
            xml.AppendChild(root);
            return xml;
        }

        /// <summary>
        /// IdPoruke is a fresh GUID on each call, so two requests built from the same input still
        /// differ. DatumVrijeme is the current time as formatted by Razno.
        /// </summary>
        private static void DodajZaglavlje(XmlElement root)
        {
            XmlElement zaglavlje = Element(root, "Zaglavlje");
            Tekst(zaglavlje, "IdPoruke", Guid.NewGuid().ToString());
            Tekst(zaglavlje, "DatumVrijeme", Razno.DohvatiFormatiranoTrenutnoDatumVrijeme());
        }

        /// <summary>
        /// Writes the common Racun children in a fixed order, then lets dodatak append
        /// request-specific elements after them. Optional strings and empty lists leave no element
        /// at all.
        /// </summary>
        private static void DodajRacun(XmlElement root, RacunType racun, Action<XmlElement> dodatak)
        {
            XmlElement racunElement = Element(root, "Racun");
            Tekst(racunElement, "Oib", racun.Oib);
            // bool.ToString would give True or False, so the lowercase literals are written by
            // hand.
            Tekst(racunElement, "USustPdv", racun.USustPdv ? "true" : "false");
            Tekst(racunElement, "DatVrijeme", racun.DatVrijeme);
            // Enum values are written by member name; for example, OznSlijed P gives P, which
            // matches its XmlEnum value.
            Tekst(racunElement, "OznSlijed", racun.OznSlijed.ToString());

            XmlElement broj = Element(racunElement, "BrRac");
            // ValidirajRacun has already rejected a null BrRac, so its fields are read here
            // without a null check.
            Tekst(broj, "BrOznRac", racun.BrRac.BrOznRac);
            Tekst(broj, "OznPosPr", racun.BrRac.OznPosPr);
            Tekst(broj, "OznNapUr", racun.BrRac.OznNapUr);

            DodajPoreze(racunElement, "Pdv", racun.Pdv);
            DodajPoreze(racunElement, "Pnp", racun.Pnp);
            DodajOstalePoreze(racunElement, racun.OstaliPor);
            Tekst(racunElement, "IznosOslobPdv", racun.IznosOslobPdv);
            Tekst(racunElement, "IznosMarza", racun.IznosMarza);
            Tekst(racunElement, "IznosNePodlOpor", racun.IznosNePodlOpor);
            DodajNaknade(racunElement, racun.Naknade);
            Tekst(racunElement, "IznosUkupno", racun.IznosUkupno);
            Tekst(racunElement, "NacinPlac", racun.NacinPlac.ToString());
            Tekst(racunElement, "OibOper", racun.OibOper);
            Tekst(racunElement, "ZastKod", racun.ZastKod);
            Tekst(racunElement, "NakDost", racun.NakDost ? "true" : "false");
            Tekst(racunElement, "ParagonBrRac", racun.ParagonBrRac);
            Tekst(racunElement, "SpecNamj", racun.SpecNamj);
            Tekst(racunElement, "OibPrimateljaRacuna", racun.OibPrimateljaRacuna);

            if (dodatak != null)
                dodatak(racunElement);
        }

        /// <summary>
        /// Shared by Pdv and Pnp, which differ only in the group name. A null or empty list writes
        /// no group at all rather than an empty one.
        /// </summary>
        private static void DodajPoreze(XmlElement parent, string naziv, List<PorezType> porezi)
        {
            if (porezi == null || porezi.Count == 0) return;
            XmlElement grupa = Element(parent, naziv);
            foreach (var porez in porezi)
            {
                XmlElement element = Element(grupa, "Porez");
                Tekst(element, "Stopa", porez.Stopa);
                Tekst(element, "Osnovica", porez.Osnovica);
                Tekst(element, "Iznos", porez.Iznos);
            }
        }

        /// <summary>
        /// Works like DodajPoreze but writes Naziv before the rate, base and amount.
        /// </summary>
        private static void DodajOstalePoreze(XmlElement parent, List<PorezOstaloType> porezi)
        {
            if (porezi == null || porezi.Count == 0) return;
            XmlElement grupa = Element(parent, "OstaliPor");
            foreach (var porez in porezi)
            {
                XmlElement element = Element(grupa, "Porez");
                Tekst(element, "Naziv", porez.Naziv);
                Tekst(element, "Stopa", porez.Stopa);
                Tekst(element, "Osnovica", porez.Osnovica);
                Tekst(element, "Iznos", porez.Iznos);
            }
        }

        /// <summary>
        /// Each fee becomes a Naknada with a name and an amount under a single Naknade group, which
        /// is omitted when there are no fees.
        /// </summary>
        private static void DodajNaknade(XmlElement parent, List<NaknadaType> naknade)
        {
            if (naknade == null || naknade.Count == 0) return;
            XmlElement grupa = Element(parent, "Naknade");
            foreach (var naknada in naknade)
            {
                XmlElement element = Element(grupa, "Naknada");
                Tekst(element, "NazivN", naknada.NazivN);
                Tekst(element, "IznosN", naknada.IznosN);
            }
        }

        /// <summary>
        /// Writes every regular entry before any exception, whatever order the caller filled them
        /// in. ValidirajRadnoVrijeme has already bounded both counts.
        /// </summary>
        private static void DodajRadnoVrijeme(XmlElement parent, RadnoVrijemeType radnoVrijeme)
        {
            if (radnoVrijeme.Redovno != null)
            {
                foreach (var redovno in radnoVrijeme.Redovno)
                    DodajRedovno(parent, redovno);
            }
            if (radnoVrijeme.Iznimke != null)
            {
                foreach (var iznimka in radnoVrijeme.Iznimke)
                    DodajIznimku(parent, iznimka);
            }
        }

        /// <summary>
        /// Within one regular entry the order is DatumOd, Napomena, PoDogovoru, then all single,
        /// split and even/odd intervals. Weekday numbers use the invariant culture.
        /// </summary>
        private static void DodajRedovno(XmlElement parent, RedovnoRadnoVrijemeType value)
        {
            XmlElement redovno = Element(parent, "Redovno");
            Tekst(redovno, "DatumOd", Razno.FormatirajDatum(value.DatumOd));
            Tekst(redovno, "Napomena", value.Napomena);
            // The PoDogovoru wrapper is added only when the flag is true; false writes nothing.
            if (value.PoDogovoru)
                Tekst(Element(redovno, "PoDogovoru"), "RedovnoPoDogovoru", "DA");
            if (value.Jednokratno != null)
            {
                foreach (var item in value.Jednokratno)
                {
                    XmlElement element = Element(redovno, "Jednokratno");
                    Tekst(element, "DanUTjednu", item.DanUTjednu.ToString(CultureInfo.InvariantCulture));
                    DodajInterval(element, item);
                }
            }
            if (value.Dvokratno != null)
            {
                foreach (var item in value.Dvokratno)
                {
                    XmlElement element = Element(redovno, "Dvokratno");
                    Tekst(element, "DanUTjednu", item.DanUTjednu.ToString(CultureInfo.InvariantCulture));
                    Tekst(element, "DioDvokratnog", item.DioDvokratnog.ToString(CultureInfo.InvariantCulture));
                    DodajInterval(element, item);
                }
            }
            if (value.ParniNeparni != null)
            {
                foreach (var item in value.ParniNeparni)
                {
                    XmlElement element = Element(redovno, "ParniNeparni");
                    Tekst(element, "DanUTjednu", item.DanUTjednu.ToString(CultureInfo.InvariantCulture));
                    Tekst(element, "ParniIliNeparniDani", item.ParniIliNeparniDani);
                    DodajInterval(element, item);
                }
            }
        }

        /// <summary>
        /// Each exception gets its own element named Iznimke. Its split parts carry DioDvokratnog
        /// but no weekday, since the exception has its own Datum.
        /// </summary>
        private static void DodajIznimku(XmlElement parent, IznimkaRadnogVremenaType value)
        {
            XmlElement iznimka = Element(parent, "Iznimke");
            Tekst(iznimka, "Datum", Razno.FormatirajDatum(value.Datum));
            if (value.Jednokratno != null)
                DodajInterval(Element(iznimka, "Jednokratno"), value.Jednokratno);
            if (value.Dvokratno != null)
            {
                foreach (var item in value.Dvokratno)
                {
                    XmlElement element = Element(iznimka, "Dvokratno");
                    Tekst(element, "DioDvokratnog", item.DioDvokratnog.ToString(CultureInfo.InvariantCulture));
                    DodajInterval(element, item);
                }
            }
        }

        private static void DodajInterval(XmlElement parent, VremenskiIntervalType interval)
        {
            Tekst(parent, "RadnoVrijemeOd", interval.RadnoVrijemeOd);
            Tekst(parent, "RadnoVrijemeDo", interval.RadnoVrijemeDo);
        }

        /// <summary>
        /// Creates the child through OwnerDocument so it belongs to the same document, always in
        /// the tns namespace.
        /// </summary>
        private static XmlElement Element(XmlElement parent, string name)
        {
            XmlElement child = parent.OwnerDocument.CreateElement("tns", name, FiskalizacijaNamespace);
            parent.AppendChild(child);
            return child;
        }

        /// <summary>
        /// Skips null values, and empty ones unless obvezanPrazan is true. For example, ("X", "")
        /// writes nothing, while ("X", "", true) writes an empty X. A whitespace-only value is not
        /// empty, so it is written.
        /// </summary>
        private static void Tekst(XmlElement parent, string name, string value, bool obvezanPrazan = false)
        {
            if (value == null || (!obvezanPrazan && value.Length == 0)) return;
            Element(parent, name).InnerText = value;
        }

        /// <summary>
        /// Checks in order: null, the taxpayer and operator OIBs, the recipient OIB only when not
        /// blank, the T rule, the payment method, BrRac and its premises mark, then the required
        /// strings. The first failure throws.
        /// </summary>
        private static void ValidirajRacun(RacunType racun)
        {
            if (racun == null) throw new ArgumentNullException("racun");
            ValidirajOib(racun.Oib, "OIB obveznika");
            ValidirajOib(racun.OibOper, "OIB operatera");
            if (!string.IsNullOrWhiteSpace(racun.OibPrimateljaRacuna))
                ValidirajOib(racun.OibPrimateljaRacuna, "OIB primatelja racuna");
            if (racun.NacinPlac == NacinPlacanjaType.T && !string.IsNullOrWhiteSpace(racun.OibPrimateljaRacuna))
                throw new ArgumentException("OIB primatelja ne smije se slati uz transakcijski nacin placanja.", "racun");
            ValidirajNacinPlacanja(racun.NacinPlac);
            if (racun.BrRac == null)
                throw new ArgumentException("Broj racuna je obvezan.", "racun");
            ValidirajOznakuPoslovnogProstora(racun.BrRac.OznPosPr);
            if (string.IsNullOrWhiteSpace(racun.BrRac.BrOznRac) || string.IsNullOrWhiteSpace(racun.BrRac.OznNapUr) ||
                string.IsNullOrWhiteSpace(racun.DatVrijeme) || string.IsNullOrWhiteSpace(racun.IznosUkupno) ||
                string.IsNullOrWhiteSpace(racun.ZastKod))
            {
                throw new ArgumentException("Racun nema sve obvezne podatke.", "racun");
            }
        }

        private static void ValidirajRadnoVrijeme(RadnoVrijemeType value)
        {
            // Count makes null lists count as empty, so a value with both lists null fails the
            // same way as one with both lists empty.
            if (value == null || (Count(value.Redovno) == 0 && Count(value.Iznimke) == 0))
                throw new ArgumentException("Treba dostaviti redovno radno vrijeme ili iznimku.");
            if (Count(value.Redovno) > 3 || Count(value.Iznimke) > 10)
                throw new ArgumentException("Dozvoljeno je najvise 3 redovna vremena i 10 iznimki.");
        }

        /// <summary>
        /// Requires exactly 11 characters, each a digit. For example, a 10-digit value fails the
        /// length check, and 11 characters that include a letter fail in the loop.
        /// </summary>
        private static void ValidirajOib(string oib, string naziv)
        {
            if (string.IsNullOrWhiteSpace(oib) || oib.Length != 11)
                throw new ArgumentException(naziv + " mora imati 11 znamenki.");
            for (int i = 0; i < oib.Length; i++)
            {
                if (!char.IsDigit(oib[i]))
                    throw new ArgumentException(naziv + " smije sadrzavati samo znamenke.");
            }
        }

        private static void ValidirajOznakuPoslovnogProstora(string oznaka)
        {
            // A whitespace-only mark or one longer than 20 characters fails first. After that,
            // every character must be a letter or digit, so PP1 passes and PP-1 throws.
            if (string.IsNullOrWhiteSpace(oznaka) || oznaka.Length > 20)
                throw new ArgumentException("Oznaka poslovnog prostora mora imati 1 do 20 znakova.");
            foreach (char znak in oznaka)
            {
                if (!char.IsLetterOrDigit(znak))
                    throw new ArgumentException("Oznaka poslovnog prostora smije sadrzavati samo slova i znamenke.");
            }
        }

        /// <summary>
        /// Only C is rejected; every other payment member passes.
        /// </summary>
        private static void ValidirajNacinPlacanja(NacinPlacanjaType value)
        {
            if (value == NacinPlacanjaType.C)
                throw new ArgumentException("Placanje cekom (C) ukinuto je 01.09.2025.");
        }

        /// <summary>
        /// Null counts as zero, so the limit checks treat a missing list the same as an empty one.
        /// </summary>
        private static int Count<T>(ICollection<T> items)
        {
            return items == null ? 0 : items.Count;
        }
    }
}
