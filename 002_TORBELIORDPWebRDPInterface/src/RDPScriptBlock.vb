' Panel whose outer element is a script tag, so the rendered child content becomes the script
' body.
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Web.UI

''' <summary>
''' Блок скрипт
''' </summary>
<ToolboxData("<{0}:RDPScriptBlock runat=server></{0}:RDPScriptBlock>")> _
Public Class RDPScriptBlock
    Inherits Panel

    ''' <summary>
    ''' Tag Script
    ''' </summary>
    Protected Overrides ReadOnly Property TagKey() As HtmlTextWriterTag
        Get
            ' Panel adds no script-specific attributes, so none are written unless set on the
            ' control.
            Return HtmlTextWriterTag.Script
        End Get
    End Property

End Class
