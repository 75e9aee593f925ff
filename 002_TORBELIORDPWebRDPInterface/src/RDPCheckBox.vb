' Check box server control whose TagKey reports a div, so rendering based on the tag key uses div.
Imports System.Web.UI
Imports System.Web.UI.WebControls

<ToolboxData("<{0}:RDPCheckBox runat=server></{0}:RDPCheckBox>")> _
Public Class RDPCheckBox
    Inherits CheckBox

    Protected Overloads Overrides ReadOnly Property TagKey() As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Div
        End Get
    End Property

End Class
