' Panel that renders as a div whose body is always the content of RDPMsg.Msg_0840, whatever child
' controls it holds.
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Web.UI

<ToolboxData("<{0}:RDPNotifyPanel runat=server></{0}:RDPNotifyPanel>")> _
Public Class RDPNotifyPanel
    Inherits Panel


    Protected Overrides ReadOnly Property TagKey() As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Div
        End Get
    End Property

    Protected Overrides Sub RenderChildren(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' Writes only this value and skips the base call, so declared child controls are never
        ' rendered.
        writer.Write(RDPMsg.Msg_0840)
    End Sub

End Class
