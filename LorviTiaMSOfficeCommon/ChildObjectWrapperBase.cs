/*
 * Wraps a native object that belongs to a root wrapper. The constructor adds the new wrapper to
 * the root's ChildObjects list, so disposing the root also disposes it. DisposeInternal runs the
 * base disposal first and then removes the wrapper from that list.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace LorviTia.MSOffice.Common
{
    public class ChildObjectWrapperBase : WrapperBase
    {
        RootObjectWrapperBase m_RootObject;

        #region Constructors

        [Description("Construcotr.")]
        public ChildObjectWrapperBase([Description("Native (COM+) object.")]object nativeObject, RootObjectWrapperBase rootObject) : base(nativeObject)
        {
            // A root is required, because the list it holds is where the child is registered.
            if (rootObject == null) throw new ArgumentNullException("rootObject");
            m_RootObject = rootObject;
            rootObject.ChildObjects.Add(this);
        }

        #endregion

        #region Properties

        protected internal RootObjectWrapperBase RootObject
        {
            get { return m_RootObject; }
        }

        #endregion

        #region Overriden methods

        protected override void DisposeInternal()
        {
            base.DisposeInternal();
            RootObjectWrapperBase root = m_RootObject;
            // Clearing the reference before removal means a second call finds null and skips the
            // removal.
            m_RootObject = null;
            if (root != null) root.ChildObjects.Remove(this);
        }

        #endregion
    }
}
