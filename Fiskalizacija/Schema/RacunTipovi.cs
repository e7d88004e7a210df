/*
 * Invoice request models. RacunType carries the fields that every invoice request shares, and the
 * subclasses add a tip or changed payment data, which XmlPoruke appends after the common fields.
 */
using System.Collections.Generic;

namespace Fiskalizacija.Schema
{
    public class RacunType
    {
        public string Oib { get; set; }

        /// <summary>
        /// Written as lowercase true or false, not through bool.ToString.
        /// </summary>
        public bool USustPdv { get; set; }

        public string DatVrijeme { get; set; }

        public OznakaSlijednostiType OznSlijed { get; set; }

        public BrojRacunaType BrRac { get; set; }

        public List<PorezType> Pdv { get; set; }

        public List<PorezType> Pnp { get; set; }

        public List<PorezOstaloType> OstaliPor { get; set; }

        /// <summary>
        /// Amounts are strings copied verbatim into the XML. A null or empty value leaves the
        /// element out.
        /// </summary>
        public string IznosOslobPdv { get; set; }

        public string IznosMarza { get; set; }

        public string IznosNePodlOpor { get; set; }

        public List<NaknadaType> Naknade { get; set; }

        public string IznosUkupno { get; set; }

        public NacinPlacanjaType NacinPlac { get; set; }

        public string OibOper { get; set; }

        public string ZastKod { get; set; }

        public bool NakDost { get; set; }

        public string ParagonBrRac { get; set; }

        public string SpecNamj { get; set; }

        /// <summary>
        /// Rejected when NacinPlac is T. When null or empty, it is neither validated nor sent.
        /// </summary>
        public string OibPrimateljaRacuna { get; set; }
    }

    public sealed class NapojnicaType
    {
        public string IznosNapojnice { get; set; }

        public NacinPlacanjaType NacinPlacanjaNapojnice { get; set; }
    }

    public sealed class RacunNapojnicaType : RacunType
    {
        public NapojnicaType Napojnica { get; set; }
    }

    public class RacunPromjenaNacinaPlacanjaType : RacunType
    {
        public NacinPlacanjaType PromijenjeniNacinPlac { get; set; }
    }

    /// <summary>
    /// Inherits PromijenjeniNacinPlac. The changed recipient OIB is always emitted, as an empty
    /// element when null.
    /// </summary>
    public sealed class RacunPromjenaPodatakaType : RacunPromjenaNacinaPlacanjaType
    {
        public string PromijenjeniOibPrimateljaRacuna { get; set; }
    }
}
