Option Strict On
Option Explicit On

Namespace Pages
Partial Public Class Page_Remote

    '''<summary>
    '''serverIdlabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents serverIdlabel As Global.TORBELIO.RDPWeb.RDPInterface.RDPDivLabel

    '''<summary>
    '''progIdlabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents progIdlabel As Global.TORBELIO.RDPWeb.RDPInterface.RDPDivLabel

    '''<summary>
    '''nameIdlabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents nameIdlabel As Global.TORBELIO.RDPWeb.RDPInterface.RDPDivLabel

    '''<summary>
    '''RDPMenu control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RDPMenu As Global.TORBELIO.RDPWeb.RDPInterface.RDPDropdownMenu

    '''<summary>
    '''remoteviewer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents remoteviewer As Global.TORBELIO.RDPWeb.RDPInterface.RDPWebViewer
End Class
End Namespace
