Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.SessionState
Imports Stubs.Smtp
Imports Xunit
Imports TORBELIO.RDPWeb.RDPInterface
Imports TORBELIO.Terminal.TerminalData

''' <summary>
''' The portal below its start: the SQL Server stand-in with 006's schema, an SMTP sink, a settings
''' file (bin path with the IAM marker, so the licence gate runs in its trial) named by the
''' appSettings the start reads, and WebGlobalASA.Application_Start run with the database already
''' opened (its CheckDB reads a hidden string), then marked started. Requests are HttpContexts with an
''' InProc session.
''' </summary>
Public NotInheritable Class PortalHost
    Inherits WebGlobalASA
    Implements IDisposable

    Public ReadOnly Root As String
    Public ReadOnly Sink As New SmtpSink()
    Private ReadOnly _Sql As New StandIn()
    Private ReadOnly _Dir As String = Path.Combine(Path.GetTempPath(), "portal-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        Root = _Sql.Root
        Directory.CreateDirectory(Path.Combine(_Dir, "bin"))
        File.WriteAllText(Path.Combine(_Dir, "bin", "UBsaasShared.dll"), "")
        File.Copy(Path.Combine(Root, "002_TORBELIORDPWebRDPInterface", "src", "BrowserDefinition.bmx"), Path.Combine(_Dir, "bin", "BrowserDefinition.bmx"))
        Connection.AccessKey = New Guid("{9D641680-E90A-4899-BCAD-637919479C5A}")
        Dim connect As String = Connection.DefaultConnectionString
        Dim settings As String = Path.Combine(_Dir, "terminal.config")
        File.WriteAllText(settings, String.Join(vbLf, "BinPath=" & Path.Combine(_Dir, "bin"),
            "TemplatePath=" & Path.Combine(Root, "002_TORBELIORDPWebRDPInterface", "site", "App_Data", "Templates"),
            "SmtpServer=127.0.0.1", "SmtpServerPort=" & Sink.Port, "[Server]", "UserPasswordMinLength=4", "[Database]", "ConnectString=" & connect, ""))
        File.WriteAllText(Path.Combine(bin, "portal.settings.config"), String.Format("<appSettings><add key=""SettingsFile"" value=""{0}"" /><add key=""IXRORIORegistryKey"" value=""{0}"" /></appSettings>", settings))
        Application_Start()
        Assert.NotNull(Pages.VELDATECMasterPage.TermSettings)
        AppDomain.CurrentDomain.SetData(".appPath", Path.Combine(Root, "002_TORBELIORDPWebRDPInterface", "site") & "/")
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Dim factoryType As Type = GetType(HttpApplication).Assembly.GetType("System.Web.HttpApplicationFactory")
        Dim factory As Object = Activator.CreateInstance(factoryType, True)
        factoryType.GetField("app_start_needed", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(factory, False)
        factoryType.GetField("theFactory", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, factory)
    End Sub

    ''' <summary>A request to the portal with a new session, as Session_Start adds it.</summary>
    ''' Settings are read outside a request (this test host has no web configuration for one).
    Public Shared Function NewRequest(ByVal page As String, Optional ByVal cookie As HttpCookie = Nothing) As HttpContext
        Dim context As New HttpContext(New HttpRequest(page, "http://127.0.0.1/" & page, ""), New HttpResponse(New StringWriter()))
        If cookie IsNot Nothing Then context.Request.Cookies.Add(cookie)
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer(Guid.NewGuid().ToString("N"),
            New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = context
        CType(GetType(WebGlobalASA).GetField("sessiondata", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), WebSessionManager).AddSession(New WebSessionItem(context.Session, context.Request))
        Return context
    End Function

    ''' <summary>The application serving a request, as the host hands it one.</summary>
    Public Shared Function Serving(ByVal app As HttpApplication, ByVal context As HttpContext) As HttpApplication
        GetType(HttpApplication).GetField("context", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(app, context)
        Return app
    End Function

    Public Shared Function NewUser(ByVal name As String, ByVal password As String) As TerminalUser
        Dim user As New TerminalUser()
        user.NumberUser = name
        user.Password = password
        user.Email = name & "@example.org"
        user.Enabled = True
        user.Save()
        Return TerminalUser.GetByName(name)
    End Function

    Public Overrides Sub Dispose() Implements IDisposable.Dispose
        Sink.Dispose()
        _Sql.Dispose()
        Directory.Delete(_Dir, True)
    End Sub
End Class
