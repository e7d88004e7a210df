using System;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace LorviTia.MSOffice.Common
{
    /// <summary>
    /// Holds the native object of a wrapper and lets go of it when the wrapper is disposed.
    /// </summary>
    [Description("Bazova trida pro wrapper tridy.")]
    public class WrapperBase : IWrapper, IDisposable
    {
        object m_WrappedObject;

        bool m_Disposed = false;

        #region Constructors

        [Description("Konstruktor.")]
        public WrapperBase([Description("Nativni (COM+) objekt.")]object nativeObject)
        {
            m_WrappedObject = nativeObject;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Typed object, so derived VB classes bind to its members late; null after dispose.
        /// </summary>
        [Description("Nativni (COM+) objekt.")]
        protected object WrappedObject
        {
            get { return m_WrappedObject; }
        }

        #endregion

        #region Methods

        [Description("Vrati nativni (COM+) objekt.")]
        public object GetWrappedObject()
        {
            return m_WrappedObject;
        }

        /// <summary>
        /// Runs DisposeInternal once; later calls do nothing.
        /// </summary>
        public void Dispose()
        {
            if (m_Disposed) return;
            m_Disposed = true;
            DisposeInternal();
        }

        [Description("Uvolni nativni (COM+) objekt.")]
        protected virtual void DisposeInternal()
        {
            object o = m_WrappedObject;
            m_WrappedObject = null;
            // Only a COM object has a reference count to release; other objects are just dropped.
            if (o != null && Marshal.IsComObject(o)) Marshal.ReleaseComObject(o);
        }

        #endregion
    }
}
