Option Strict On
Option Explicit On

Namespace Pages
Partial Public Class VELDATECMasterPage


    '''<summary>
    '''TitleText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TitleText As Global.TORBELIO.RDPWeb.RDPInterface.TxtCtrl

    '''<summary>
    '''Server_Control control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Server_Control As Global.TORBELIO.RDPWeb.RDPInterface.ServerControl
End Class
End Namespace
