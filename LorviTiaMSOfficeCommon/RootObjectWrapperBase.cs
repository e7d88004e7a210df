/*
 * Root wrapper that owns the list of its child wrappers; ChildObjectWrapperBase's constructor adds
 * to this list. Disposal disposes the children from last to first, clears the list and then runs
 * the base disposal.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace LorviTia.MSOffice.Common
{
    public class RootObjectWrapperBase : WrapperBase
    {
        List<IDisposable> m_ChildObjects;

        #region Constructors

        [Description("Construcotr.")]
        public RootObjectWrapperBase([Description("Native (COM+) object.")]object nativeObject) : base(nativeObject)
        {
            m_ChildObjects = new List<IDisposable>();
        }

        #endregion

        #region Properties

        protected internal List<IDisposable> ChildObjects
        {
            get { return m_ChildObjects; }
        }

        #endregion

        #region Overrides

        protected override void DisposeInternal()
        {
            IDisposable childObject;
            // Runs backwards because a child's DisposeInternal removes that child from this list.
            // Going forward would skip the item shifted into the freed slot.
            for (int i = m_ChildObjects.Count - 1; i >= 0; i--)
            {
                childObject = m_ChildObjects[i];
                if (childObject != null) childObject.Dispose();
            }
            m_ChildObjects.Clear();

            base.DisposeInternal();
        }
        
        #endregion
    }
}
