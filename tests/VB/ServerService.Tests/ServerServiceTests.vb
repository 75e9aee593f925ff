Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports Stubs.Smtp
Imports ScriptEvents
Imports TORBELIO.ScriptingHost
Imports TORBELIO.Terminal.ScriptInterfaces
Imports TORBELIO.Terminal.ServerService
Imports TORBELIO.Terminal.ServerService.Logging
Imports TORBELIO.Terminal.TerminalData
Imports Xunit

''' <summary>
''' The server service's jobs, each through the service's own classes. Init, DeInit and every
''' ScriptEventService step read the hidden string table, which is absent here: those tests show
''' how far the step gets.
''' </summary>
Public Class ServerServiceTests
    Implements IClassFixture(Of StandIn)

    Private ReadOnly db As StandIn
    Private Const AllowList As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Terminal Server\TSAppAllowList"

    Public Sub New(ByVal db As StandIn)
        Me.db = db
        Environment.SetEnvironmentVariable("WINNT_DIRECTORY_ROOT", Path.Combine(Path.GetTempPath(), "winnt-" & Guid.NewGuid().ToString))
    End Sub

    Private Function NewServer() As Integer
        Return CInt(db.Scalar("INSERT INTO TerminalServer (IPAddress, DescriptionShort, Enabled) VALUES ('127.0.0.1', 'ts', 1) SELECT SCOPE_IDENTITY() AS [ID]"))
    End Function

    Private Shared Function HiddenStringFailure(ByVal action As Action) As String
        Return HiddenStringFailure(Record.Exception(action))
    End Function

    Private Shared Function HiddenStringFailure(ByVal ex As Exception) As String
        If TypeOf ex Is TargetInvocationException Then ex = ex.InnerException
        Assert.IsType(Of TypeInitializationException)(ex)
        Return ex.StackTrace
    End Function

    ''' <summary>ProcessScriptEvents of a service bound to the server, as the poll timer calls it.</summary>
    Private Shared Sub Poll(ByVal serverID As Integer)
        Dim service As New ScriptEventService
        GetType(ScriptEventService).GetField("serverID", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(service, serverID)
        ScriptEventService.MainLogger = New Logger
        ScriptEventService.ScriptLogger = New Logger
        GetType(ScriptEventService).GetMethod("ProcessScriptEvents", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(service, Nothing)
    End Sub

    <Fact>
    Public Sub ServiceStartCallsInitAndStopCallsDeInit()
        Dim host As New ServerServiceHost
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Assert.Contains("ScriptEventService.Init", HiddenStringFailure(Sub() GetType(ServerServiceHost).GetMethod("OnStart", flags).Invoke(host, New Object() {New String() {}})))
        Assert.Contains("ScriptEventService.DeInit", HiddenStringFailure(Sub() GetType(ServerServiceHost).GetMethod("OnStop", flags).Invoke(host, Nothing)))
    End Sub

    <Fact>
    Public Sub FormDebugStartsTheServiceOnLoadAndStopsItOnClose()
        ' The form's event handlers hand their exceptions to Application.ThreadException.
        Dim caught As Exception = Nothing
        Dim handler As New Threading.ThreadExceptionEventHandler(Sub(sender, e) caught = e.Exception)
        AddHandler Windows.Forms.Application.ThreadException, handler
        Try
            Using form As New FormDebug
                form.Show()
                Assert.Contains("ScriptEventService.Init", HiddenStringFailure(caught))
                form.Close()
                Assert.Contains("ScriptEventService.DeInit", HiddenStringFailure(caught))
            End Using
        Finally
            RemoveHandler Windows.Forms.Application.ThreadException, handler
        End Try
    End Sub

    <Fact>
    Public Sub PollTakesTheWaitingEventAndItsCSharpScriptRunsWithTheServiceObjects()
        Dim serverID As Integer = NewServer()
        Dim scriptID As Integer = CInt(db.Scalar("INSERT INTO TS_SCRIPT (SCRIPT_NAME, SCRIPT_TEXT, SCRIPT_LANGUAGE) VALUES ('probe', @p0, 1) SELECT SCOPE_IDENTITY() AS [ID]",
            "public class Probe { public static TORBELIO.Terminal.ScriptInterfaces.IUserManager UserManager; public static int Main() { return UserManager.UserExists(""."", ""nobody"") ? 1 : 0; } }"))
        db.Scalar("INSERT INTO AGTERM_SCRIPTEVENTS (CreatedDate, ExecuteDate, State, TServerID, ScriptID, Result) VALUES (@p0, @p0, 0, @p1, @p2, '')", Date.Now, serverID, scriptID)

        ' The event is stored Running; the script log line after it needs a hidden string.
        HiddenStringFailure(Sub() Poll(serverID))
        Dim taken As TerminalScriptEvent = TerminalScriptEvent.GetListByServerState(serverID, TerminalScriptEvent.States.Running)(0)

        Dim host As New ScriptHost(CType(taken.Script.ScriptLanguage, ScriptHost.CodeTypes))
        host.SourceCode = taken.Script.ScriptText
        host.AddObject("UserManager", New UserManager(Nothing), GetType(IUserManager))
        Assert.Equal(0, host.Execute())
        taken.State = TerminalScriptEvent.States.Finished
        taken.Result = "0"
        taken.Save()
        Assert.Equal("0", TerminalScriptEvent.GetListByServerState(serverID, TerminalScriptEvent.States.Finished)(0).Result)

        host.SourceCode = "public class Broken { public static int Main() { return x; } }"
        Assert.Equal(-1, host.Execute())
        Assert.Equal(1, host.CompilerErrors.Count)
    End Sub

    <Fact>
    Public Sub PollTreatsOnlyRunningEventsOlderThanAnHourAsStale()
        Dim serverID As Integer = NewServer()
        db.Scalar("INSERT INTO AGTERM_SCRIPTEVENTS (CreatedDate, ExecuteDate, State, TServerID, Result) VALUES (@p0, @p0, 1, @p1, '')", Date.Now.AddMinutes(-30), serverID)
        Poll(serverID)
        ' 25 hours: marking it failed needs the hidden failure text.
        db.Scalar("INSERT INTO AGTERM_SCRIPTEVENTS (CreatedDate, ExecuteDate, State, TServerID, Result) VALUES (@p0, @p0, 1, @p1, '')", Date.Now.AddHours(-25), serverID)
        HiddenStringFailure(Sub() Poll(serverID))
    End Sub

    <Fact>
    Public Sub AppDetectionStoresTheAppPathsProgramsOfTheServerOnce()
        Dim serverID As Integer = NewServer()
        Dim exe As String = GetType(FormDebug).Assembly.Location
        Dim key As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\probe" & serverID & ".exe"
        Registry.LocalMachine.CreateSubKey(key).SetValue("", exe)
        Try
            ' A -1001 event of the Client object type asks the polling service for a detection;
            ' its result text after the detection needs a hidden string.
            db.Scalar("INSERT INTO AGTERM_SCRIPTEVENTS (CreatedDate, ExecuteDate, State, TServerID, DataObjectType, DataObjectID, Result) VALUES (@p0, @p0, 0, @p1, @p2, -1001, '')", Date.Now, serverID, CInt(TerminalScriptEvent.OjectTypes.Client))
            HiddenStringFailure(Sub() Poll(serverID))
            Assert.True(TerminalAppsBase.GetListByServerOnly(serverID).Cast(Of TerminalAppsBase).Any(Function(a) a.AppExecutePath = exe))
            Assert.True(New AppDetect("", "", False).StartDetect(serverID))
            Dim stored = TerminalAppsBase.GetListByServerOnly(serverID).Cast(Of TerminalAppsBase).Where(Function(a) a.AppExecutePath = exe).ToList
            Assert.Equal("TORBELIO.Terminal.ServerService", Assert.Single(stored).AppName)
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(key)
        End Try
    End Sub

    <Fact>
    Public Sub RemoteAppFlagWritesAndClearsTheAllowListEntry()
        Dim exe As String = GetType(FormDebug).Assembly.Location
        Dim app As New TerminalAppsBase With {.ServerID = NewServer(), .AppExecutePath = exe, .AppName = "probe", .AppFlag = TerminalAppsBase.AppFlags.RemoteApp}
        app.Save()
        app.AppImageStore = New Drawing.Bitmap(2, 2)
        TerminalAppsBase.Create(app.ID).AppIconStore = Drawing.SystemIcons.Application
        Assert.NotNull(TerminalAppsBase.Create(app.ID).AppImageStore)
        Registry.LocalMachine.CreateSubKey(AllowList).Close()
        Dim entry As String = AllowList & "\Applications\" & Path.GetFileNameWithoutExtension(exe)

        Call New AppDetect("", "", False).SetRemoteApp(app.ID)
        Assert.Equal(exe, Registry.LocalMachine.OpenSubKey(entry).GetValue("Path"))
        app.AppFlag = TerminalAppsBase.AppFlags.Normal
        app.Save()
        Call New AppDetect("", "", False).SetRemoteApp(app.ID)
        Assert.Null(Registry.LocalMachine.OpenSubKey(entry))
        Dim other As RegistryKey = Registry.LocalMachine.CreateSubKey(AllowList & "\Applications\Probe 2")
        other.SetValue("Path", exe)
        other.Close()
        Call New AppDetect("", "", False).SetRemoteApp(app.ID)
        Assert.Null(Registry.LocalMachine.OpenSubKey(AllowList & "\Applications\Probe 2"))
    End Sub

    <Fact>
    Public Sub LogEntryReachesTheFileAndTheMailUpToTheirLevels()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "log-" & Guid.NewGuid().ToString)
        Using sink As New SmtpSink
            Dim file As New DestinationHolder With {.Type = GetType(Destinations.FileDestination).FullName, .Level = TraceLevel.Info}
            file.AddSetting("LogPath", folder)
            Dim mail As New DestinationHolder With {.Type = GetType(Destinations.EmailDestination).FullName, .Level = TraceLevel.Warning}
            mail.AddSetting("EmailServer", "127.0.0.1")
            mail.AddSetting("EmailServerPort", sink.Port.ToString)
            mail.AddSetting("EmailEnable", "True")
            mail.AddSetting("EmailFrom", "service@example.org")
            mail.AddSetting("EmailTo", "ops@example.org;")
            mail.AddSetting("EmailTemplate", "LogMessage.xml")
            mail.AddSetting("EmailTemplateFolder", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates"))
            Dim log As New Logger With {.Name = "Scripts"}
            log.Destinations.Add(file)
            log.Destinations.Add(mail)
            log.Initialize()
            log.SendString("script started", TraceLevel.Info)
            log.SendError("script failed", TraceLevel.Error)
            log.DeInitialize()

            Dim written As String = IO.File.ReadAllText(Assert.Single(Directory.GetFiles(folder)))
            Assert.Contains("Info Scripts script started", written)
            Assert.Contains("Error Scripts script failed", written)
            Dim sent As ReceivedMail = Assert.Single(sink.Mails)
            Assert.Equal({"ops@example.org"}, sent.Recipients)
            Assert.Contains("Subject: Error: Scripts on " & Environment.MachineName, sent.Data)
            Assert.Contains("script failed", sent.Data)
        End Using
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub UserManagerCreatesAndDeletesAnAccount()
        Dim manager As New UserManager(Nothing)
        Assert.True(manager.CreateUser(".", "scriptuser", "secret"))
        Assert.Throws(Of ArgumentException)(Function() manager.CreateUser(".", "scriptuser", "secret"))
        Assert.True(manager.UserExists(".", "scriptuser"))
        Assert.True(manager.CreateGroup(".", "scriptgroup"))
        Assert.True(manager.AddUserToGroup(".", "scriptgroup", "scriptuser"))
        Assert.True(manager.IsUserMemberofGroup(".", "scriptgroup", "scriptuser"))
        Assert.True(manager.RemoveUserFromGroup(".", "scriptgroup", "scriptuser"))
        Assert.False(manager.IsUserMemberofGroup(".", "scriptgroup", "scriptuser"))
        Assert.True(manager.DeleteGroup(".", "scriptgroup"))
        Assert.True(manager.DeleteUser(".", "scriptuser"))
        Assert.False(manager.UserExists(".", "scriptuser"))
        Assert.Throws(Of ArgumentException)(Function() manager.DeleteUser(".", "scriptuser"))
    End Sub
End Class
