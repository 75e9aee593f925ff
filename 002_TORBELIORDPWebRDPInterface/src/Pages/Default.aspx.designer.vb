Namespace Pages
Partial Public Class Page_Default

    '''<summary>
    '''ServerListRepeater Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern verschieben Sie die Felddeklaration von der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents ServerListRepeater As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''TxtCtrlTitle Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern verschieben Sie die Felddeklaration von der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents TxtCtrlTitle As Global.TORBELIO.RDPWeb.RDPInterface.TxtCtrl

    '''<summary>
    '''TxtCtrlDesc Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern verschieben Sie die Felddeklaration von der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents TxtCtrlDesc As Global.TORBELIO.RDPWeb.RDPInterface.TxtCtrl

    '''<summary>
    '''imgsrv Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern verschieben Sie die Felddeklaration von der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents imgsrv As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''logonremoteButton Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern verschieben Sie die Felddeklaration von der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents logonremoteButton As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''OpenNewWin Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern verschieben Sie die Felddeklaration von der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents OpenNewWin As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''TxtCtrl12 Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern verschieben Sie die Felddeklaration von der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents TxtCtrl12 As Global.TORBELIO.RDPWeb.RDPInterface.TxtCtrl

    '''<summary>
    '''TxtCtrl1 Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern verschieben Sie die Felddeklaration von der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents TxtCtrl1 As Global.TORBELIO.RDPWeb.RDPInterface.TxtCtrl
End Class
End Namespace
