Imports System.IO
Imports TORBELIO.Terminal.TerminalData
Imports Xunit

Public Class DataServerTests
    Implements IClassFixture(Of StandIn)

    Public Sub New(ByVal standIn As StandIn)
    End Sub

    Private Shared Function NewUser(ByVal name As String) As TerminalUser
        Dim user As New TerminalUser()
        user.NumberUser = name
        user.Password = "secret"
        user.Enabled = True
        user.Save()
        Return TerminalUser.GetByName(name)
    End Function

    <Fact>
    Public Sub LogonUserAcceptsThePasswordRefusesAWrongOneAndLocksAfterMaxRetry()
        Dim user As TerminalUser = NewUser("alice")
        Assert.Equal("secret", user.Password)
        user.CreatedByUser = "admin"
        user.Save()
        NewUser("bea")
        Assert.Equal("alice", Assert.Single(TerminalUser.GetListEnable("admin")).NumberUser)
        Assert.Equal(TerminalUser.LogonReturns.OK, TerminalUser.LogonUser("alice", "secret", 2, 5, "127.0.0.1", "1.0"))
        Assert.Equal(TerminalUser.LogonReturns.WrongUserOrPassword, TerminalUser.LogonUser("alice", "wrong", 2, 5, "127.0.0.1", "1.0"))
        Assert.Equal(TerminalUser.LogonReturns.WrongUserOrPassword, TerminalUser.LogonUser("alice", "wrong", 2, 5, "127.0.0.1", "1.0"))
        Assert.Equal(TerminalUser.LogonReturns.UserLocked, TerminalUser.LogonUser("alice", "secret", 2, 5, "127.0.0.1", "1.0"))
        Assert.True(TerminalUser.GetByName("alice").UserIsLocked)
        Assert.True(user.SaveToken("123456"))
        Assert.False(New TerminalUser().SaveToken("123456"))
        user("Color") = "blue"
        Assert.True(user.DeleteUserProperty("Color"))
        Assert.False(TerminalUser.GetByName("alice").ContainsUserProperty("Color"))
        user("Color") = "green"
        Dim copy As TerminalUser = user.CopyUser("alice2")
        copy("Color") = "red"
        Assert.Equal("green", TerminalUser.GetByName("alice")("Color"))
        user("Home") = New Uri("http://example.org/")
        Assert.Equal("example.org", Assert.IsType(Of Uri)(TerminalUser.GetByName("alice")("Home")).Host)
        Assert.Equal(1, TerminalUser.Delete(user.ID))
        Assert.Null(TerminalUser.GetByName("alice"))
    End Sub

    <Fact>
    Public Sub ServerIsSavedAndLoaded()
        Dim server As New TerminalServer()
        server.IPAddress = "10.1.2.3"
        server.DescriptionShort = "ts1"
        server.Description = "first"
        server.Save()
        Assert.True(server.ID > 0)
        Assert.Equal("ts1", TerminalServer.GetByIPAddress("10.1.2.3").DescriptionShort)
        Assert.Equal(server.ID, TerminalServer.GetByName("TS1").ID)
        ' Descriptions left Nothing are refused, as SqlClient sends no value for them.
        Dim unnamed As New TerminalServer()
        unnamed.IPAddress = "10.1.2.4"
        Assert.ThrowsAny(Of Exception)(Sub() unnamed.Save())
        Assert.Null(TerminalServer.GetByIPAddress("10.1.2.4"))
    End Sub

    <Fact>
    Public Sub SessionIsOpenedAndClosed()
        Dim session As New TerminalSession()
        session.SessionUser = 7
        session.SessionServer = 3
        session.SessionLogonUser = "bob"
        session.SessionClientIP = "10.0.0.9"
        session.CurrentState = TerminalSession.SessionStates.Logon
        session.Save()
        Assert.Equal(session.ID, TerminalSession.GetLogonSessionID(3, "bob", "10.0.0.9").ID)
        session.CurrentState = TerminalSession.SessionStates.Logoff
        session.Save()
        Assert.Equal(TerminalSession.SessionStates.Logoff, TerminalSession.Create(session.ID).CurrentState)
        Assert.Equal(0, TerminalSession.GetListByUser(7, TerminalSession.SessionStates.Logon).Count)
    End Sub

    <Fact>
    Public Sub LogIsWrittenAndRead()
        Dim log As New TerminalLog()
        log.UserID = 42
        log.Message = "hello"
        log.EventType = TerminalLog.EventTypes.Warning
        log.EventID = TerminalLog.EventIDs.UserAdd
        log.Save()
        Assert.Equal("hello", TerminalLog.Create(log.LogID).Message)
        Assert.Equal(1, TerminalLog.GetListByUserID(42).Count)
        Assert.Equal(1, TerminalLog.GetFilterListByUserID(42, Diagnostics.TraceEventType.Warning, TerminalLog.EventIDs.UserAdd).Count)
    End Sub

    <Fact>
    Public Sub ObjectAndFieldExistenceComesFromTheSchema()
        Assert.True(SQLUpdater.ObjectExists("TD_User", "Table"))
        Assert.True(SQLUpdater.ObjectExists("dbo.spGetUserServerLogon2", "Procedure"))
        Assert.False(SQLUpdater.ObjectExists("TD_User", "Procedure"))
        Assert.True(SQLUpdater.FieldExists("TerminalServer", "ipaddress"))
        Assert.False(SQLUpdater.FieldExists("TerminalServer", "SERVER"))
    End Sub

    Private Shared Function NewAccess(ByVal userName As String, ByVal address As String, ByVal usePool As Boolean) As TerminalUser
        Dim user As TerminalUser = NewUser(userName)
        Dim server As New TerminalServer()
        server.IPAddress = address
        server.DescriptionShort = address
        server.Description = ""
        server.Enabled = True
        server.Save()
        Dim db As New DataHandler()
        db.CommandText = "INSERT INTO TerminalAllowServerUser (UserID, ServerID, LogonUserName, UseUserPool) VALUES (@UserID, @ServerID, @Logon, @UsePool)"
        db.Prarameter.Add("@UserID", user.ID)
        db.Prarameter.Add("@ServerID", server.ID)
        db.Prarameter.Add("@Logon", "nt" & userName)
        db.Prarameter.Add("@UsePool", usePool)
        db.ExecuteNonQuery()
        Return user
    End Function

    <Fact>
    Public Sub ServerLogonDataComesFromTheProcedure()
        Dim user As TerminalUser = NewAccess("carol", "10.9.9.9", False)
        Dim data As DataTable = user.GetServerLogonData(Guid.NewGuid(), TerminalUser.LogonDataModes.WebLogon)
        Assert.Equal(1, data.Rows.Count)
        Assert.Equal("ntcarol", data.Rows(0)("NTUser"))
        Assert.Equal(TerminalServer.GetByIPAddress("10.9.9.9").ID, data.Rows(0)("ServerID"))
        Assert.Equal("10.9.9.9", data.Rows(0)("resName"))
    End Sub

    <Fact>
    Public Sub ClientLogonTakesAFreePoolUser()
        Dim user As TerminalUser = NewAccess("dave", "10.8.8.8", True)
        Dim pool As New TerminalUserPool()
        pool.ServerID = TerminalServer.GetByIPAddress("10.8.8.8").ID
        pool.LogonUser = "pooluser"
        pool.Save()
        Dim data As DataTable = user.GetServerLogonData(Guid.NewGuid(), TerminalUser.LogonDataModes.ClientLogon)
        Assert.Equal(pool.User, data.Rows(0)("NTUser"))
        Assert.Equal(1, TerminalUserPool.Create(pool.ID).Counter)
    End Sub

    <Fact>
    Public Sub OwnPoolUserInUseIsKeptUntilTheServerTimeout()
        Dim user As TerminalUser = NewAccess("erin", "10.7.7.7", True)
        Dim db As New DataHandler()
        db.CommandText = "UPDATE TerminalAllowServerUser SET LoginParameter = 1 WHERE UserID = @UserID"
        db.Prarameter.Add("@UserID", user.ID)
        db.ExecuteNonQuery()
        Dim pool As New TerminalUserPool()
        pool.ServerID = TerminalServer.GetByIPAddress("10.7.7.7").ID
        pool.LogonUser = "pooluser"
        pool.UsedByUser = 99
        pool.LastUse = DateTime.Now.AddMinutes(-30)
        pool.Save()
        Dim data As DataTable = user.GetServerLogonData(Guid.NewGuid(), TerminalUser.LogonDataModes.ClientLogon)
        Assert.Equal("", data.Rows(0)("NTUser"))
    End Sub

    <Fact>
    Public Sub BlobIsStoredAndRead()
        Dim blob As New TerminalCom()
        blob.SubiD = Guid.NewGuid()
        blob.Data = New Byte() {1, 2, 3}
        blob.Save()
        Assert.Equal(blob.Data, TerminalCom.Create(blob.ObjectiD, blob.SubiD).Data)
    End Sub
End Class
