' Label server control that renders as a div instead of the span a Label uses by default.
Imports System.Web.UI
Imports System.Web.UI.WebControls


<ToolboxData("<{0}:RDPDivLabel runat=server></{0}:RDPDivLabel>")> _
Public Class RDPDivLabel
    Inherits Label

    Protected Overloads Overrides ReadOnly Property TagKey() As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Div
        End Get
    End Property

End Class
