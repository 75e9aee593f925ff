Imports System.Data
Imports System.Net
Imports System.Net.Sockets
Imports TORBELIO.Terminal.TerminalData
Imports Xunit

''' <summary>
''' DataHandler without a database server: the command type it chooses, the parameters it sends
''' through the TermSqlService client, and the connection fallback.
''' </summary>
Public Class DataHandlerTests

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    <Fact>
    Public Sub CommandTypeFollowsTheCommandTextUnlessSet()
        Dim dh As New DataHandler
        dh.CommandText = "spGetUserServerLogon2"
        Assert.Equal(CommandType.StoredProcedure, dh.CommandType)
        dh.CommandText = "Terminal_TSGServer_GetListEnable"
        Assert.Equal(CommandType.StoredProcedure, dh.CommandType)
        dh.CommandText = "SELECT * FROM TV_User WHERE ID=@ID"
        Assert.Equal(CommandType.Text, dh.CommandType)
        dh.CommandText = "EXEC [dbo].[spTerminalServerGetByName] @Name"
        Assert.Equal(CommandType.Text, dh.CommandType)
        dh.CommandType = CommandType.Text
        dh.CommandText = "torbelio_GetApps"
        Assert.Equal(CommandType.Text, dh.CommandType)
    End Sub

    <Fact>
    Public Sub WebServiceCallCarriesKeyTypeAndShapedParameters()
        Dim port As Integer = FreePort()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://localhost:" & port & "/")
        listener.Start()
        Dim requests As New List(Of String)
        Dim server As New Threading.Thread(
            Sub()
                For i As Integer = 1 To 2
                    Dim ctx As HttpListenerContext = listener.GetContext()
                    Using r As New IO.StreamReader(ctx.Request.InputStream)
                        requests.Add(r.ReadToEnd())
                    End Using
                    Dim body() As Byte = Text.Encoding.UTF8.GetBytes(
                        "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                        "<ExecuteNonQueryResponse xmlns=""http://tempuri.org/""><ExecuteNonQueryResult>" & i & "</ExecuteNonQueryResult></ExecuteNonQueryResponse></soap:Body></soap:Envelope>")
                    ctx.Response.ContentType = "text/xml; charset=utf-8"
                    ctx.Response.OutputStream.Write(body, 0, body.Length)
                    ctx.Response.Close()
                Next
            End Sub)
        server.Start()
        Dim key As Guid = Guid.NewGuid()
        Try
            Connection.AccessKey = key
            Connection.ConnectStringIsWebService = True
            Connection.DefaultConnectionString = "http://localhost:" & port & "/TermSqlService.asmx"

            Dim dh As New DataHandler
            dh.CommandText = "UPDATE AGTERM_SCRIPTEVENTS SET [STATE] = :STATE WHERE ID = :parID "
            dh.Prarameter.Add(":parID", 7)
            dh.Prarameter.Add(":STATE", 2)
            Assert.Equal(1, dh.ExecuteNonQuery())

            dh = New DataHandler
            dh.CommandText = "Terminal_TSGUser_Delete"
            dh.Prarameter.Add("ID", 3)
            Assert.Equal(2, dh.ExecuteNonQuery())
        Finally
            Connection.ConnectStringIsWebService = False
            Connection.DefaultConnectionString = ""
            listener.Close()
        End Try

        Assert.Contains("<Key>" & key.ToString() & "</Key>", requests(0))
        Assert.Contains("<SqlText>UPDATE AGTERM_SCRIPTEVENTS SET [STATE] = @STATE WHERE ID = @parID </SqlText>", requests(0))
        Assert.Contains("<SqlType>1</SqlType>", requests(0))
        Assert.Contains("<string>@parID</string><string>@STATE</string>", requests(0))
        Assert.Contains("<SqlType>4</SqlType>", requests(1))
        Assert.Contains("<string>@ID</string>", requests(1))
    End Sub

    <Fact>
    Public Sub UnreachableServerFallsBackToTheAlternateConnection()
        Dim closed As String = "Data Source=127.0.0.1," & FreePort() & ";Initial Catalog=Terminal;User ID=sa;Password=x;Connect Timeout=1"
        Try
            Connection.DefaultConnectionString = closed
            Connection.DefaultConnectTimeOut = 1
            Connection.AlternateConnectionString = ""
            Dim dh As New DataHandler
            dh.CommandText = "SELECT * FROM TV_User"
            ' Without an alternate connection the handler answers with an empty table.
            Dim dt As DataTable = dh.ExecuteReader()
            Assert.Equal(0, dt.Rows.Count)
            Assert.Equal(0, dh.ExecuteNonQuery())
            Assert.Null(dh.ExecuteScalar())

            ' With one, it is tried, and its failure reaches the caller.
            Connection.AlternateConnectionString = closed
            Assert.Throws(Of SqlClient.SqlException)(Function() dh.ExecuteReader())
        Finally
            Connection.DefaultConnectionString = ""
            Connection.AlternateConnectionString = ""
            Connection.DefaultConnectTimeOut = 5
        End Try
    End Sub

End Class
