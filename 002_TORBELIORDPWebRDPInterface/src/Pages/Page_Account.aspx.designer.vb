Option Strict On
Option Explicit On


Namespace Pages
Partial Public Class Page_Account

    '''<summary>
    '''TxtLogonDesc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected TxtLogonDesc As Global.TORBELIO.RDPWeb.RDPInterface.TxtCtrl

    '''<summary>
    '''TxtValueName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TxtValueName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''TxtValueCompany control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TxtValueCompany As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''TxtValueEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TxtValueEmail As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''TxtValueUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TxtValueUser As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''passpanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents passpanel As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''TxtCtrlDesc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TxtCtrlDesc As Global.TORBELIO.RDPWeb.RDPInterface.TxtCtrl

    '''<summary>
    '''TxtPassword control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TxtPassword As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TxtPasswordRetry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TxtPasswordRetry As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''SaveButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SaveButton As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ErrorText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ErrorText As Global.TORBELIO.RDPWeb.RDPInterface.RDPPanel

    '''<summary>
    '''ErrorTextTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ErrorTextTitle As Global.TORBELIO.RDPWeb.RDPInterface.TxtCtrl

    '''<summary>
    '''ErrorTextDesc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ErrorTextDesc As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ErrorImg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ErrorImg As Global.System.Web.UI.WebControls.Image
End Class
End Namespace
