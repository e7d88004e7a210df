/*
 * Static helpers that unwrap a value into its native object and force garbage collection.
 */
using System;
using System.ComponentModel;

namespace LorviTia.MSOffice.Common
{
    [Description("Contains helper static (shared) members for working with wrapper objects.")]
    public class WrapperHelper
    {
        #region Static methods

        [Description("Is specidifed object implements interface 'IWrapper' then returns result of 'GetWrappedObject()' calling. Otherwise return specified object.")]
        public static object GetWrappedObjectIfCan(object obj)
        {
            // Null passes through unchanged. An IWrapper gives its native object, and any other
            // value is returned as is.
            if (obj == null) return null;

            if (obj is IWrapper)
            {
                IWrapper wrapper = (IWrapper)obj;
                return wrapper.GetWrappedObject();
            }
            else
            {
                return obj;
            }
        }

        #endregion

        public static void GCCollect()
        {
            // Waits for finalizers and collects, twice over, so objects released by the first
            // round's finalizers are reclaimed in the second.
            System.GC.WaitForPendingFinalizers();
            System.GC.Collect();
            System.GC.WaitForPendingFinalizers();
            System.GC.Collect();
        }
    }
}
