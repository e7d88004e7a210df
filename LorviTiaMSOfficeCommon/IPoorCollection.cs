/*
 * Minimal collection made of a count and an integer indexer on top of IEnumerable; PoorEnumerator
 * walks it through these two members.
 */
using System.Collections;
using System.ComponentModel;

namespace LorviTia.MSOffice.Common
{
    [Description("Rozhrani pro jednoduche kolekce.")]
    public interface IPoorCollection : IEnumerable
    {
        [Description("Pocet zaznamu.")]
        int Count { get; }

        [Description("Poskytuje pristup k polozkam pres indexer.")]
        object this[int index] { get; }
    }
}
