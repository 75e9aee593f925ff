' Required-field validator that keeps the base check (input must differ from InitialValue) but
' renders its message in a block-level div instead of a span.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Валидатор обязательности поля
''' </summary>
<ToolboxData("<{0}:RDPRequiredFieldvalidator runat=server></{0}:RDPRequiredFieldvalidator>")> _
Public Class RDPRequiredFieldvalidator
    Inherits RequiredFieldValidator


    ''' <summary>
    ''' Div
    ''' </summary>
    Protected Overrides ReadOnly Property TagKey() As HtmlTextWriterTag
        Get
            ' Changes only the outer element; the client validation script still locates it by its
            ' client id.
            Return HtmlTextWriterTag.Div
        End Get
    End Property

End Class
