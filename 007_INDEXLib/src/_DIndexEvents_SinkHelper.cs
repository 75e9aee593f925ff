#pragma warning disable 1591

namespace INDEXLib
{
    
    
    /// <summary>
    /// The interface wrapper class for the COM event '_DIndexEvents'.
    /// </summary>
    [System.Runtime.InteropServices.TypeLibTypeAttribute(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public sealed class _DIndexEvents_SinkHelper : _DIndexEvents
    {
        /// <summary>
        /// Delegate to wrap method 'Index.TypeChanged'.
        /// </summary>
        public _DIndexEvents_TypeChangedEventHandler m_TypeChangedDelegate;
        
        /// <summary>
        /// Delegate to wrap method 'Index.FieldValueChanged'.
        /// </summary>
        public _DIndexEvents_FieldValueChangedEventHandler m_FieldValueChangedDelegate;
        
        /// <summary>
        /// Delegate to wrap method 'Index.TypeSelected'.
        /// </summary>
        public _DIndexEvents_TypeSelectedEventHandler m_TypeSelectedDelegate;
        
        /// <summary>
        /// Delegate to wrap method 'Index.TabPageSelected'.
        /// </summary>
        public _DIndexEvents_TabPageSelectedEventHandler m_TabPageSelectedDelegate;
        
        /// <summary>
        /// Delegate to wrap method 'Index.ShowNLSDialog'.
        /// </summary>
        public _DIndexEvents_ShowNLSDialogEventHandler m_ShowNLSDialogDelegate;
        
        /// <summary>
        /// The cookie value obtained when attaching/detaching from the COM event source.
        /// </summary>
        public int m_dwCookie;
        
        /// <summary>
        /// Created with no handlers and a zero cookie; the delegate fields are public so the owning
        /// event wrapper can set them and record the cookie it gets on attach.
        /// </summary>
        internal _DIndexEvents_SinkHelper()
        {
            // Zero means not yet attached to the COM event source; the cookie from attaching must
            // be kept here so the same sink can later be detached.
            this.m_dwCookie = 0;
            this.m_TypeChangedDelegate = null;
            this.m_FieldValueChangedDelegate = null;
            this.m_TypeSelectedDelegate = null;
            this.m_TabPageSelectedDelegate = null;
            this.m_ShowNLSDialogDelegate = null;
        }
        
        /// <summary>
        /// Called by the control through the _DIndexEvents interface; with no handler assigned the
        /// notification is dropped silently rather than throwing.
        /// </summary>
        public void TypeChanged()
        {
            // Each delegate is null until a handler is assigned, so every relay checks before
            // invoking.
            if ((this.m_TypeChangedDelegate != null))
            {
                this.m_TypeChangedDelegate();
            }
        }

        public void FieldValueChanged()
        {
            if ((this.m_FieldValueChangedDelegate != null))
            {
                this.m_FieldValueChangedDelegate();
            }
        }

        public void TypeSelected()
        {
            if ((this.m_TypeSelectedDelegate != null))
            {
                this.m_TypeSelectedDelegate();
            }
        }

        public void TabPageSelected()
        {
            if ((this.m_TabPageSelectedDelegate != null))
            {
                this.m_TabPageSelectedDelegate();
            }
        }

        /// <summary>
        /// The int argument is passed through to the handler unchanged; nothing here checks its
        /// range.
        /// </summary>
        public void ShowNLSDialog(int a)
        {
            if ((this.m_ShowNLSDialogDelegate != null))
            {
                this.m_ShowNLSDialogDelegate(a);
            }
        }
    }
}

#pragma warning restore 1591
