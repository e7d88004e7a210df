/*
 * Enumerates an IPoorCollection by position, starting before the first item. MoveNext advances the
 * position and reports whether it still lies within Count. Current reads that position through the
 * collection's indexer, so positions run from 1 to Count.
 */
using System;
using System.Collections;
using System.ComponentModel;

namespace LorviTia.MSOffice.Common
{
    [Description("Enumerator pro kolekce implementujici rozhrani IPoorCollection.")]
    public class PoorEnumerator : System.Collections.IEnumerator
    {
        [Description("Vnitrni kolekce.")]
        IPoorCollection m_Collection;

        [Description("Momentalni pozice v kolekci.")]
        int m_CurrentIndex = 0;

        [Description("Konstruktor.")]
        public PoorEnumerator([Description("Vnitrni kolekce.")]IPoorCollection collection)
        {
            if (collection == null) throw new System.ArgumentNullException("collection");
            m_Collection = collection;
        }

        public object Current
        {
            // Reading Current before the first MoveNext asks the indexer for position 0.
            get { return m_Collection[m_CurrentIndex]; }
        }

        [Description("Posune se na dalsi pozici v kolekci.")]
        public bool MoveNext()
        {
            m_CurrentIndex++;
            // For a Count of 3, MoveNext returns true at positions 1, 2 and 3 and false at 4. The
            // count is read again on every call.
            if (m_CurrentIndex <= m_Collection.Count) 
                return true;
            else
                return false;
        }

        [Description("Resetuje pozici v kolekci.")]
        public void Reset()
        {
            m_CurrentIndex = 0;
        }
    }
}
