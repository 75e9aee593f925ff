Imports System.Xml.Linq
Imports TORBELIO.Terminal.TerminalData
Imports Xunit

''' <summary>
''' The WebMapper site's services, called over HTTP as their SOAP clients call them.
''' </summary>
<Collection("WebMapper")>
Public Class WebMapperTests
    Implements IClassFixture(Of WebHost)

    Private Const ApiNs As String = "http://iam.vendor.example/IAMApiServices/"
    Private ReadOnly _host As WebHost

    Public Sub New(ByVal host As WebHost)
        _host = host
    End Sub

    Private Function Api(ByVal method As String, ByVal ParamArray args() As Object) As String
        Return _host.Soap("APIService.asmx", ApiNs, method, New Object() {"APIKey", WebHost.ApiKey}.Concat(args).ToArray()).Value
    End Function

    <Fact>
    Public Sub UserIsCreatedReadWrittenAndDeleted()
        Assert.Equal("10", Api("UserCreate", "UserName", "bob", "Password", "pw", "Name", "Bob", "Email", "bob@example.org"))
        Assert.Equal("11", Api("UserCreate", "UserName", "bob", "Password", "pw", "Name", "Bob", "Email", "bob@example.org"))
        Assert.Equal("11", Api("UserExists", "UserName", "bob"))
        Assert.Equal("bob@example.org", Api("UserGetProperty", "UserName", "bob", "PropertyName", "Email"))
        Assert.Equal("False", Api("UserGetProperty", "UserName", "bob", "PropertyName", "Enabled"))
        Assert.Equal("14", Api("UserSetProperty", "UserName", "bob", "PropertyName", "Enabled", "PropertyValue", "true"))
        Assert.Equal("True", Api("UserGetProperty", "UserName", "bob", "PropertyName", "Enabled"))
        Assert.Equal("15", Api("UserSetProperty", "UserName", "bob", "PropertyName", "NoSuchProperty", "PropertyValue", "x"))
        Assert.Equal("13", Api("UserDelete", "UserName", "bob"))
        Assert.Equal("12", Api("UserExists", "UserName", "bob"))
    End Sub

    <Fact>
    Public Sub UnknownUserIsNotFound()
        Assert.Equal("12", Api("UserSetProperty", "UserName", "nobody", "PropertyName", "Email", "PropertyValue", "x"))
        Assert.Equal("12", Api("UserDelete", "UserName", "nobody"))
        Assert.Equal("", Api("UserGetProperty", "UserName", "nobody", "PropertyName", "Email"))
        Assert.Equal("37", Api("AccessRuleCreate", "UserName", "nobody", "ServerName", "ts-none"))
    End Sub

    <Fact>
    Public Sub WrongKeyIsRefused()
        For Each method As String In {"UserExists", "UserCreate", "TermSrvCreate", "AccessRuleExists"}
            Dim result As XElement = _host.Soap("APIService.asmx", ApiNs, method, "APIKey", "wrong", "UserName", "eve", "Password", "pw", "Name", "Eve", "Email", "e@x",
                                                "ServerName", "ts-eve", "IPorHost", "h", "Port", 3389)
            Assert.Equal("4", result.Value)
        Next
        Assert.Equal("12", Api("UserExists", "UserName", "eve"))
        Assert.Equal("22", Api("TermSrvExists", "ServerName", "ts-eve"))
    End Sub

    <Fact>
    Public Sub MissingArgumentIsReportedUnderItsParameterName()
        Dim ex As Net.WebException = Assert.Throws(Of Net.WebException)(Function() Api("TermSrvGetProperty", "ServerName", "", "PropertyName", "Port"))
        Using reader As New IO.StreamReader(ex.Response.GetResponseStream())
            Assert.Contains("Parameter name: ServerName", reader.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub TerminalServerIsCreatedReadWrittenListsItsAppsAndIsDeleted()
        Assert.Equal("20", Api("TermSrvCreate", "ServerName", "ts1", "IPorHost", "ts1.local", "Port", 3389))
        Assert.Equal("21", Api("TermSrvCreate", "ServerName", "ts1", "IPorHost", "ts1.local", "Port", 3389))
        Assert.Equal("21", Api("TermSrvExists", "ServerName", "ts1"))
        Assert.Equal("ts1.local", Api("TermSrvGetProperty", "ServerName", "ts1", "PropertyName", "IPAddress"))
        Assert.Equal("24", Api("TermSrvSetProperty", "ServerName", "ts1", "PropertyName", "Port", "PropertyValue", "3390"))
        Assert.Equal("3390", Api("TermSrvGetProperty", "ServerName", "ts1", "PropertyName", "Port"))
        Assert.Equal("10", Api("UserCreate", "UserName", "dave", "Password", "pw", "Name", "Dave", "Email", "dave@example.org"))
        Assert.Equal("38", Api("AccessRuleCreate", "UserName", "dave", "ServerName", "ts-none"))

        _host.UseWebService(WebHost.ServiceKey)
        Dim app As New TerminalAppsBase()
        app.AppName = "Notepad"
        app.ServerID = TerminalServer.GetByName("ts1").ID
        app.Save()
        Assert.Equal({"Notepad"}, _host.Soap("APIService.asmx", ApiNs, "AppsAvailableApps", "APIKey", WebHost.ApiKey, "ServerName", "ts1").Elements().Select(Function(e) e.Value))

        Assert.Equal("23", Api("TermSrvDelete", "ServerName", "ts1"))
        Assert.Equal("22", Api("TermSrvExists", "ServerName", "ts1"))
    End Sub

    <Fact>
    Public Sub TermSqlServiceRunsSqlForItsKeyOnly()
        Dim ws As New RemoteTermData.TermSqlService() With {.Url = _host.Url & "TermSqlService.asmx"}
        Dim names() As String = {"@Name"}
        Dim values() As Object = {"sqlsrv"}
        Assert.Equal(1, ws.ExecuteNonQuery(WebHost.ServiceKey, "INSERT INTO TerminalServer (DescriptionShort, IPAddress) VALUES (@Name, 'h')", CInt(CommandType.Text), names, values))
        Assert.Equal(1, CInt(ws.ExecuteScalar(WebHost.ServiceKey, "SELECT COUNT(*) FROM TerminalServer WHERE DescriptionShort = @Name", CInt(CommandType.Text), names, values)))
        Assert.Equal("h", ws.ExecuteReader(WebHost.ServiceKey, "SELECT * FROM TerminalServer WHERE DescriptionShort = @Name", CInt(CommandType.Text), names, values).Rows(0)("IPAddress"))

        Dim wrong As Guid = Guid.NewGuid()
        Assert.Null(ws.ExecuteReader(wrong, "SELECT * FROM TerminalServer", CInt(CommandType.Text), {}, {}))
        Assert.Null(ws.ExecuteScalar(wrong, "SELECT COUNT(*) FROM TerminalServer", CInt(CommandType.Text), {}, {}))
        Assert.Equal(0, ws.ExecuteNonQuery(wrong, "DELETE FROM TerminalServer", CInt(CommandType.Text), {}, {}))
    End Sub

    <Fact>
    Public Sub DataHandlerInWebServiceModeRunsItsDataThroughTheSite()
        _host.UseWebService(WebHost.ServiceKey)
        Dim user As New TerminalUser()
        user.NumberUser = "carol"
        user.Password = "secret"
        user.Enabled = True
        user.Save()
        Assert.Equal("secret", TerminalUser.GetByName("carol").Password)
        Assert.Equal("11", Api("UserExists", "UserName", "carol"))
    End Sub
End Class
