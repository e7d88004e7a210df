/*
 * Wraps a late-bound application object and sends it the native Quit either on an explicit Quit()
 * or during disposal. Quit() calls Quit on the object, sets the flag and then disposes.
 * DisposeInternal sends Quit only while the flag is still false, and passes false so that it does
 * not call Dispose again.
 */
using System.ComponentModel;
using Microsoft.VisualBasic.CompilerServices;

namespace LorviTia.MSOffice.Common
{
    public class ApplicationWrapperBase : RootObjectWrapperBase
    {
        bool m_QuitCalled = false;

        #region Constructors

        [Description("Construcotr.")]
        public ApplicationWrapperBase([Description("Native (COM+) object.")]object nativeObject) : base(nativeObject)
        {
        }

        #endregion

        #region Properties

        public bool QuitCalled
        {
            get { return m_QuitCalled; }
        }

        #endregion

        #region Methods

        void Quit(bool callDispose)
        {
            object o = WrappedObject;
            // With no wrapped object, the late-bound call is skipped but the flag is still set.
            if (o != null) NewLateBinding.LateCall(o, null, "Quit", new object[] {}, null, null, null, true);
            m_QuitCalled = true;
            // False when called from DisposeInternal, which is already inside disposal.
            if (callDispose) Dispose();
        }

        public void Quit()
        {
            Quit(true);
        }

        #endregion

        #region Overriden methods

        protected override void DisposeInternal()
        {
            if (m_QuitCalled == false) Quit(false);

            base.DisposeInternal();
        }

        #endregion
    }
}
