Imports System.IO
Imports System.Threading
Imports NorraVia
Imports TORBELIO.Terminal.TerminalData
Imports Xunit

''' <summary>
''' NorraVia's start screen against the SQL Server stand-in, its ini written beside NorraVia.exe.
''' The start screen ends its process when it closes, so closing runs in a child process under the
''' tests' display (xvfb-run), its taskbar's exit clicked with xdotool.
''' </summary>
Public Class NorraViaTests
    Implements IClassFixture(Of StandIn)

    Private ReadOnly db As StandIn
    Private ReadOnly dir As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New(ByVal standIn As StandIn)
        db = standIn
    End Sub

    Private Sub WriteIni(ByVal sections As String)
        File.WriteAllText(Path.Combine(dir, "NorraVia.ini"), "[Database]" & vbLf & "ConnectString=" & Connection.DefaultConnectionString & vbLf & sections)
    End Sub

    Private Shared Function Xdo(ByVal args As String) As String
        Using p As Process = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    Private Shared Function Messages() As List(Of String)
        Dim list As New List(Of String)
        For Each entry As TerminalLog In TerminalLog.GetListByUserID(0)
            list.Add(entry.Message)
        Next
        Return list
    End Function

    <Fact>
    Public Sub StartAppRunsAnIniSectionWithItsPlaceholdersAndADatabaseAppAndLogsThem()
        Dim output As String = Path.GetTempFileName()
        Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Environment.UserName))
        File.Copy("/bin/sh", Path.Combine(Path.GetTempPath(), Environment.UserName, "nvsh"), True)
        WriteIni("[Echo]" & vbLf & "Application=" & Path.Combine(Path.GetTempPath(), "%USERNAME%", "nvsh") & vbLf & "Arguments=-c ""echo %USERNAME%/%COMPUTERNAME% > " & output & """")
        db.Scalar("INSERT INTO d_AppsTerminalServer (AppName, AppExecutePath, AppCmdArgs) VALUES ('Shell', '/bin/sh', '-c true')")
        Dim appId As String = db.Scalar("SELECT MAX(ID) FROM d_AppsTerminalServer").ToString()
        Dim screen As New StartScreen("", 1033)
        screen.StartApp("Echo")
        screen.StartApp(appId)
        For i As Integer = 1 To 300
            If Messages().Contains("ExternalProgramClosed: Echo") AndAlso Messages().Contains("ExternalProgramClosed: " & appId) Then Exit For
            Thread.Sleep(100)
        Next
        Assert.Equal(Environment.UserName & "/" & Environment.MachineName, File.ReadAllText(output).Trim())
        Assert.Subset(New HashSet(Of String)(Messages()), New HashSet(Of String) From {"ExternalProgramStarted: Echo", "ExternalProgramClosed: Echo", "ExternalProgramStarted: " & appId, "ExternalProgramClosed: " & appId})
        File.Delete(output)
    End Sub

    <Fact>
    Public Sub StartsForALogonBoxAndItsTaskBarExitEndsTheListedProcess()
        Dim listedName As String = "nvlisted" & (Process.GetCurrentProcess().Id Mod 10000)
        Dim listedPath As String = Path.Combine(Path.GetTempPath(), listedName)
        File.Copy("/bin/sleep", listedPath, True)
        Dim listed As Process = Process.Start(listedPath, "300")
        db.Scalar("INSERT INTO TD_User (NumberUser, FirstName) VALUES ('nvuser', 'Nora')")
        db.Scalar("INSERT INTO TerminalAllowServerUser (UserID, ServerID) SELECT MAX(ID), 0 FROM TD_User")
        Dim box As String = db.Scalar("SELECT MAX(ID) FROM TerminalAllowServerUser").ToString()
        WriteIni("[Start]" & vbLf & "ShowTaskBar=true" & vbLf & "LockApps=true" & vbLf & "UseDesktop=true" & vbLf &
            "[Desktop]" & vbLf & "CloseApp=1" & vbLf & "CloseApp1=" & listedName)
        Dim program As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(dir, "NorraVia.exe") & """ " & box) With {.UseShellExecute = False})
        Dim exitButton As String = ""
        For i As Integer = 1 To 300
            exitButton = Xdo("search --name ""^Exit$""")
            If exitButton.Length > 0 Then Exit For
            Thread.Sleep(100)
        Next
        Thread.Sleep(500)
        Assert.False(program.HasExited)
        Xdo("mousemove --window " & exitButton & " 5 5 click 1")
        Assert.True(program.WaitForExit(30000))
        Assert.True(listed.WaitForExit(5000))
        File.Delete(listedPath)
    End Sub
End Class
