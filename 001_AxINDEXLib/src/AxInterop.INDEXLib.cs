#pragma warning disable 1591

namespace AxINDEXLib {
    /// <summary>
    /// Recieves Events from the Componenet and forwards them to the AxINDEXLib.AxIndex Component.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public class AxIndexEventMulticaster : INDEXLib._DIndexEvents {
        
        /// <summary>
        /// Set only by the constructor and used by every callback, so a null parent makes each
        /// callback throw NullReferenceException.
        /// </summary>
        private AxIndex parent;
        
        public AxIndexEventMulticaster(AxIndex parent) {
            this.parent = parent;
        }
        
        public virtual void TypeChanged() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnTypeChanged(parent, e);
        }
        
        public virtual void FieldValueChanged() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnFieldValueChanged(parent, e);
        }
        
        public virtual void TypeSelected() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnTypeSelected(parent, e);
        }
        
        public virtual void TabPageSelected() {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnTabPageSelected(parent, e);
        }
        
        public virtual void ShowNLSDialog(int lFieldID) {
            // Unlike the other callbacks, this one passes its field ID into the args object for
            // handlers.
            _DIndexEvents_ShowNLSDialogEvent e = new _DIndexEvents_ShowNLSDialogEvent(lFieldID);
            parent.RaiseOnShowNLSDialog(parent, e);
        }
    }
}
#pragma warning restore 1591
