Imports System.Data
Imports System.Net
Imports System.Net.Sockets
Imports TORBELIO.Terminal.TerminalData
Imports Xunit

''' <summary>
''' DataHandler without a database server: the command type it chooses and the connection fallback.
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
