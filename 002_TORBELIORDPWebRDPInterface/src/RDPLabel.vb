' Web Forms label control that always renders as an HTML label element, instead of the span the
' base Label produces when no associated control is set.
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Web.UI

''' <summary>
''' Label
''' </summary>
<ToolboxData("<{0}:RDPLabel runat=server></{0}:RDPLabel>")> _
Public Class RDPLabel
    Inherits Label

    ''' <summary>
    ''' Бирка
    ''' </summary>
    Protected Overrides ReadOnly Property TagKey() As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Label
        End Get
    End Property

End Class
