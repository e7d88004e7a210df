/*
 * Base for wrappers of native collections that are reached by late binding. Count and the indexer
 * call the native object by member name. The indexer first shifts the caller's index through
 * WrapperSettings, then fetches Item and passes the native result to the subclass's WrapItem.
 */
using System;
using System.ComponentModel;
using Microsoft.VisualBasic.CompilerServices;

namespace LorviTia.MSOffice.Common
{
    [Description("Bazova trida pro wrapper tridy kolekci.")]
    public abstract class CollectionWrapperBase : ChildObjectWrapperBase
    {
        #region Constructors

        [Description("Konstruktor.")]
        protected CollectionWrapperBase([Description("Nativni (COM+) objekt.")]object nativeCollection, RootObjectWrapperBase rootObject) : base(nativeCollection, rootObject)
        {
        }

        #endregion

        #region Methods

        [Description("Vrati wrapper objekt pro nativni (COM+) objekt.")]
        protected abstract IWrapper WrapItem([Description("Nativni (COM+) objekt.")]object nativeItem);

        [Description("Upravi hodnotu indexu podle nastaveni v singelton objektu tridy WrapperSettings.")]
        internal static void CorrectIndex([Description("Index polozky v kolekci.")]ref int index)
        {
            WrapperSettings.Default.CorrectCollectionIndex(ref index);
        }

        #endregion

        #region Properties

        [Description("Pocet zaznamu.")]
        public int Count
        {
            // Returns the native count converted to int, with no index correction applied.
            get { return Conversions.ToInteger(NewLateBinding.LateGet(WrappedObject, null, "Count", new object[] {}, null, null, null)); }
        }

        [Description("Poskytuje pristup k polozkam pres indexer.")]
        public IWrapper this[int index]
        {
            get
            {
                // With CollectionsIndexCorrection set to 1, a caller's index 0 becomes 1, which is
                // the first item of a collection numbered from 1.
                CorrectIndex(ref index);

                object[] args = new object[] {index};
                // Asks the late binder to report whether Item changed its argument by reference.
                // If it did, the new value is read back into index below.
                bool[] copyBack = new bool[] {true};

                object nativeItem = NewLateBinding.LateGet(WrappedObject, null, "Item", args, null, null, copyBack);

                if (copyBack[0]) index = (int)Conversions.ChangeType(args[0], typeof(int));

                // Each call creates a new wrapper through WrapItem.
                return WrapItem(nativeItem);
            }
        }

        #endregion
    }
}
