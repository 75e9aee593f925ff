Imports System.IO
Imports System.Reflection
Imports System.Web
Imports TORBELIO.RDPWeb.RDPInterface
Imports TORBELIO.RDPWeb.RDPInterface.Pages
Imports TORBELIO.Terminal.TerminalData
Imports Xunit

<CollectionDefinition("Portal")>
Public Class PortalCollection
    Implements ICollectionFixture(Of PortalHost)
End Class

<Collection("Portal")>
Public Class PortalTests
    Private ReadOnly _Host As PortalHost

    Public Sub New(ByVal host As PortalHost)
        _Host = host
    End Sub

    Private Shared Function LogOn(ByVal name As String, ByVal password As String, Optional ByVal store As Boolean = False) As UserAuth
        HttpContext.Current = Nothing
        Dim auth As New UserAuth()
        auth.LogOn(PortalHost.NewRequest("login.aspx"), name, password, store, 3, 5)
        Return auth
    End Function

    <Fact>
    Public Sub LogOnAcceptsTheRightPasswordAndRefusesAWrongOne()
        PortalHost.NewUser("anna", "secret")
        Dim auth As UserAuth = LogOn("anna", "secret")
        Assert.Equal(0, auth.LogonDeniedCode)
        Assert.Equal("anna", auth.LogonUserData.NumberUser)
        Assert.False(String.IsNullOrEmpty(auth.CurrentSession.InternalSessionID))
        Assert.Equal(2, LogOn("anna", "wrong").LogonDeniedCode)
        Assert.Equal(1, LogOn("nobody", "secret").LogonDeniedCode)
        ' The right password after a wrong one on the same page fills the session.
        Dim retry As UserAuth = LogOn("anna", "wrong")
        Assert.True(retry.LogOn(PortalHost.NewRequest("login.aspx"), "anna", "secret", False, 3, 5))
        Assert.Equal("anna", retry.LogonUserData.NumberUser)
    End Sub

    <Fact>
    Public Sub LogOnRefusesLockedAndDisabledUsersAndOutsideTheAllowedTimes()
        Dim user As TerminalUser = PortalHost.NewUser("bert", "secret")
        For i As Integer = 1 To 3
            LogOn("bert", "wrong")
        Next
        Assert.Equal(10, LogOn("bert", "secret").LogonDeniedCode)
        user = PortalHost.NewUser("carl", "secret")
        user.Enabled = False
        user.Save()
        Assert.Equal(3, LogOn("carl", "secret").LogonDeniedCode)
        user = PortalHost.NewUser("dora", "secret")
        user.EndAtDate = Date.Today.AddDays(-1)
        user.Save()
        Assert.Equal(6, LogOn("dora", "secret").LogonDeniedCode)
        user = PortalHost.NewUser("emil", "secret")
        user.DayStartHour = 23
        user.DayStartMinute = 59
        user.Save()
        Assert.Equal(7, LogOn("emil", "secret").LogonDeniedCode)
    End Sub

    <Fact>
    Public Sub RememberMeCookieLogsOnAgainAndLogoffClearsIt()
        PortalHost.NewUser("fritz", "secret")
        HttpContext.Current = Nothing
        Dim auth As New UserAuth()
        Dim first As HttpContext = PortalHost.NewRequest("login.aspx")
        Assert.True(auth.LogOn(first, "fritz", "secret", True, 3, 5))
        Dim cookie As HttpCookie = first.Response.Cookies(0)
        Assert.Equal("/", cookie.Path)
        Assert.True(cookie.Expires > Date.Now.AddDays(1))

        HttpContext.Current = Nothing
        Dim later As New UserAuth()
        Dim again As HttpContext = PortalHost.NewRequest("default.aspx", cookie)
        later.UserSetupID = New VELDATECMasterPage().CurrentLogonSetupID
        Assert.True(later.IsLogOn())
        Assert.Equal("fritz", later.UserName)

        Call New Page_Logoff().ProcessRequest(again)
        Assert.Equal("/default.aspx", again.Response.RedirectLocation)
        Dim cleared As HttpContext = PortalHost.NewRequest("default.aspx", again.Response.Cookies(0))
        Assert.Equal(Guid.Empty, New VELDATECMasterPage().CurrentLogonSetupID)
    End Sub

    <Fact>
    Public Sub MailedTokenFinishesTheLogOn()
        Dim user As TerminalUser = PortalHost.NewUser("jana", "secret")
        Assert.True(user.SaveToken("ABCD1234"))
        HttpContext.Current = Nothing
        Dim auth As New UserAuth()
        ' As the master page sets them from the cookie and from the session that waits for the token.
        auth.UserSetupID = user.SetupID
        auth.Waittoken = 1
        Assert.True(auth.LogonToken(PortalHost.NewRequest("login.aspx"), "abcd1234"))
        Assert.True(auth.IsLogOn())
    End Sub

    <Fact>
    Public Sub PasswordChangeAsTheAccountPageSavesIt()
        PortalHost.NewUser("gina", "secret")
        Dim auth As UserAuth = LogOn("gina", "secret")
        Assert.True(auth.IsPasswordChangeAllowed())
        Assert.True(VELDATECMasterPage.TermSettings.UserPasswordChange)
        auth.LogonUserData.Password = "Newer1"
        auth.LogonUserData.Save()
        Assert.Equal(2, LogOn("gina", "secret").LogonDeniedCode)
        Assert.Equal(0, LogOn("gina", "Newer1").LogonDeniedCode)
    End Sub

    <Fact>
    Public Sub ForgottenPasswordMailReachesTheSink()
        Dim user As TerminalUser = PortalHost.NewUser("hans", "secret")
        PortalHost.NewRequest("passwordforgot.aspx")
        Dim page As New Page_SendPass()
        Assert.False(GlobalFunc.CheckForMailSQLInjection("hans@example.org"))
        Assert.True(CBool(GetType(Page_SendPass).GetMethod("SendInternalPasswordMail", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(page, {user})))
        Dim mail = _Host.Sink.Mails.Find(Function(m) m.Recipients.Contains("hans@example.org"))
        Assert.NotNull(mail)
        Assert.Contains("is: secret", mail.Data)
    End Sub
    <Fact>
    Public Sub LogOnIsDeniedOnceTheTrialHasRunOut()
        PortalHost.NewUser("ida", "secret")
        Assert.Equal(0, LogOn("ida", "secret").LogonDeniedCode)
        Dim store As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TORBELIO", "Licensing", "YOUR-LICENSE-KEY.lic")
        Dim kept As String = File.ReadAllText(store)
        File.WriteAllText(store, "FirstStart=" & Date.Today.AddDays(-31).ToString("yyyy-MM-dd") & vbLf)
        Try
            Assert.Equal(23, LogOn("ida", "secret").LogonDeniedCode)
        Finally
            File.WriteAllText(store, kept)
        End Try
    End Sub

    Private Class AgentRequest
        Inherits Hosting.SimpleWorkerRequest
        Private ReadOnly _Agent As String
        Private ReadOnly _Languages As String
        Public Sub New(ByVal agent As String, Optional ByVal languages As String = Nothing)
            MyBase.New("default.aspx", "", New StringWriter())
            _Agent = agent
            _Languages = languages
        End Sub
        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            If index = HeaderUserAgent Then Return _Agent
            If index = HeaderAcceptLanguage Then Return _Languages
            Return MyBase.GetKnownRequestHeader(index)
        End Function
    End Class

    <Fact>
    Public Sub BrowserDefinitionsExcludeAnOldBrowser()
        Assert.False(GlobalFunc.GetBrowser(New HttpContext(New AgentRequest("Mozilla/4.0 (compatible; MSIE 8.0; Windows NT 6.1; Trident/4.0)"))).IsSupported)
        Assert.True(GlobalFunc.GetBrowser(New HttpContext(New AgentRequest("Mozilla/5.0 (X11; Linux x86_64) Epiphany/44"))).IsSupported)
    End Sub

    <Fact>
    Public Sub BrowserLanguageOfTheHighestQualityIsTaken()
        Assert.Equal(1031, New Session.CookieRealData(New HttpContext(New AgentRequest("Mozilla/5.0", "de-DE,en-US;q=0.8"))).Data.LanguageID)
    End Sub
    <Fact>
    Public Sub HelpPageShowsTheItemsOfTheHelpFile()
        Dim context As New HttpContext(New Hosting.SimpleWorkerRequest("page_help.aspx", "", New StringWriter()))
        HttpContext.Current = context
        Dim page As New Page_Help()
        Dim panel As New RDPPanel()
        GetType(Page_Help).GetField("TxtLogonDesc", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(page, New TxtCtrl())
        GetType(Page_Help).GetProperty("LogonServer", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(page, New TxtCtrl())
        GetType(Page_Help).GetField("Contentpanel", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(page, panel)
        page.ProcessRequest(context)
        Assert.Equal(6, panel.Controls.Count)
    End Sub
    <Fact>
    Public Sub NavigatorArrowsLeadBackAndForward()
        Dim page As New UI.Page() With {.EnableEventValidation = False}
        GetType(UI.Page).GetField("_request", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(page, PortalHost.NewRequest("page_help.aspx").Request)
        Dim html As New StringWriter()
        Call New ServerControl With {.ShowArrows = True, .ShowServer = False, .ShowHelp = False, .ShowSupport = False, .ShowAccount = False, .Page = page}.RenderControl(New UI.HtmlTextWriter(html))
        Dim arrows As String() = html.ToString().Split({"class=""arrownext"""}, StringSplitOptions.None)
        Assert.Contains("history.back()", arrows(0))
        Assert.Contains("history.forward()", arrows(1))
    End Sub

    <Fact>
    Public Sub ErrorPageShowsTheErrorOfARequest()
        Dim output As New StringWriter()
        Dim context As New HttpContext(New Hosting.SimpleWorkerRequest("default.aspx", "", output))
        context.AddError(New InvalidOperationException("broken <page>"))
        PortalHost.Serving(_Host, context)
        Try
            GetType(WebGlobalASA).GetMethod("WebGlobalASA_Error", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_Host, {_Host, EventArgs.Empty})
        Catch ex As TargetInvocationException When TypeOf ex.InnerException Is Threading.ThreadAbortException
            Threading.Thread.ResetAbort()
        End Try
        context.Response.Flush()
        Assert.Contains("An error occurred", output.ToString())
        Assert.Contains("broken &lt;page&gt;", output.ToString())
    End Sub
End Class
