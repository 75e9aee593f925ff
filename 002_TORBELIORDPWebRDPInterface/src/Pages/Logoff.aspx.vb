' Logs the user off when the page loads. The stored cookie data is rewritten with an empty user ID
' and zero lifetime, then the current session and its session-server entry are cleared before
' redirecting to the start page.
Imports TORBELIO.Terminal.TerminalData
Imports TORBELIO.Compressor
Imports TORBELIO.RDPWeb.RessourceData
Imports TORBELIO.RDPNET
Namespace Pages
Public Class Page_Logoff
    Inherits IXRORIOPage

    Private Sub Page_Load1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim c As New Session.CookieRealData(Context)
        c.Load()

        c.Data.UserID = Guid.Empty.ToString("N")
        c.Data.CookieLiveTime = 0
        c.Save()

        If CurrentSession IsNot Nothing Then
            CurrentSession.Clear(Request)
        End If
        If Session("SessionID") IsNot Nothing Then
            SessionServer.DeleteSession(Session("SessionID"))
            Session("SessionID") = Nothing
        End If

        Response.Redirect("~/default.aspx")

    End Sub


End Class
End Namespace
