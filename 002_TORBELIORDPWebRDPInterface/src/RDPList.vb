' Web control whose outer element is a div, with no added behavior.
Imports System.Web.UI.WebControls
Imports System.Web.UI

<ToolboxData("<{0}:RDPList runat=server></{0}:RDPList>")> Public Class RDPList
    Inherits WebControl


    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Div)
    End Sub

End Class
