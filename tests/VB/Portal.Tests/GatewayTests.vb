Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Windows.Forms
Imports TORBELIO.RDPWeb.RDPInterface
Imports Xunit

<Collection("Portal")>
Public Class GatewayTests
    Private ReadOnly _Host As PortalHost

    Public Sub New(ByVal host As PortalHost)
        _Host = host
    End Sub

    Private Shared Function RenderedId(ByVal control As IXRORIOCaptchaControl) As String
        Dim html As New StringWriter()
        control.RenderControl(New UI.HtmlTextWriter(html))
        Return html.ToString().Split({"CaptchaId="}, StringSplitOptions.None)(1).Split(""""c)(0)
    End Function

    <Fact>
    Public Sub CaptchaImageIsServedAndOnlyTheRightCodePassesOnce()
        Dim page As HttpContext = PortalHost.NewRequest("passwordforgot.aspx")
        Dim control As New IXRORIOCaptchaControl With {.ID = "Captcha"}
        GetType(IXRORIOCaptchaControl).GetMethod("OnPreRender", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
        Dim id As String = RenderedId(control)
        Dim captcha As IXRORIOCaptchaImage = CType(page.Session(id), IXRORIOCaptchaImage)

        Dim request As New HttpContext(New Hosting.SimpleWorkerRequest("IXRORIOCaptchaImageHandler.ashx", "CaptchaId=" & id, New StringWriter()))
        ' As the host does once the application has started: its factory in place, the request on the application.
        Dim factoryType As Type = GetType(HttpApplication).Assembly.GetType("System.Web.HttpApplicationFactory")
        Dim factory As Object = Activator.CreateInstance(factoryType, True)
        factoryType.GetField("app_start_needed", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(factory, False)
        factoryType.GetField("theFactory", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, factory)
        Dim app As New HttpApplication()
        GetType(HttpApplication).GetField("context", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(app, request)
        request.ApplicationInstance = app
        Web.SessionState.SessionStateUtility.AddHttpSessionStateToContext(request, Web.SessionState.SessionStateUtility.GetHttpSessionStateFromContext(page))
        HttpContext.Current = request
        Call New IXRORIOCaptchaImageHandler().ProcessRequest(request)
        Assert.Equal("image/jpeg", request.Response.ContentType)
        Assert.Equal(200, request.Response.StatusCode)

        HttpContext.Current = page
        page.Request.Form.GetType().GetProperty("IsReadOnly", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(page.Request.Form, False)
        page.Request.Form("Captcha") = captcha.Text & "X"
        Assert.False(control.IsValid)
        GetType(IXRORIOCaptchaControl).GetMethod("OnPreRender", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
        page.Request.Form("Captcha") = CType(page.Session(RenderedId(control)), IXRORIOCaptchaImage).Text.ToLower()
        Assert.True(control.IsValid)
        Assert.False(control.IsValid)
    End Sub

    <Fact>
    Public Sub KeyMapsOverrideTheDefaultTableAndUnknownLanguagesFallBack()
        Dim mapper As New KeyMapper(Path.Combine(_Host.Root, "002_TORBELIORDPWebRDPInterface", "site", "TouchGUI", "TouchBarTexts.xml"), False)
        Assert.Equal(&H2C, mapper.GetKeyData(1031, Keys.Y).RealKeyCode)
        Assert.Equal(&H15, mapper.GetKeyData(1033, Keys.Y).RealKeyCode)
        Assert.Equal(&H15, mapper.GetKeyData(1036, Keys.Y).RealKeyCode)
        Dim umlaut = BrowserKeyMapper.GetKeyPrivateValue(BrowserKeyMapper.EventTypes.Press, GlobalFunc.BrowserTypes.FireFox, 252)
        Assert.Equal({186, 186}, umlaut.Select(Function(k) k.Key).ToArray())
        Assert.Equal({True, False}, umlaut.Select(Function(k) k.IsDown).ToArray())
    End Sub
End Class
