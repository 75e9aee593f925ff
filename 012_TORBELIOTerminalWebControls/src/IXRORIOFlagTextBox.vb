' Renders a text box the same way as the flag drop-down: wrapped in a relatively positioned div
' and followed by a flag image for CurrentEditLCID.
Imports System.Web.UI.WebControls

Public Class IXRORIOFlagTextBox
    Inherits TextBox
    Private _FlagPath As String = "images/flags/"
    Private _FlagFileNameTemplate As String = "flag_{0}.png"
    Public Property CurrentEditLCID() As Integer
        Get
            ' The first read pins the current thread culture's LCID into ViewState, so the flag
            ' stays the same across postbacks.
            If Me.ViewState("CurrentEditLCID") Is Nothing Then Me.ViewState("CurrentEditLCID") = System.Threading.Thread.CurrentThread.CurrentCulture.LCID
            Return CType(Me.ViewState("CurrentEditLCID"), Integer)
        End Get
        Set(ByVal value As Integer)
            ' Values of zero or less are ignored.
            If value > 0 Then Me.ViewState("CurrentEditLCID") = value
        End Set
    End Property
    Public Property FlagFileNameTemplate() As String
        Get
            Return _FlagFileNameTemplate
        End Get
        Set(ByVal value As String)
            _FlagFileNameTemplate = value
        End Set
    End Property
    Public Property FlagPath() As String
        Get
            Return _FlagPath
        End Get
        Set(ByVal value As String)
            _FlagPath = value
        End Set
    End Property
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        Dim resource As New SR

        writer.Write("<div style=""position:relative"">")
        MyBase.Render(writer)

        ' FlagPath plus the template formatted with the LCID forms the image source, for example
        ' images/flags/flag_1033.png for 1033. The tooltip comes from GetString with key
        ' IXRORIOFlagTextBox_ToolTip and that LCID.
        writer.Write("<img style=""position:relative;top:0px;left:2px;"" src=""" + _FlagPath + String.Format(_FlagFileNameTemplate, CurrentEditLCID) + """  title=""" + resource.GetString("IXRORIOFlagTextBox_ToolTip", CurrentEditLCID) + """  border=""0"" /></div>")
    End Sub
End Class
