Imports System.Web
Imports System.Text

Namespace Pages
Public Class Page_RDPWorkerScript

    ''' <summary>
    ''' Builds a JavaScript snippet as text; the output depends on the request URL or the
    ''' BaseAddress setting, and Lcid is not read here.
    ''' </summary>
    Friend Shared Function GenerateScript(ByVal Context As System.Web.HttpContext, ByVal Lcid As Integer) As String
        Dim m As New StringBuilder

        Dim urlroot As String

        ' An empty or absent BaseAddress setting falls back to the current request's host and
        ' application path.
        If String.IsNullOrEmpty(System.Configuration.ConfigurationManager.AppSettings("BaseAddress")) = True Then
            Dim CleanBase As String = Context.Request.Url.GetLeftPart(UriPartial.Authority)
            urlroot = CleanBase & Context.Request.ApplicationPath
        Else
            urlroot = System.Configuration.ConfigurationManager.AppSettings("BaseAddress")
        End If


        If Context IsNot Nothing Then
            ' Announces the URL root before any navigation or auth message.
            m.AppendLine("postMessage({eventname:'WebAppInit', urlroot:""" & urlroot & """}, '*');")

            Dim ClientScript As String = ""
            'webkit
            m.AppendLine("if (self == top) {")
            m.AppendLine("  if (location.href.indexOf('cid=')>0) {")
            m.AppendLine("  document.addEventListener('DOMContentLoaded', function() {")
            ' ClientScript is empty here, so the target resolves to /AppWelcome.aspx at the site
            ' root, not under urlroot.
            m.AppendLine("        location.href = '" & ClientScript & "/AppWelcome.aspx';")
            m.AppendLine("  }, false);")
            m.AppendLine(" } else if (location.pathname.toLowerCase().indexOf('/default.aspx') < 0) {")
            m.AppendLine("  document.addEventListener('DOMContentLoaded', function() {")
            m.AppendLine("        location.href = '" & urlroot & "/default.aspx';")
            m.AppendLine("  }, false);")
            m.AppendLine(" }")
            m.AppendLine("} else {")
            ' Inside a frame: polls every 10 ms until body exists, then posts everything after
            ' cid= as WebAppAuth. Without cid the body shows a failure text.
            m.AppendLine("  function setIframe() {")
            m.AppendLine("      if (typeof(document.body) != 'object') {")
            m.AppendLine("          setTimeout(setIframe, 10);")
            m.AppendLine("      } else {")
            m.AppendLine("          if (location.href.indexOf('cid=')>0) {")
            ' For ...?cid=abc&x=1 the offset plus 4 skips "cid=", so cid becomes "abc&x=1",
            ' everything after the marker.
            m.AppendLine("              postMessage({eventname:'WebAppAuth', cid:location.href.substr(location.href.indexOf('cid=')+4)}, '*');")
            m.AppendLine("          } else {")
            m.AppendLine("              document.body.innerHTML = 'authentication failed';")
            m.AppendLine("          }")
            m.AppendLine("      }")
            m.AppendLine("  }")
            m.AppendLine("  setTimeout(setIframe, 10);")
            m.AppendLine("}")
        End If

        Return m.ToString
    End Function

End Class
End Namespace
