' Web Forms panel that renders as a div, fixing the outer tag through TagKey.
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Web.UI


''' <summary>
''' Панель
''' </summary>
<ToolboxData("<{0}:RDPPanel runat=server></{0}:RDPPanel>")> _
Public Class RDPPanel
    Inherits Panel
    Protected Overrides ReadOnly Property TagKey() As HtmlTextWriterTag
        Get
            ' Subclasses that override TagKey can change the emitted element.
            Return HtmlTextWriterTag.Div
        End Get
    End Property
End Class
