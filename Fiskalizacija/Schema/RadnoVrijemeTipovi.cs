/*
 * Working-hours models for reporting, deleting and querying the hours of one business premises,
 * and for a bulk report across premises. Regular hours and exceptions share VremenskiIntervalType
 * for from/to times, which XmlPoruke writes as given. Dates are DateTime values formatted by
 * Razno.FormatirajDatum.
 */
using System;
using System.Collections.Generic;

namespace Fiskalizacija.Schema
{
    /// <summary>
    /// From and to times are sent as the given strings. An empty one is left out of the XML.
    /// </summary>
    public class VremenskiIntervalType
    {
        public string RadnoVrijemeOd { get; set; }

        public string RadnoVrijemeDo { get; set; }
    }

    public sealed class JednokratnoRadnoVrijemeType : VremenskiIntervalType
    {
        public int DanUTjednu { get; set; }
    }

    /// <summary>
    /// Inside an exception, only DioDvokratnog and the interval are written. DanUTjednu is written
    /// only under regular hours.
    /// </summary>
    public sealed class DvokratnoRadnoVrijemeType : VremenskiIntervalType
    {
        public int DanUTjednu { get; set; }

        public int DioDvokratnog { get; set; }
    }

    public sealed class ParniNeparniRadnoVrijemeType : VremenskiIntervalType
    {
        public int DanUTjednu { get; set; }

        public string ParniIliNeparniDani { get; set; }
    }

    public sealed class RedovnoRadnoVrijemeType
    {
        public DateTime DatumOd { get; set; }

        public string Napomena { get; set; }

        /// <summary>
        /// When true, adds PoDogovoru with RedovnoPoDogovoru set to DA. When false, nothing is
        /// added.
        /// </summary>
        public bool PoDogovoru { get; set; }

        public List<JednokratnoRadnoVrijemeType> Jednokratno { get; set; }

        public List<DvokratnoRadnoVrijemeType> Dvokratno { get; set; }

        public List<ParniNeparniRadnoVrijemeType> ParniNeparni { get; set; }
    }

    public sealed class IznimkaRadnogVremenaType
    {
        public DateTime Datum { get; set; }

        /// <summary>
        /// A plain interval with no weekday, written under its own Jednokratno element.
        /// </summary>
        public VremenskiIntervalType Jednokratno { get; set; }

        public List<DvokratnoRadnoVrijemeType> Dvokratno { get; set; }
    }

    /// <summary>
    /// At most 3 regular entries and 10 exceptions, with at least one in total. All regular entries
    /// are written before any exception.
    /// </summary>
    public sealed class RadnoVrijemeType
    {
        public List<RedovnoRadnoVrijemeType> Redovno { get; set; }

        public List<IznimkaRadnogVremenaType> Iznimke { get; set; }
    }

    public sealed class PoslovniProstorRadnoVrijemeType
    {
        public string Oib { get; set; }

        public string OznPosPr { get; set; }

        public RadnoVrijemeType RadnoVrijeme { get; set; }

        public string OibOper { get; set; }
    }

    /// <summary>
    /// Each date becomes its own wrapper element. The same limits of 3 and 10 apply, and at least
    /// one date is required.
    /// </summary>
    public sealed class BrisanjeRadnogVremenaType
    {
        public List<DateTime> RedovnoDatumOd { get; set; }

        public List<DateTime> IznimkeDatum { get; set; }
    }

    public sealed class PoslovniProstorBrisanjeRadnogVremenaType
    {
        public string Oib { get; set; }

        public string OznPosPr { get; set; }

        public BrisanjeRadnogVremenaType BrisanjeRadnogVremena { get; set; }

        public string OibOper { get; set; }
    }

    public sealed class DohvatRadnogVremenaType
    {
        public string Oib { get; set; }

        public string OznPosPr { get; set; }

        public VrstaRadnogVremenaType VrstaRadnogVremena { get; set; }

        public string OibOper { get; set; }
    }

    /// <summary>
    /// Exactly one of Redovno and Iznimka must be set; setting both or neither throws.
    /// </summary>
    public sealed class PoslovnicaRadnoVrijemeType
    {
        public string OznPosPr { get; set; }

        public RedovnoRadnoVrijemeType Redovno { get; set; }

        public IznimkaRadnogVremenaType Iznimka { get; set; }
    }

    /// <summary>
    /// Must list between 1 and 100 premises.
    /// </summary>
    public sealed class RadnoVrijemeZaPoslovniceType
    {
        public string Oib { get; set; }

        public List<PoslovnicaRadnoVrijemeType> PoslovniProstori { get; set; }

        public string OibOper { get; set; }
    }
}
