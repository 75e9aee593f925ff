Imports System.Drawing.Drawing2D
Imports System.Threading

''' <summary>
''' Start of NorraVia and the globals that StartScreen reads. The command line is the logon box
''' (TerminalAllowServerUser) id, optionally followed by "t" for the forced-logoff page; the
''' database and the terminal server come from the [Database] section of NorraVia.ini.
''' </summary>
Module MainModule
    Public oLoginUser As String()
    Public TerminalLogIn As Boolean = False
    ''' <summary>Key that TermSqlService (025) takes from its callers when ConnectStringIsWebService is set.</summary>
    Public Const DEFAULT_ACCESS_KEY As String = "{D5DC9FC6-402F-47D6-ABFE-665332680A3C}"
    Public MDI_SERVER_CONNECTIONSTRING As String = ""
    Public MDI_SERVER_CONNECTIONSTRING_ALT As String = ""
    Public MDI_SERVER_CONNECTTIMEOUT As Integer = 5
    Public MDI_SERVER_USEWEBSERVICE As Boolean = False
    Public MDI_APP_SERVER As String = ""
    ''' <summary>Environment variable that holds the Windows user name when the logon name differs.</summary>
    Public Const MDI_TRUE_USERNAME_VARIABLE As String = "NORRAVIA_USERNAME"
    Public frmHelpBrowser As HelpScreen

    Sub Main(ByVal args As String())
        oLoginUser = args
        Dim ini As New IniFile()
        MDI_SERVER_CONNECTIONSTRING = ini.IniReadValue("Database", "ConnectString", "")
        MDI_SERVER_CONNECTIONSTRING_ALT = ini.IniReadValue("Database", "ConnectStringAlternate", "")
        MDI_SERVER_CONNECTTIMEOUT = CInt(ini.IniReadValue("Database", "DefaultConnectTimeOut", "5"))
        MDI_SERVER_USEWEBSERVICE = CBool(ini.IniReadValue("Database", "ConnectStringIsWebService", "false"))
        MDI_APP_SERVER = ini.IniReadValue("Database", "ServerAccessKey", "")
        Application.EnableVisualStyles()
        Application.Run(New StartScreen("", Thread.CurrentThread.CurrentCulture.LCID))
    End Sub

    ''' <summary>The text of a message by its number; no language table ships, so the default.</summary>
    Public Function ml_string(ByVal id As Integer, ByVal sDefault As String) As String
        Return sDefault
    End Function

    ''' <summary>The outline of r with its corners rounded by radius (pixels).</summary>
    Public Function GetRoundedRect(ByVal r As Rectangle, ByVal radius As Integer) As GraphicsPath
        Dim d As Integer = Math.Max(1, Math.Min(radius * 2, Math.Min(r.Width, r.Height)))
        Dim path As New GraphicsPath()
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function
End Module
