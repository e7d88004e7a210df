using System;
using System.Xml;
using Fiskalizacija.Soap;

namespace Fiskalizacija.PopratneFunkcije
{
    /// <summary>
    /// Kind of a saved request or reply; the member name is the file name of the saved document.
    /// </summary>
    public enum TipDokumentaEnum
    {
        Nepoznato,
        SoapFault,
        RacunZahtjev,
        RacunOdgovor,
        NapojnicaZahtjev,
        NapojnicaOdgovor,
        PromijeniNacPlacZahtjev,
        PromijeniNacPlacOdgovor,
        PromijeniPodatkeRacunaZahtjev,
        PromijeniPodatkeRacunaOdgovor,
        PrijaviRadnoVrijemeZahtjev,
        PrijaviRadnoVrijemeOdgovor,
        ObrisiRadnoVrijemeZahtjev,
        ObrisiRadnoVrijemeOdgovor,
        DohvatiRadnoVrijemeZahtjev,
        DohvatiRadnoVrijemeOdgovor,
        PrijaviRadnoVrijemeZaPoslovniceZahtjev,
        PrijaviRadnoVrijemeZaPoslovniceOdgovor
    }

    public static class XmlDokumenti
    {
        /// <summary>
        /// Reads the first element of the SOAP body (or the root of an unwrapped message): a CIS
        /// message by its local name, a SOAP Fault, else Nepoznato.
        /// </summary>
        public static TipDokumentaEnum OdrediTipDokumenta(XmlDocument dokument)
        {
            XmlElement element = dokument?.DocumentElement;
            if (element != null && element.LocalName == "Envelope" && element.NamespaceURI == XmlPoruke.SoapNamespace)
            {
                XmlElement body = PrviElement(element);
                element = body != null && body.LocalName == "Body" ? PrviElement(body) : null;
                if (element != null && element.LocalName == "Fault" && element.NamespaceURI == XmlPoruke.SoapNamespace)
                    return TipDokumentaEnum.SoapFault;
            }

            if (element == null || element.NamespaceURI != XmlPoruke.FiskalizacijaNamespace
                || !Enum.IsDefined(typeof(TipDokumentaEnum), element.LocalName))
                return TipDokumentaEnum.Nepoznato;
            return (TipDokumentaEnum)Enum.Parse(typeof(TipDokumentaEnum), element.LocalName);
        }

        private static XmlElement PrviElement(XmlNode roditelj)
        {
            foreach (XmlNode dijete in roditelj.ChildNodes)
            {
                if (dijete is XmlElement element) return element;
            }
            return null;
        }
    }
}
