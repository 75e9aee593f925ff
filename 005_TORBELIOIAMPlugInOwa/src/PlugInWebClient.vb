Imports System.Web
Imports TORBELIO.IAM.ServicePlugin.Interfaces

''' <summary>
''' The control that the portal's plug-in page shows for an OWA access entry: a script that posts
''' the stored user name and password to the stored OWA address, so the user is logged on there.
''' </summary>
Public Class PlugInWebClient
    Inherits PlugInWebControl

    Public Overrides Property DB() As IDataBaseAccess
    Public Overrides Property LCID() As Integer
    Public Overrides Property AccessID() As Integer

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        If AccessID <= 0 Then Return
        Dim item As OwaItem = OwaItem.CreateByAccessID(DB, AccessID)
        If item Is Nothing Then Return
        ' The form is built by the script, as the page's own form may hold this control.
        writer.WriteLine("<script type=""text/javascript"">(function () {")
        writer.WriteLine("var f = document.createElement('form'); f.method = 'post'; f.action = '" & HttpUtility.JavaScriptStringEncode(item.OwaUrl) & "';")
        writer.WriteLine("[['username', '" & HttpUtility.JavaScriptStringEncode(item.UserName) & "'], ['password', '" & HttpUtility.JavaScriptStringEncode(item.Password) & "']].forEach(function (v) {")
        writer.WriteLine("var i = document.createElement('input'); i.type = 'hidden'; i.name = v[0]; i.value = v[1]; f.appendChild(i); });")
        writer.WriteLine("document.body.appendChild(f); f.submit(); })();</script>")
    End Sub
End Class
