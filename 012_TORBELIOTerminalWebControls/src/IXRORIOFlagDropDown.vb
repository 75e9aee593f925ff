' Draws a drop-down list inside a relatively positioned div and follows it with a flag image for
' CurrentEditLCID. The image path is built from FlagPath and FlagFileNameTemplate.
Imports System.Web.UI.WebControls

Public Class IXRORIOFlagDropDown
    Inherits DropDownList
    Private _FlagPath As String = "images/flags/"
    Private _FlagFileNameTemplate As String = "flag_{0}.png"
    Public Property CurrentEditLCID() As Integer
        Get
            ' The first read without a stored value pins the current thread culture's LCID into
            ' ViewState, so later reads and postbacks keep that LCID.
            If Me.ViewState("CurrentEditLCID") Is Nothing Then Me.ViewState("CurrentEditLCID") = System.Threading.Thread.CurrentThread.CurrentCulture.LCID
            Return CType(Me.ViewState("CurrentEditLCID"), Integer)
        End Get
        Set(ByVal value As Integer)
            ' Zero or negative values are ignored, and the earlier LCID stays in place.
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

        ' The template gets the LCID as {0}, so with the defaults an LCID of 1033 gives src
        ' images/flags/flag_1033.png. The title is what GetString returns for key
        ' IXRORIOFlagTextBox_ToolTip with that LCID.
        writer.Write("<img style=""position:relative;top:0px;left:2px;"" src=""" + _FlagPath + String.Format(_FlagFileNameTemplate, CurrentEditLCID) + """  title=""" + resource.GetString("IXRORIOFlagTextBox_ToolTip", CurrentEditLCID) + """  border=""0"" /></div>")
    End Sub
End Class
