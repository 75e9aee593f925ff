Imports System.IO
Imports System.Net
Imports System.Xml.Linq
Imports TORBELIO.Terminal.TerminalData

''' <summary>
''' Starts the SQL Server stand-in and stubs/web/serve on free loopback ports, with the WebMapper
''' site's settings file pointing at that database and holding a known API key.
''' </summary>
Public NotInheritable Class WebHost
    Implements IDisposable

    Public Const ApiKey As String = "test-api-key"
    Public Shared ReadOnly ServiceKey As New Guid("D5DC9FC6-402F-47D6-ABFE-665332680A3C")
    Public ReadOnly Url As String
    Private ReadOnly _sql As New StandIn()
    Private ReadOnly _web As Process
    Private ReadOnly _config As String
    Private ReadOnly _shipped As String
    Private ReadOnly _run As String

    Public Sub New()
        Dim root As String = _sql.Root
        _config = Path.Combine(root, "025_TORBELIOTerminalWebMapper", "site", "bin", "terminal.config")
        _shipped = File.ReadAllText(_config)
        File.WriteAllText(_config,
            "APIKey=" & ApiKey & vbLf & "[Database]" & vbLf & "ConnectString=" & Connection.DefaultConnectionString & vbLf)
        Dim port As Integer = FreePort()
        Dim psi As New ProcessStartInfo("bash", String.Format("""{0}"" {1}", Path.Combine(root, "stubs", "web", "serve"), port)) With {.UseShellExecute = False}
        _run = Path.Combine(Path.GetTempPath(), "webmapper-tests-" & port)
        psi.EnvironmentVariables("WEB_RUN_DIR") = _run
        psi.EnvironmentVariables("SQL_PORT") = FreePort().ToString()
        psi.EnvironmentVariables("WEB_FASTCGI_PORT") = FreePort().ToString()
        _web = Process.Start(psi)
        Url = "http://127.0.0.1:" & port & "/webmapper/"
        For i As Integer = 1 To 120
            Try
                Using wc As New WebClient()
                    wc.DownloadString(Url & "APIService.asmx")
                    Exit For
                End Using
            Catch ex As WebException
                Threading.Thread.Sleep(1000)
            End Try
        Next
    End Sub

    Private Shared Function FreePort() As Integer
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>Calls a SOAP 1.1 web method with (name, value) pairs and returns its result element.</summary>
    Public Function Soap(ByVal service As String, ByVal ns As String, ByVal method As String, ByVal ParamArray args() As Object) As XElement
        Dim call1 As New XElement(XName.Get(method, ns))
        For i As Integer = 0 To args.Length - 1 Step 2
            call1.Add(New XElement(XName.Get(CStr(args(i)), ns), args(i + 1)))
        Next
        Dim soapNs As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Dim envelope As New XElement(soapNs + "Envelope", New XElement(soapNs + "Body", call1))
        Using wc As New WebClient()
            wc.Headers("Content-Type") = "text/xml; charset=utf-8"
            wc.Headers("SOAPAction") = """" & ns & method & """"
            Return XDocument.Parse(wc.UploadString(Url & service, envelope.ToString())).Descendants(XName.Get(method & "Result", ns)).Single()
        End Using
    End Function

    ''' <summary>Points 006's Connection at the site's TermSqlService, as a program in web-service mode.</summary>
    Public Sub UseWebService(ByVal key As Guid)
        Connection.AccessKey = key
        Connection.ConnectStringIsWebService = True
        Connection.DefaultConnectionString = Url & "TermSqlService.asmx"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", "-TERM " & _web.Id).WaitForExit()
        _web.WaitForExit(10000)
        _sql.Dispose()
        File.WriteAllText(_config, _shipped)
        Directory.Delete(_run, True)
    End Sub
End Class
