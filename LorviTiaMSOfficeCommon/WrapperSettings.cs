/*
 * Holds process-wide wrapper settings in one instance that is created on first use. The settings
 * are an index correction for collections, a flag for zero-based arrays and a flag for quitting
 * the application on disposal. Each setter stores its value and then raises the matching changed
 * event, even when the value has not changed. CollectionWrapperBase reads the correction on every
 * indexer access, so a change applies from the next access on. CorrectArrayToZeroBased copies an
 * array of any rank and lower bounds into an object array indexed from 0.
 */
using System;
using System.ComponentModel;
using Microsoft.VisualBasic;

namespace LorviTia.MSOffice.Common
{
    [Description("Singelton trida. Singelton instance obsahuje nastaveni pro komunikaci s COM rozhranim Office.")]
    public sealed class WrapperSettings
    {
        #region Static members

        private static WrapperSettings theOne;

        #endregion

        #region Members

        /// <summary>
        /// Added to each collection index by CorrectCollectionIndex; 0 leaves indexes unchanged.
        /// </summary>
        int m_CollectionsIndexCorrection = 0;

        bool m_ReturnZeroBasedArrays = false;

        bool m_CloseApplicationOnDispose = false;

        #endregion

        #region Properties

        [Description("Singelton instance. Jedina mozna instance teto tridy.")]
        public static WrapperSettings Default
        {
            get
            {
                // Created on the first read and returned from then on.
                if (theOne == null) theOne = new WrapperSettings();
                return theOne;
            }
        }

        [Description("Korekce indexu pri pristupu do kolekci. Nastavena hodnota se odecita od indexu zadanym uzivatelem (vyvojarem).Tzn. pokud chcete kolekce indexovat od 0, nastavte tuto hodnotu na 1. Vychozi nastaveni je 0.")]
        public int CollectionsIndexCorrection
        {
            get { return m_CollectionsIndexCorrection; }
            set
            {
                m_CollectionsIndexCorrection = value;
                OnCollectionsIndexCorrectionChanged(EventArgs.Empty);
            }
        }

        [Description("Pokud true, hodnoty typu Array (a jeji potomci) budou pri navraceni pretransformovani na pole indexovane od 0. Vychozi nastaveni je False.")]
        public bool ReturnZeroBasedArrays
        {
            get { return m_ReturnZeroBasedArrays; }
            set
            {
                m_ReturnZeroBasedArrays = value;
                OnReturnZeroBasedArraysChanged(EventArgs.Empty);
            }
        }

        [Description("Pokud true, tak pri volani Dispose ci destruktoru objektu applikace se zavola Quit() na obalovanem objektu. Vychozi nastaveni je False.")]
        public bool CloseApplicationOnDispose
        {
            get { return m_CloseApplicationOnDispose; }
            set
            {
                m_CloseApplicationOnDispose = value;
                OnCloseApplicationOnDisposeChanged(EventArgs.Empty);
            }
        }

        #endregion

        #region Events

        [Description("Upozornuje, ze se hodnota vlastnosti CollectionsIndexCorrection zmenila.")]
        public event EventHandler CollectionsIndexCorrectionChanged;

        [Description("Upozornuje, ze se hodnota vlastnosti ReturnZeroBasedArrays zmenila.")]
        public event EventHandler ReturnZeroBasedArraysChanged;

        [Description("Upozornuje, ze se hodnota vlastnosti CloseApplicationOnDispose zmenila.")]
        public event EventHandler CloseApplicationOnDisposeChanged;

        #endregion

        #region Methods

        [Description("Spousti udalost CollectionsIndexCorrectionChanged.")]
        private void OnCollectionsIndexCorrectionChanged(System.EventArgs e)
        {
            // Copies the delegate before the check, so the handler that is invoked is the same one
            // that was tested for null.
            System.EventHandler ev = CollectionsIndexCorrectionChanged;
            if (ev != null) ev(this, e);
        }

        [Description("Spousti udalost ReturnZeroBasedArraysChanged.")]
        private void OnReturnZeroBasedArraysChanged(System.EventArgs e)
        {
            System.EventHandler ev = ReturnZeroBasedArraysChanged;
            if (ev != null) ev(this, e);
        }

        [Description("Spousti udalost CloseApplicationOnDisposeChanged.")]
        private void OnCloseApplicationOnDisposeChanged(System.EventArgs e)
        {
            System.EventHandler ev = CloseApplicationOnDisposeChanged;
            if (ev != null) ev(this, e);
        }

        [Description("Pretransformuje pole na pole indexovane od 0.")]
        public static System.Array CorrectArrayToZeroBased(System.Array arr)
        {
            if (arr == null) throw new System.ArgumentNullException("arr");

            int[] lengthArr;
            int[] lowerBoundArr;
            int[] targetLowerBoundArr;

            // For each dimension, records its length and lower bound. A 2 by 3 array with lower
            // bounds 1 gives lengths [2,3] and lower bounds [1,1].
            int rank = arr.Rank;

            lengthArr = new int[rank];
            lowerBoundArr = new int[rank];
            targetLowerBoundArr = new int[rank];

            for (int i = 0; i <= rank - 1; i++)
            {
                lengthArr[i] = arr.GetLength(i);
                lowerBoundArr[i] = arr.GetLowerBound(i);
                targetLowerBoundArr[i] = 0;
            }

            // Elements are stored in an object-typed array whatever the source element type.
            System.Array ret = System.Array.CreateInstance(typeof(object), lengthArr, targetLowerBoundArr);

            // Walks every element in order; each index is the source index less its lower bound,
            // so rows stay rows and columns stay columns.
            int[] index = new int[rank];
            int[] sourceIndex = new int[rank];
            // An empty source (Length 0) skips the loop, and the result is empty with the same
            // lengths.
            for (int n = 0; n < arr.Length; n++)
            {
                // Splits n into positions with the last dimension varying fastest. With lengths
                // [2,3] and lower bounds [1,1], n = 4 gives 4 % 3 = 1, then 4 / 3 = 1 and 1 % 2 =
                // 1, so index [1,1] reads source [2,2].
                int rest = n;
                for (int d = rank - 1; d >= 0; d--)
                {
                    index[d] = rest % lengthArr[d];
                    rest /= lengthArr[d];
                    sourceIndex[d] = index[d] + lowerBoundArr[d];
                }
                ret.SetValue(arr.GetValue(sourceIndex), index);
            }

            return ret;
        }

        [Description("Upravi index od uzivatele (vyvojare) na index pro nativni (COM+) kolekci.")]
        public void CorrectCollectionIndex(ref int index)
        {
            // Adds the correction: with CollectionsIndexCorrection 1, index 0 becomes 1, and a
            // negative correction shifts the other way.
            index = index + CollectionsIndexCorrection;
        }

        #endregion
    }
}
