// Windows Forms host of the Index ActiveX control, declared from what AxIndexEventMulticaster calls.
// The control (registered OCX) is not here; creating the host needs it.
namespace AxINDEXLib {

    [System.Windows.Forms.AxHost.ClsidAttribute("{b3752156-89bd-11d2-b1dd-00104b06a13d}")]
    public class AxIndex : System.Windows.Forms.AxHost {

        private AxIndexEventMulticaster eventMulticaster;

        private System.Windows.Forms.AxHost.ConnectionPointCookie cookie;

        public AxIndex() : base("b3752156-89bd-11d2-b1dd-00104b06a13d") {
        }

        public event System.EventHandler TypeChanged;

        public event System.EventHandler FieldValueChanged;

        public event System.EventHandler TypeSelected;

        public event System.EventHandler TabPageSelected;

        public event _DIndexEvents_ShowNLSDialogEventHandler ShowNLSDialog;

        protected override void CreateSink() {
            this.eventMulticaster = new AxIndexEventMulticaster(this);
            this.cookie = new System.Windows.Forms.AxHost.ConnectionPointCookie(this.GetOcx(), this.eventMulticaster, typeof(INDEXLib._DIndexEvents));
        }

        protected override void DetachSink() {
            if (this.cookie != null) {
                this.cookie.Disconnect();
            }
        }

        internal void RaiseOnTypeChanged(object sender, System.EventArgs e) {
            if (this.TypeChanged != null) {
                this.TypeChanged(sender, e);
            }
        }

        internal void RaiseOnFieldValueChanged(object sender, System.EventArgs e) {
            if (this.FieldValueChanged != null) {
                this.FieldValueChanged(sender, e);
            }
        }

        internal void RaiseOnTypeSelected(object sender, System.EventArgs e) {
            if (this.TypeSelected != null) {
                this.TypeSelected(sender, e);
            }
        }

        internal void RaiseOnTabPageSelected(object sender, System.EventArgs e) {
            if (this.TabPageSelected != null) {
                this.TabPageSelected(sender, e);
            }
        }

        internal void RaiseOnShowNLSDialog(object sender, _DIndexEvents_ShowNLSDialogEvent e) {
            if (this.ShowNLSDialog != null) {
                this.ShowNLSDialog(sender, e);
            }
        }
    }

    public delegate void _DIndexEvents_ShowNLSDialogEventHandler(object sender, _DIndexEvents_ShowNLSDialogEvent e);

    public class _DIndexEvents_ShowNLSDialogEvent {

        public int lFieldID;

        public _DIndexEvents_ShowNLSDialogEvent(int lFieldID) {
            this.lFieldID = lFieldID;
        }
    }
}
