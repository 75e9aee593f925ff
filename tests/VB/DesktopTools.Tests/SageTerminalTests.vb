Imports System.IO
Imports System.Windows.Forms
Imports TORBELIO.INI
Imports TORBELIO.SageTerminal
Imports Xunit

''' <summary>
''' The printer tool beside a CUPS queue (lpadmin, as root); its dialogs are closed as they come up
''' and kept with the text they showed.
''' </summary>
Public Class SageTerminalTests
    Implements IDisposable

    Private Const Queue As String = "APS-DesktopTools"
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private ReadOnly AppIni As String = Path.Combine(Dir, "j.doe", "app.ini")
    Private ReadOnly Store As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TORBELIO", "Licensing", TORBELIO.SageTerminal.My.Resources.LicenseKey & ".lic")

    Public Sub New()
        Process.Start("lpadmin", "-p " & Queue & " -E -v ipp://127.0.0.1:6310/printers/test").WaitForExit()
        Directory.CreateDirectory(Path.GetDirectoryName(AppIni))
        File.WriteAllText(AppIni, "[ApsConfig]" & vbLf & "PrinterServerName=old" & vbLf & "PrinterServerPort=old" & vbLf)
        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, TORBELIO.SageTerminal.My.Resources.DefaultIniFilename),
            "CopyPrinterDirectory=" & Dir & vbLf & "[j_doe]" & vbLf & "PrinterCount=1" & vbLf &
            "[j_doe_1]" & vbLf & "printerserver=APS-Desk" & vbLf & "appserverini=%user%/app.ini" & vbLf)
        File.Delete(Store)
    End Sub

    Private Shared Function Run(ByVal ParamArray Args() As String) As List(Of Tuple(Of Form, String))
        Dim Shown As New List(Of Tuple(Of Form, String))
        Using Closer As New Timer With {.Interval = 50, .Enabled = True}
            AddHandler Closer.Tick, Sub()
                                        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            Shown.Add(Tuple.Create(f, f.Text & vbLf & String.Join(vbLf, f.Controls.Cast(Of Control).Select(Function(c) c.Text))))
                                            f.Close()
                                        Next
                                    End Sub
            AppRun.Main(Args)
        End Using
        Return Shown
    End Function

    Private Function AppSection() As IniSection
        Return IniData.Load(AppIni)("ApsConfig")
    End Function

    <Fact>
    Public Sub DuringTheTrialTheProfileIsMappedToTheQueueInTheApplicationIni()
        Dim Dialog As FormLicenseDialog = DirectCast(Assert.Single(Run("/copyprinterprofile:j.doe")).Item1, FormLicenseDialog)
        Assert.Equal(FormLicenseDialog.LicenseModes.InTrail, Dialog.DialogMode)
        Assert.Equal(Queue, AppSection()("PrinterServerName", ""))
        Assert.Equal("ipp://127.0.0.1:6310/printers/test", AppSection()("PrinterServerPort", ""))
    End Sub

    <Fact>
    Public Sub AProfileWithoutPrinterTakesTheQueueWithAnApsPortIntoTheDefaultIniAndLogs()
        Dim DefaultIni As String = Path.Combine(Dir, "j.doe", "APS_INI", "Ansv1.ini")
        Directory.CreateDirectory(Path.GetDirectoryName(DefaultIni))
        File.Copy(AppIni, DefaultIni)
        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, TORBELIO.SageTerminal.My.Resources.DefaultIniFilename),
            "CopyPrinterDirectory=" & Dir & vbLf & "LogFile=" & Dir & "/%user%.log" & vbLf & "UseLogFile=1" & vbLf &
            "[j_doe]" & vbLf & "PrinterCount=1" & vbLf & "[j_doe_1]" & vbLf & "TsProfile=False" & vbLf & "[Spooler]" & vbLf & Queue & "=APS_1:" & vbLf)
        Run("/copyprinterprofile:j.doe")
        Assert.Equal("APS_1:", IniData.Load(DefaultIni)("ApsConfig")("PrinterServerPort", ""))
        Assert.Contains("Port for appid = '1'", File.ReadAllText(Path.Combine(Dir, "j_doe.log")))
    End Sub

    <Fact>
    Public Sub TimeModeMapsTheInitialsTypedIntoTheWindow()
        Dim Started As Boolean = False
        Using Driver As New Timer With {.Interval = 50, .Enabled = True}
            AddHandler Driver.Tick, Sub()
                                        ' The window is started (then closed) outside the tick, as Mono's timer doesn't tick
                                        ' again while a tick runs, and the licence dialog comes up on the click.
                                        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            Dim Window As FormMain = TryCast(f, FormMain)
                                            If Window Is Nothing Then
                                                f.Close()
                                            ElseIf Not Started Then
                                                Started = True
                                                Window.Controls.OfType(Of TextBox).First(Function(t) Not t.Multiline).Text = "j.doe"
                                                Window.BeginInvoke(New MethodInvoker(Sub()
                                                                                         Window.ButtonStart.PerformClick()
                                                                                         Window.Close()
                                                                                     End Sub))
                                            End If
                                        Next
                                    End Sub
            AppRun.Main(New String() {"/thetime"})
        End Using
        Assert.Equal(Queue, AppSection()("PrinterServerName", ""))
    End Sub

    <Fact>
    Public Sub AfterTheTrialNothingIsMapped()
        Directory.CreateDirectory(Path.GetDirectoryName(Store))
        File.WriteAllText(Store, "FirstStart=" & Date.Today.AddDays(-15).ToString("yyyy-MM-dd"))
        Dim Dialog As FormLicenseDialog = DirectCast(Assert.Single(Run("/copyprinterprofile:j.doe")).Item1, FormLicenseDialog)
        Assert.Equal(FormLicenseDialog.LicenseModes.Expiered, Dialog.DialogMode)
        Assert.Equal("old", AppSection()("PrinterServerName", ""))
    End Sub

    <Fact>
    Public Sub SilentConfigListsTheQueuesInTheLogWindow()
        Dim Window As Tuple(Of Form, String) = Assert.Single(Run("/silentconfig"))
        Assert.IsType(Of FormMain)(Window.Item1)
        Assert.Contains("APS process is determined = '" & Queue & "', port = 'ipp://127.0.0.1:6310/printers/test'", Window.Item2)
        Assert.Equal("old", AppSection()("PrinterServerName", ""))
    End Sub

    <Fact>
    Public Sub HelpListsTheSwitchesAndStartsNothing()
        Dim Help As Tuple(Of Form, String) = Assert.Single(Run("/help"))
        Assert.StartsWith(TORBELIO.SageTerminal.My.Resources.CmdHelpMessageBoxTitle, Help.Item2)
        Assert.Equal("old", AppSection()("PrinterServerName", ""))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("lpadmin", "-x " & Queue).WaitForExit()
        Directory.Delete(Dir, True)
        File.Delete(Store)
    End Sub
End Class
