' Web server control that renders its tag and attributes as an HTML canvas element.
Imports System.Web.UI
Imports System.Web.UI.WebControls

<ToolboxData("<{0}:RDPCanvas runat=server></{0}:RDPCanvas>")> _
Public Class RDPCanvas
    Inherits WebControl

    Public Sub New()
        MyBase.New("canvas")
    End Sub

End Class
