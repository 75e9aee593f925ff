Imports TORBELIO.Terminal.TerminalData

''' <summary>
''' Bar along the bottom of the screen with a button for each of the user's apps, which starts the
''' app through the start screen, and, with ShowExit, an exit button that raises Doexit.
''' </summary>
Public Class TaskBar
    Inherits Form

    Public Event Doexit(ByVal sender As Object, ByVal args As EventArgs)
    Public Property UserPrefix As String = ""
    Public Property ShowExit As Boolean = False
    Private ReadOnly sLang As String
    Private ReadOnly pButtons As New FlowLayoutPanel With {.Dock = DockStyle.Fill}

    Public Sub New(ByVal Lang As String)
        sLang = Lang
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        TopMost = True
        Controls.Add(pButtons)
    End Sub

    ''' <summary>
    ''' Height and exit text from the [TaskBar] section (the user's prefixed section first).
    ''' </summary>
    Public Sub LoadSettings()
        Dim ini As New IniFile()
        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        Dim iHeight As Integer = CInt(ini.IniReadValue(UserPrefix & "TaskBar", "Height", ini.IniReadValue("TaskBar", "Height", "40")))
        Bounds = New Rectangle(area.Left, area.Bottom - iHeight, area.Width, iHeight)
        If ShowExit Then
            Dim oExit As New Button With {.Text = ini.IniReadValue("TaskBar", "ExitText" & sLang, "Exit"), .AutoSize = True}
            AddHandler oExit.Click, Sub() RaiseEvent Doexit(Me, EventArgs.Empty)
            pButtons.Controls.Add(oExit)
        End If
    End Sub

    Public Sub SetAppList(ByVal Apps As List(Of TerminalUserApps), ByVal StartScreenHandle As IntPtr)
        Dim oStart As IBrowserhelper = TryCast(Control.FromHandle(StartScreenHandle), IBrowserhelper)
        For Each oApp As TerminalUserApps In Apps
            Dim sAppID As String = oApp.AppID.ToString()
            Dim oButton As New Button With {.Text = oApp.AppData.AppNameDescription, .AutoSize = True}
            AddHandler oButton.Click, Sub() oStart.StartApp(sAppID)
            pButtons.Controls.Add(oButton)
        Next
    End Sub
End Class
