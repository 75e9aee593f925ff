Option Strict On
Option Explicit On

Namespace Pages
Partial Public Class Page_Help

    '''<summary>
    '''TxtLogonDesc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected TxtLogonDesc As Global.TORBELIO.RDPWeb.RDPInterface.TxtCtrl

    '''<summary>
    '''LogonServer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LogonServer As Global.TORBELIO.RDPWeb.RDPInterface.TxtCtrl

    '''<summary>
    '''Contentpanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected Contentpanel As Global.TORBELIO.RDPWeb.RDPInterface.RDPPanel
End Class
End Namespace
