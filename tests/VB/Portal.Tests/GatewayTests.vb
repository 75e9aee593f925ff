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
        request.ApplicationInstance = PortalHost.Serving(New HttpApplication(), request)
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
    <Fact>
    Public Sub SessionSendsInputAndResizeToTheHostPollsItsScreenAndCloses()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim item As ServiceItem = CType(SessionServer.CreateNewSession(Guid.NewGuid().ToString("N")).CreateServiceItem(1, 1031, False, 0), ServiceItem)
        ' An access the data layer does not hold is refused. A held one is read through 006's hidden
        ' strings, so the RDP client is connected here as StartSession connects it.
        Assert.Equal(ServiceItem.StartSessionReturnVals.AccessIDNotFound, item.StartSession(""))
        Dim rdp As New TORBELIO.RDPNET.Client.RdpClient With {.QueueMode = True}
        rdp.Settings.ServerAdress = "127.0.0.1"
        rdp.Settings.ServerPort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        rdp.Settings.DesktopWidth = 320
        rdp.Settings.DesktopHeight = 200
        Assert.True(rdp.Connect())
        Dim host As New StreamReader(listener.AcceptTcpClient().GetStream())
        GetType(ServiceItem).GetField("_RDP", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(item, rdp)
        item.IsConnected = True
        item.CurrentState = ServiceItem.ConnectStates.Connected
        RDPWebService.Key_Mapper = New KeyMapper(Path.Combine(_Host.Root, "002_TORBELIORDPWebRDPInterface", "site", "TouchGUI", "TouchBarTexts.xml"), False)

        Assert.True(item.SendKeyBoardData("down", 0, Keys.Y, 0, False, False, False))
        Assert.Equal("key 4000 44", host.ReadLine())
        Assert.True(item.SendMouseData("click", 0, 10, 20, 0, False, False, False))
        Assert.EndsWith(" 10 20", host.ReadLine())
        Assert.True(item.ResizeScreen(641, 40))
        Assert.Equal({640, 50}, {item.ScreenWidth, item.ScreenHeight})
        Threading.Thread.Sleep(200)
        Assert.NotEmpty(item.BufferedImages)
        item.AccessID = 0
        Assert.True(item.StopSession())
        Assert.False(item.IsConnected)
        listener.Stop()
    End Sub
End Class
