/*
 * Gives helpers such as WrapperHelper.GetWrappedObjectIfCan access to the native object behind a
 * wrapper.
 */
using System.ComponentModel;

namespace LorviTia.MSOffice.Common
{
    [Description("Rozhrani pro wrapper tridy.")]
    public interface IWrapper
    {
        #region Methods

        [Description("Vrati nativni (COM+) objekt.")]
        object GetWrappedObject();

        #endregion
    }
}
