/*
 * Enumerations for invoice sequencing, payment method and working-hours kind. XmlPoruke writes
 * these values with ToString, so each member name is the exact text sent in the XML.
 */
using System.Xml.Serialization;

namespace Fiskalizacija.Schema
{
#pragma warning disable 1591
    public enum OznakaSlijednostiType
    {
        [XmlEnum("P")]
        P,
        [XmlEnum("N")]
        N,
        [XmlEnum("O")]
        O
    }

    public enum NacinPlacanjaType
    {
        [XmlEnum("G")]
        G,
        [XmlEnum("K")]
        K,
        [XmlEnum("C")]
        C,
        [XmlEnum("T")]
        T,
        [XmlEnum("O")]
        O,
        [XmlEnum("BS")]
        BS,
        [XmlEnum("P")]
        P,
        [XmlEnum("SID")]
        SID,
        [XmlEnum("SW")]
        SW
    }

    /// <summary>
    /// Has no XmlEnum attributes, unlike the enums above. XmlPoruke writes the member name, so
    /// renaming a member changes the value that is sent.
    /// </summary>
    public enum VrstaRadnogVremenaType
    {
        Fiskalizacija,
        RNE,
        TNV
    }
#pragma warning restore 1591
}
