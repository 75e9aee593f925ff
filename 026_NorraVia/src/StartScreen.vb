' Runs a start screen inside an embedded WebBrowser and exposes this form to page script through
' IBrowserhelper, so pages can read the logged-on user's data, list and launch applications, open
' help and control the window. Load reads settings from an IniFile. It resolves an optional
' numeric startup user to a user record and its app list, saves a session record as Logon,
' optionally shows a TaskBar, and navigates to the configured start page. StartApp and
' Process_Exited share the oUserApps dictionary under a lock and write a log entry when each
' program starts and ends. FormClosed undoes this setup in a fixed order and ends the process, and
' GetIniValue lets a per-user section prefix chosen during Load override any setting.
Imports System.Text
Imports System.Threading
Imports System.IO
Imports TORBELIO.Terminal.TerminalData
Imports TORBELIO.Terminal.TerminalData.Connection
Imports System.Runtime.InteropServices
Imports System.Globalization

''' <summary>
''' ComVisible(True) is what lets the WebBrowser hand this object to page script as window.external,
''' which Load sets up through ObjectForScripting. Every public IBrowserhelper member is therefore
''' callable from the loaded HTML.
''' </summary>
<Runtime.InteropServices.ComVisible(True)> Public Class StartScreen
    Implements IBrowserhelper


#Region "MAIN VARIABLES AND FUNCTIONS"

    Private bBeginTable As Boolean
    Private bScriptEnable As Boolean
    Private sStartupUser As String = ""
    Private sLoginScript As String = ""
    Private iLogOnUserId As Integer = 0
    Private sStartUrl As String = ""
    ''' <summary>
    ''' Cleared by the first DocumentCompleted event.
    ''' </summary>
    Private bFirstTime As Boolean = True
    Private fPing As Single = 0.01
    Private sCommandLine As String = ""
    Private iniExternalApplications As IniFile = Nothing
    ''' <summary>
    ''' Looked up from the numeric startup user in Load. It supplies the UserID that becomes
    ''' iLogOnUserId and the AppList that fills aUserApps.
    ''' </summary>
    Private sLoginBox As TORBELIO.Terminal.TerminalData.TerminalAllowServerUser
    Private oUser As TORBELIO.Terminal.TerminalData.TerminalUser
    Private bUnknownUser As Boolean = False
    ''' <summary>
    ''' Holds only entries whose AppData is not Nothing, which is why AppListHtml dereferences
    ''' AppData without checking. The same list feeds AppCount, the TaskBar and the autostart pass
    ''' in Shown.
    ''' </summary>
    Private aUserApps As List(Of TORBELIO.Terminal.TerminalData.TerminalUserApps)
    Private bShowClose As Boolean = True
    Private bShowMini As Boolean = True
    Private bUseTaskBar As Boolean = False
    Private bLockApps As Boolean = False
    Private bLockAtStart As Boolean = False
    ''' <summary>
    ''' Set from LogOffAtApplicationExit. When true, FormClosed logs off the Windows user through
    ''' ShutDownUser.
    ''' </summary>
    Private bLogoffIsSessionEnd As Boolean = False
    Private sHelpFilesDirectory As String = ""
    Private cUserApps As TaskBar
    ''' <summary>
    ''' Server ID from the MDI_APP_SERVER access key, or else from the LogOnIdServer setting. It is
    ''' stored on the session record and used by AppListHtml to query Logon sessions.
    ''' </summary>
    Private iTestServer As Integer = 0
    Private oStartUser As StartUser
    ''' <summary>
    ''' True when the second oLoginUser element is "t" in any case. It replaces the start page with
    ''' force_logoff.htm and switches AppListHtml to its session-list mode.
    ''' </summary>
    Private bForceLogoff As Boolean = False
    ''' <summary>
    ''' Either empty or a matched suffix plus "_". GetIniValue prepends it to section names so a
    ''' per-user section overrides the shared one.
    ''' </summary>
    Private sNumberPrefix As String = ""
    Private oCurrentSession As TerminalSession
    Private bUseDesktop As Boolean = False
    ''' <summary>
    ''' Maps each started Process to the name passed to StartApp. It is locked because
    ''' Process_Exited runs on a thread-pool thread while StartApp runs on the UI thread.
    ''' </summary>
    Private oUserApps As Dictionary(Of Process, String)
    ''' <summary>
    ''' "_g" under a German culture and empty otherwise. It is appended to section or key names to
    ''' pick language-specific settings.
    ''' </summary>
    Private sLang As String = ""

    Private Const WTS_CURRENT_SERVER_HANDLE As Long = 0&

    ''' <summary>
    ''' Creates the IniFile and the process dictionary before Load runs, because Load and StartApp
    ''' read both without null checks.
    ''' </summary>
    Public Sub New(ByVal LCID As Integer)
        InitializeComponent()
        iniExternalApplications = New IniFile()
        oUserApps = New Dictionary(Of Process, String)
    End Sub

    ''' <summary>
    ''' Used by FromOpenNew. The Url only survives when no StartScreen start key is configured,
    ''' because Load overwrites sStartUrl whenever that key has a value.
    ''' </summary>
    Public Sub New(ByVal Url As String, ByVal LCID As Integer)
        Me.New(LCID)
        If Not String.IsNullOrEmpty(Url) Then
            sStartUrl = Url
        End If
    End Sub

    ''' <summary>
    ''' The field order and types must match the native session-info record: an integer session ID,
    ''' a pointer to an ANSI station name (the A entry point is used) and the state. Marshal.SizeOf
    ''' of this layout is the stride used to walk the returned array.
    ''' </summary>
    Private Structure WTS_SESSION_INFO
        Public SessionID As Integer

        Public pWinStationName As IntPtr

        Public state As WTS_CONNECTSTATE_CLASS
    End Structure

    ''' <summary>
    ''' The members are read straight from native memory, so their order, and therefore their
    ''' ordinal values, must stay as declared.
    ''' </summary>
    Private Enum WTS_CONNECTSTATE_CLASS

        ''' <summary>
        ''' A user is logged on to the session.
        ''' </summary>
        WTSActive

        ''' <summary>
        ''' The session is in the process of connecting to a client.
        ''' </summary>
        WTSConnected

        ''' <summary>
        ''' The session is in the process of connecting to a client.
        ''' </summary>
        WTSConnectQuery

        ''' <summary>
        ''' This session is acting as a shadow session for another session.
        ''' </summary>
        WTSShadow

        ''' <summary>
        ''' The session is active, but the client has disconnected from it.
        ''' </summary>
        WTSDisconnected

        ''' <summary>
        ''' The session is waiting for a client to connect.
        ''' </summary>
        WTSIdle

        ''' <summary>
        ''' The session is listening for connections.
        ''' </summary>
        WTSListen

        ''' <summary>
        ''' The session is being reset.
        ''' </summary>
        WTSReset

        ''' <summary>
        ''' The session client is downloading files as part of the 
        ''' initialization process.
        ''' </summary>
        WTSDown

        ''' <summary>
        ''' The session client is being initialized.
        ''' </summary>
        WTSInit
    End Enum

    ''' <summary>
    ''' Uses the ANSI variant, so the station names are read with PtrToStringAnsi. A nonzero result
    ''' means success, and the returned buffer is released with WTSFreeMemory.
    ''' </summary>
    <DllImport("wtsapi32.dll", EntryPoint:="WTSEnumerateSessionsA")> _
    Private Shared Function WTSEnumerateSessions(ByVal hServer As Integer, ByVal Reserved As _
    Integer, ByVal Version As Integer, ByRef pSessionInfo As IntPtr, ByRef _
    pCount As Integer) As Integer
    End Function

    <DllImport("wtsapi32.dll", EntryPoint:="WTSFreeMemory")> _
    Private Shared Sub WTSFreeMemory(ByVal pMemory As IntPtr)
    End Sub

    ''' <summary>
    ''' Returns the window-station names of the local sessions that are Active or Connected. On any
    ''' exception the error is logged and the names gathered so far are returned, so the list may be
    ''' empty.
    ''' </summary>
    Private Function GetTerminalServerConnectedUsers() As List(Of String)
        Dim cRet As New List(Of String)
        Try
            ' Allocate pointers for the function's return values.
            Dim plCount As Integer = 0
            Dim ppSessionInfo As IntPtr = IntPtr.Zero

            ' Fetch the sessions.
            Dim iResult As Integer
            ' Server handle 0 selects the current server, and the version argument must be 1. The
            ' count and array pointer come back through the ByRef arguments.
            iResult = WTSEnumerateSessions(0, 0, 1, ppSessionInfo, plCount)
            If iResult = 0 Then
                Exit Try
            End If

            If ppSessionInfo.Equals(IntPtr.Zero) Then
                ' NOTHING RETURNED.
                Exit Try
            End If

            ' Create a managed instance of the structure.
            Dim pInfo As New WTS_SESSION_INFO

            ' Get a auto-Incrementing pointer to the first member of the structure.
            Dim iIncrementSize As Integer = Marshal.SizeOf(pInfo)
            ' Each entry sits at base + index × stride, and ToInt64 keeps the pointer arithmetic
            ' valid on 64-bit. There the sequential layout is 4 + 4 padding + 8 + 4 + 4 padding =
            ' 24 bytes, so entry 2 starts 48 bytes past the base.
            For iCount As Integer = 0 To plCount - 1 Step 1
                pInfo = CType(Marshal.PtrToStructure( _
                    New IntPtr(ppSessionInfo.ToInt64() + iCount * iIncrementSize) _
                    , GetType(WTS_SESSION_INFO)), WTS_SESSION_INFO)
                If pInfo.pWinStationName.Equals(IntPtr.Zero) Then
                    Continue For
                End If
                ' Disconnected, idle, listening and every other state are skipped, so only
                ' sessions with a live or connecting client are reported.
                If Not (pInfo.state = WTS_CONNECTSTATE_CLASS.WTSConnected Or pInfo.state = WTS_CONNECTSTATE_CLASS.WTSActive) Then
                    Continue For
                End If

                Dim sConnectedUser As String = Marshal.PtrToStringAnsi(pInfo.pWinStationName)
                If String.IsNullOrEmpty(sConnectedUser) Then
                    Continue For
                End If
                cRet.Add(sConnectedUser)
            Next iCount

            ' MSDN: Once the WTS object returns the required information, the
            ' memory should be cleared afterwards by calling the following function. 
            WTSFreeMemory(ppSessionInfo)
        Catch ex As Exception
            ' Every failure in this class is handled the same way: a timestamp and the exception
            ' text are appended to Constants.sErrorLog, and execution continues.
            File.AppendAllText(Constants.sErrorLog, Date.Now.ToString() & vbNewLine & ex.ToString())
        End Try
        Return cRet
    End Function

    Private Sub StartScreen_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

    End Sub

    ' LOGOFF USER
    '
    ' In the WinUser.h file
    Public Const EWX_LOGOFF As Integer = 0

    ' The LogOff subroutine calls the API ExitWindowsEx(), the
    ' constant EWX_LOGOFF as the uFlags parameter --  the dwReserved
    ' parameter is not used and can be set to zero.
    Declare Function ExitWindowsEx Lib "user32" (ByVal uFlags As Integer, _
       ByVal dwReserved As Integer) As Integer

    ''' <summary>
    ''' Cleanup runs in this order: detach and close the taskbar, kill the configured desktop
    ''' processes, log off if configured, mark the session record Logoff, then restore the
    ''' desktop. The End statement at the bottom stops the whole process at once, so any new cleanup
    ''' must go above it.
    ''' </summary>
    Private Sub StartScreen_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If Not cUserApps Is Nothing Then
            ' The handler is detached first so that TaskBar events can no longer call back into
            ' FormClose once teardown has started.
            RemoveHandler cUserApps.Doexit, AddressOf cUserApps_Doexit
            cUserApps.Close()
            cUserApps.Dispose()
            cUserApps = Nothing
        End If

        Try
            If bUseDesktop Then
                ' Despite its name, StartUsingDesktop kills the processes listed in the startup
                ' section. A failure is logged here so that logoff, the session save and the
                ' desktop restore still run.
                StartUsingDesktop()
            End If
        Catch ex As Exception
            File.AppendAllText(Constants.sErrorLog, Date.Now.ToString() & vbNewLine & ex.ToString())
        End Try

        If bLogoffIsSessionEnd Then
            ' Runs before the session record is saved. The save below still executes in this
            ' process afterwards.
            ShutDownUser()
        End If

        Try
            If Not oCurrentSession Is Nothing Then
                ' Closes the same record that Load saved as Logon. When Load found no user, no
                ' record exists and nothing is written.
                oCurrentSession.CurrentState = TerminalSession.SessionStates.Logoff
                oCurrentSession.Save()
            End If
        Catch ex As Exception
            File.AppendAllText(Constants.sErrorLog, Date.Now.ToString() & vbNewLine & ex.ToString())
        End Try

        If Not oStartUser Is Nothing Then
            ' Set only when LockAtStart created oStartUser in Load, so the desktop is restored
            ' only if it was taken down.
            oStartUser.RestoreDesktop()
            oStartUser = Nothing
        End If

        End
    End Sub

    Private Sub StartScreen_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    Private Sub StartScreen_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '  LCID ID
        ' 1025  Arabic
        ' 1026  Bulgarian
        ' 1027  Catalan
        ' 1028  Chinese (Taiwan Region)
        ' 1029  Czech
        ' 1030  Danish
        ' 1031  German (Standard)
        ' 1032  Greek
        ' 1033  English (United States)
        ' 1034  Spanish (Traditional Sort)
        ' 1035  Finnish
        ' 1036  French (Standard)
        ' 1037  Hebrew
        ' 1038  Hungarian
        ' 1039  Icelandic
        ' 1040  Italian (Standard)
        ' 1041  Japanese
        ' 1042  Korean
        ' 1043  Dutch (Standard)
        ' 1044  Norwegian (Bokmål)
        ' 1045  Polish
        ' 1046  Portuguese (Brazil)
        ' 1048  Romanian
        ' 1049  Russian
        ' 1050  Croatian
        ' 1051  Slovak
        ' 1052  Albanian
        ' 1053  Swedish
        ' 1054  Thai
        ' 1055  Turkish
        ' 1056  Urdu
        ' 1057  Indonesian
        ' 1058  Ukrainian
        ' 1059  Belarusian
        ' 1060  Slovenian
        ' 1061  Estonian
        ' 1062  Latvian
        ' 1063  Lithuanian
        ' 1066  Vietnamese
        ' 1069  Basque
        ' 1070  Serbian
        ' 1072  Kyrgyz (Cyrillic)
        ' 1081  Indic
        ' 1086  Malay (Malaysia)
        ' 1087  Kazakh
        Dim LCID As Integer = Threading.Thread.CurrentThread.CurrentCulture.LCID
        ' Only 1031 (German) keeps its culture and gets the "_g" suffix. Every other culture, for
        ' example 1036, is forced to 1033 (English, United States) for both culture and UI
        ' culture, and sLang stays empty.
        Select Case LCID
            Case 1031 ' GERMAN
                sLang = "_g"
            Case Else
                sLang = ""
                Thread.CurrentThread.CurrentCulture = New CultureInfo(1033)
                Thread.CurrentThread.CurrentUICulture = New CultureInfo(1033)
        End Select

        ' Script errors are hidden by default. Setting IsDebug to True turns them back on together
        ' with the context menu.
        WebBrowser1.ScriptErrorsSuppressed = True

        Me.Text = "IXRORIO EXPLORER"

        aUserApps = New List(Of TORBELIO.Terminal.TerminalData.TerminalUserApps)

        TerminalLogIn = False
        ' The default connection settings are applied only when no AccessKey has been set yet. An
        ' already assigned key leaves all five shared values as they are.
        If AccessKey.Equals(System.Guid.Empty) Then
            AccessKey = New System.Guid(DEFAULT_ACCESS_KEY)
            DefaultConnectionString = MDI_SERVER_CONNECTIONSTRING
            AlternateConnectionString = MDI_SERVER_CONNECTIONSTRING_ALT
            DefaultConnectTimeOut = MDI_SERVER_CONNECTTIMEOUT
            ConnectStringIsWebService = MDI_SERVER_USEWEBSERVICE
        End If

        ' Element 0 is the startup user ID, and an optional element 1 equal to "t" or "T" requests
        ' forced logoff.
        If Not oLoginUser Is Nothing Then
            If oLoginUser.Length > 0 Then
                sStartupUser = oLoginUser(0)
                Try
                    If oLoginUser.Length > 1 Then
                        If oLoginUser(1).ToLower() = "t" Then
                            bForceLogoff = True
                        End If
                    End If
                Catch ex As Exception
                    File.AppendAllText(Constants.sErrorLog, Date.Now.ToString() & vbNewLine & ex.ToString())
                End Try
            End If
        End If

        Try
            ' Convert.ToBoolean accepts "true" or "false" in any case. Any other text, such as
            ' "yes", throws and jumps to the outer Catch, which sets bUnknownUser and skips the
            ' remaining settings and the whole login.
            bLogoffIsSessionEnd = System.Convert.ToBoolean(iniExternalApplications.IniReadValue("Start", "LogOffAtApplicationExit", "false"))
            bShowClose = System.Convert.ToBoolean(iniExternalApplications.IniReadValue("Start", "ShowCloseButton", "true"))
            bShowMini = System.Convert.ToBoolean(iniExternalApplications.IniReadValue("Start", "ShowMinimizeButton", "true"))
            bUseTaskBar = System.Convert.ToBoolean(iniExternalApplications.IniReadValue("Start", "ShowTaskBar", "false"))
            bLockAtStart = System.Convert.ToBoolean(iniExternalApplications.IniReadValue("Start", "LockAtStart", "false"))
            bLockApps = System.Convert.ToBoolean(iniExternalApplications.IniReadValue("Start", "LockApps", "false"))
            bUseDesktop = System.Convert.ToBoolean(iniExternalApplications.IniReadValue("Start", "UseDesktop", "false"))

            ' A value that is not a valid Guid, or a key with no server record, is swallowed
            ' silently, and iTestServer stays 0 so the LogOnIdServer setting is used instead.
            If Not String.IsNullOrEmpty(MDI_APP_SERVER) Then

                Try
                    Dim oApp As TORBELIO.Terminal.TerminalData.TerminalServer = TORBELIO.Terminal.TerminalData.TerminalServer.GetByAccessKey(New System.Guid(MDI_APP_SERVER))
                    If Not oApp Is Nothing Then
                        iTestServer = oApp.ID
                    End If
                Catch ex As Exception

                End Try
            End If
            If iTestServer <= 0 Then
                iTestServer = System.Convert.ToInt32(iniExternalApplications.IniReadValue("Start", "LogOnIdServer", "0"))
            End If
            sHelpFilesDirectory = iniExternalApplications.IniReadValue("Start", "HelpFilesDirectory", "")
            ' Values that begin with Constants.sPathVariable are resolved against the folder of
            ' the running assembly. Substring(2) drops the first two characters before combining.
            If sHelpFilesDirectory.StartsWith(Constants.sPathVariable) Then
                Dim sHelpfile As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.[GetType]().Assembly.Location), sHelpFilesDirectory.Substring(2))
                sHelpFilesDirectory = sHelpfile
            End If

            ' StartUser is created before the shell processes are killed, so FormClosed has an
            ' object whose RestoreDesktop it can call.
            If bLockAtStart Then
                oStartUser = New StartUser()
                CloseUserDesktop()
            End If

            Trace.WriteLine("BEGINE STARTSREEN LOGIN USER " & sStartupUser)

            ' The login chain runs from the numeric startup user to the TerminalAllowServerUser
            ' record and then to the TerminalUser. A non-numeric value or a missing record leaves
            ' oUser Nothing, so every User* property returns "" and no session record is saved.
            If Not String.IsNullOrEmpty(sStartupUser) Then
                If IsNumeric(sStartupUser) Then
                    sLoginBox = TORBELIO.Terminal.TerminalData.TerminalAllowServerUser.Create(CInt(sStartupUser))
                    If Not sLoginBox Is Nothing Then
                        Trace.WriteLine("FOUND logonbox ")
                        oUser = TORBELIO.Terminal.TerminalData.TerminalUser.Create(sLoginBox.UserID)

                        iLogOnUserId = sLoginBox.UserID

                        If Not oUser Is Nothing Then
                            Trace.WriteLine("FOUND USER ")

                            Dim sMultiUserRegex As String = iniExternalApplications.IniReadValue("Start", "MultiUserRegexStartAppWindow", "")

                            Dim sUserNameFromWin As String = oUser.NumberUser

                            ' The base key holds a count N, and keys 1..N hold suffixes matched
                            ' literally with EndsWith, ignoring case. With N = "2", suffix 1 =
                            ' "A", suffix 2 = "B" and NumberUser "1234B", suffix 1 fails, suffix 2
                            ' matches, and sNumberPrefix becomes "B_". A non-integer count such as
                            ' "2.5" passes IsNumeric but makes Integer.Parse throw into the outer
                            ' Catch.
                            If Not String.IsNullOrEmpty(sMultiUserRegex) AndAlso IsNumeric(sMultiUserRegex) Then

                                ' TRY TO REMOVE MULTIUSERPREFIX FROM WINLOGON NAME
                                Dim iCount As Integer = Integer.Parse(sMultiUserRegex)
                                For i As Integer = 1 To CInt(sMultiUserRegex)
                                    Dim sMultiUserRegexRead As String = iniExternalApplications.IniReadValue("Start", "MultiUserRegexStartAppWindow" & i, "")
                                    If String.IsNullOrEmpty(sMultiUserRegexRead) Then
                                        Continue For
                                    End If
                                    If Not sUserNameFromWin.EndsWith(sMultiUserRegexRead, StringComparison.InvariantCultureIgnoreCase) Then
                                        Continue For
                                    End If
                                    sNumberPrefix = sMultiUserRegexRead & "_"
                                    Exit For
                                Next i
                            End If

                            ' Entries without AppData are dropped here, once, so later consumers
                            ' can assume it is present.
                            If Not sLoginBox.AppList Is Nothing Then
                                For Each tAppData As TORBELIO.Terminal.TerminalData.TerminalUserApps In sLoginBox.AppList
                                    If tAppData.AppData Is Nothing Then
                                        Continue For
                                    End If
                                    aUserApps.Add(tAppData)
                                Next
                            End If

                            ' The session record is written as Logon only once a user is
                            ' found, and FormClosed later sets the same record to Logoff. The
                            ' logon name from Environment.UserName is replaced by the
                            ' MDI_TRUE_USERNAME_VARIABLE environment variable when that is set.
                            Try
                                ' SessionLogonUser is compared later by AppListHtml against live
                                ' station names, so its value decides which sessions appear in
                                ' forced-logoff mode.
                                oCurrentSession = New TerminalSession()
                                oCurrentSession.SessionUser = iLogOnUserId
                                oCurrentSession.SessionServer = iTestServer
                                oCurrentSession.CurrentState = TerminalSession.SessionStates.Logon
                                oCurrentSession.SessionLogonUser = System.Environment.UserName
                                Dim sWindowsUserName As String = System.Environment.GetEnvironmentVariable(MDI_TRUE_USERNAME_VARIABLE)
                                If Not String.IsNullOrEmpty(sWindowsUserName) Then
                                    oCurrentSession.SessionLogonUser = sWindowsUserName
                                End If
                                oCurrentSession.Save()
                            Catch ex As Exception
                                File.AppendAllText(Constants.sErrorLog, Date.Now.ToString() & vbNewLine & ex.ToString())
                            End Try

                        End If
                    End If
                End If
            End If

            ' The window title can also be overridden per user prefix, and it falls back to the
            ' built-in title when no value is configured.
            Me.Text = GetIniValue("Start", Constants.sNameKey, "IXRORIO EXPLORER", sNumberPrefix)
        Catch ex As Exception
            File.AppendAllText(Constants.sErrorLog, Date.Now.ToString() & vbNewLine & ex.ToString())
            bUnknownUser = True
        End Try

        ' The TaskBar is built only after the prefix and the app list are known. Its exit button
        ' is shown only when LockApps is set, and its Doexit is routed through FormClose so the
        ' same close rules apply.
        If bUseTaskBar Then
            cUserApps = New TaskBar(sLang)
            cUserApps.UserPrefix = sNumberPrefix
            cUserApps.ShowExit = bLockApps
            AddHandler cUserApps.Doexit, AddressOf cUserApps_Doexit
            cUserApps.LoadSettings()
            cUserApps.SetAppList(aUserApps, Me.Handle)
            cUserApps.Show()
        End If


        ' The start page is searched in this order: prefixed language section, plain language
        ' section, prefixed plain section, plain section. For prefix "B_" under German, that is
        ' B_StartScreen_g, StartScreen_g, B_StartScreen, StartScreen. If all are empty, the URL
        ' given to the constructor is kept.
        Dim sStart As String = GetIniValue("StartScreen" & sLang, Constants.sStartKey, "", sNumberPrefix)
        If String.IsNullOrEmpty(sStart) Then
            sStart = GetIniValue("StartScreen", Constants.sStartKey, "", sNumberPrefix)
        End If
        If Not String.IsNullOrEmpty(sStart) Then
            If sStart.StartsWith(Constants.sPathVariable) Then
                sStart = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.[GetType]().Assembly.Location), sStart.Substring(2))
            End If
            sStartUrl = sStart
        End If
        Trace.WriteLine("STARTSREEN LOGIN URL " & sStart & vbNewLine & " LOGIN STARTURL IS " & sStartUrl)

        Me.AutoScroll = False
        ' Must be set before Navigate so the first page can reach this object through
        ' window.external.
        WebBrowser1.ObjectForScripting = Me
        ' Forced logoff overrides any configured or passed start page with force_logoff.htm from
        ' the assembly folder.
        If bForceLogoff Then
            sStartUrl = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.[GetType]().Assembly.Location), "force_logoff.htm")
        End If

        WebBrowser1.IsWebBrowserContextMenuEnabled = False

        ' With no configured page and no constructor Url, only Constants.sHtmlPrefix is navigated.
        WebBrowser1.Navigate(Constants.sHtmlPrefix & sStartUrl)
        FormCenter()
    End Sub

    ''' <summary>
    ''' With a prefix, the prefixed section is read first. An empty value there counts as absent and
    ''' falls back to the plain section, and only that fallback read uses sDefault. For example,
    ''' prefix "B_" with B_Start empty and Start holding "X" returns "X".
    ''' </summary>
    Private Function GetIniValue(ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String, ByVal sNumberPrefix As String) As String
        Dim cRet As String
        If Not String.IsNullOrEmpty(sNumberPrefix) Then
            Dim sIniValue As String = iniExternalApplications.IniReadValue(sNumberPrefix & sSection, sKey, "")
            If String.IsNullOrEmpty(sIniValue) Then
                cRet = iniExternalApplications.IniReadValue(sSection, sKey, sDefault)
            Else
                cRet = sIniValue
            End If
        Else
            cRet = iniExternalApplications.IniReadValue(sSection, sKey, sDefault)
        End If
        Return cRet
    End Function

    ''' <summary>
    ''' Kills every process named by Constants.sExplorer. Each failure is ignored without logging,
    ''' so the remaining processes are still attempted.
    ''' </summary>
    Private Sub CloseUserDesktop()
        Try
            Dim aProcess() As Process
            aProcess = Process.GetProcessesByName(Constants.sExplorer)
            For i As Integer = aProcess.Length - 1 To 0 Step -1
                Try
                    aProcess(i).Kill()
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub


    Private Sub StartUsingDesktop()
        ' The startup section holds a count N under sStartAppKey and process names under
        ' sStartAppKey1..N. A non-integer count throws to the caller, which logs it in FormClosed.
        Dim iMasterDesktop As Integer = Convert.ToInt32(iniExternalApplications.IniReadValue(Constants.sConfigStartupSection, Constants.sStartAppKey, "0"))

        For i As Integer = 1 To iMasterDesktop
            Dim sName As String = iniExternalApplications.IniReadValue(Constants.sConfigStartupSection, Constants.sStartAppKey & i.ToString(), "")
            If String.IsNullOrEmpty(sName) Then
                Continue For
            End If

            Dim aCloseProcess() As Process

            aCloseProcess = Process.GetProcessesByName(sName)

            ' Waits up to 20 seconds for each killed process, so shutdown can stall for that long
            ' per stubborn process before moving on.
            For Each aProcessKill As Process In aCloseProcess

                Try
                    aProcessKill.Kill()
                    aProcessKill.WaitForExit(20000)
                Catch ex As Exception
                    File.AppendAllText(Constants.sErrorLog, Date.Now.ToString() & vbNewLine & ex.ToString())
                End Try
            Next aProcessKill

        Next i
    End Sub

    ''' <summary>
    ''' Routed through FormClose, so a TaskBar exit does nothing when the close button is disabled,
    ''' and it asks for confirmation when a close prompt is configured.
    ''' </summary>
    Private Sub cUserApps_Doexit(ByVal sender As Object, ByVal args As System.EventArgs)
        FormClose()
    End Sub

    Public Sub ShutDownUser()
        Try
            ' EWX_LOGOFF (0) logs off the interactive user. The return value is not checked.
            Dim iRet As Integer = ExitWindowsEx(EWX_LOGOFF, 0)
        Catch ex As Exception
            File.AppendAllText(Constants.sErrorLog, Date.Now.ToString() & vbNewLine & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' These four geometry properties map directly onto the form so page script can size and place
    ''' the window.
    ''' </summary>
    Public Property WindowWidth() As Integer Implements IBrowserhelper.WindowWidth
        Get
            Return Me.Width
        End Get
        Set(ByVal value As Integer)
            Me.Width = value
        End Set
    End Property

    Public Property WindowHeight() As Integer Implements IBrowserhelper.WindowHeight
        Get
            Return Me.Height
        End Get
        Set(ByVal value As Integer)
            Me.Height = value
        End Set
    End Property

    Public Property WindowTop() As Integer Implements IBrowserhelper.WindowTop
        Get
            Return Me.Top
        End Get
        Set(ByVal value As Integer)
            Me.Top = value
        End Set
    End Property

    Public Property WindowLeft() As Integer Implements IBrowserhelper.WindowLeft
        Get
            Return Me.Left
        End Get
        Set(ByVal value As Integer)
            Me.Left = value
        End Set
    End Property

    ''' <summary>
    ''' Centers the form within the working area's width and height. For a 1920×1040 working area
    ''' and an 800×600 form, Left = 960 − 400 = 560 and Top = 520 − 300 = 220.
    ''' </summary>
    Public Sub FormCenter() Implements IBrowserhelper.FormCenter
        Dim oScreen As Screen = Screen.FromControl(Me)
        Me.Left = CInt(oScreen.WorkingArea.Width / 2 - Me.Width / 2)
        Me.Top = CInt(oScreen.WorkingArea.Height / 2 - Me.Height / 2)
        oScreen = Nothing
    End Sub

    ''' <summary>
    ''' With the close button disabled, this does nothing. With no prompt text under sCloseKey plus
    ''' sLang, it closes at once. Otherwise it asks Yes/No with No preselected. Closing any
    ''' StartScreen runs FormClosed, whose End stops the whole process.
    ''' </summary>
    Public Sub FormClose() Implements IBrowserhelper.FormClose
        If bShowClose Then
            Dim sTitle As String = iniExternalApplications.IniReadValue("Start", Constants.sCloseKey & sLang, "")
            If String.IsNullOrEmpty(sTitle) Then
                Me.Close()
                Exit Sub
            End If

            If MsgBox(sTitle, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Me.Text) = MsgBoxResult.Yes Then
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The new window runs the full Load again, including the login, the session save and the
    ''' start-page lookup. A configured start page replaces Url there.
    ''' </summary>
    Public Sub FromOpenNew(ByVal Url As String) Implements IBrowserhelper.FromOpenNew
        If String.IsNullOrEmpty(Url) Then
            Exit Sub
        End If
        Dim sStartScreen As New StartScreen(Url, Thread.CurrentThread.CurrentCulture.LCID)
        sStartScreen.Show()
    End Sub

    ' Set or get a window without borders
    Property NoBorder() As Boolean Implements IBrowserhelper.NoBorder
        Get
            Return FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        End Get
        Set(ByVal value As Boolean)
            ' False always restores Sizable, whatever border style the form had before.
            If value Then
                FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
            Else
                FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
            End If
        End Set
    End Property

    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        If bFirstTime Then
            bFirstTime = False
        End If
    End Sub

    ''' <summary>
    ''' Every request for a new browser window is cancelled, so pages must call FromOpenNew to open
    ''' another window.
    ''' </summary>
    Private Sub WebBrowser1_NewWindow(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles WebBrowser1.NewWindow
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Inverts ScrollBarsEnabled, so True hides the scroll bars.
    ''' </summary>
    Property NoScrollBars() As Boolean Implements IBrowserhelper.NoScrollBars
        Get
            Return Not WebBrowser1.ScrollBarsEnabled
        End Get
        Set(ByVal value As Boolean)
            WebBrowser1.ScrollBarsEnabled = Not value
        End Set
    End Property

    Public Sub FormShow() Implements IBrowserhelper.FormShow
        Me.Visible = True
    End Sub

    Public ReadOnly Property GetVar(ByVal Varname As String) As String
        Get
            Return ""
        End Get
    End Property

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            ' CreateParams is read when the window handle is created, so this class style only
            ' takes effect at creation time.
            Dim cp As CreateParams = MyBase.CreateParams
            ' CS_DROPSHADOW Adds a simple drop shadow effect to Forms window.
            ' At this time, the effect is only drawn once and does not
            ' update in size on resize, or control changes, changes to opacity
            ' or redraw the shadow. Therefore, maximizing or changing the visible
            ' state of a shadowed window is ill-advised.
            cp.ClassStyle = cp.ClassStyle Or &H20000
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' After the user confirms, the external executable is started hidden with SessionName as its
    ''' argument and given 30 seconds. On a timeout, HasExited is false, so only the first message
    ''' appears. A process that finishes with a nonzero exit code shows the second message instead.
    ''' </summary>
    Public Sub StartRemoteSession(ByVal SessionName As String) Implements IBrowserhelper.StartRemoteSession

        If String.IsNullOrEmpty(SessionName) Then
            Exit Sub
        End If
        If MsgBox(ml_string(11, "Do you want to see the session"), MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, ml_string(12, "Start Application")) = MsgBoxResult.Yes Then
            Dim cProcessEx As Process
            cProcessEx = Process.Start(New ProcessStartInfo() With {.FileName = "WfCPSExec.exe", .Arguments = SessionName, .CreateNoWindow = True, .WindowStyle = ProcessWindowStyle.Hidden})
            If Not cProcessEx.WaitForExit(30000) Then
                Dim sRes As MsgBoxResult = MsgBox(ml_string(13, "Could not start specified session, review user privileges and executable path."), MsgBoxStyle.OkOnly)
            End If
            If cProcessEx.HasExited AndAlso Not cProcessEx.ExitCode = 0 Then
                MsgBox(ml_string(13, "Could not start specified session, review user privileges and executable path."), MsgBoxStyle.OkOnly)
            End If
        End If
    End Sub

    ''' <summary>
    ''' ShowHelp runs even when StartApp fails, because StartApp only logs its errors.
    ''' </summary>
    Public Sub StartAppWithHelp(ByVal Name As String, ByVal File As String, ByVal AppName As String) Implements IBrowserhelper.StartAppWithHelp
        StartApp(Name)
        ShowHelp(File, AppName)
    End Sub

    ''' <summary>
    ''' Raised on a thread-pool thread because EnableRaisingEvents is set. The name is taken and the
    ''' entry removed under the lock. An untracked process is still logged, with an empty name.
    ''' </summary>
    Private Sub Process_Exited(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If Not sender Is Nothing Then
                Dim sAppName As String = ""
                Dim cProcess As Process = CType(sender, Process)
                RemoveHandler cProcess.Exited, AddressOf Process_Exited
                SyncLock oUserApps
                    If oUserApps.ContainsKey(cProcess) Then
                        sAppName = oUserApps.Item(cProcess)
                        oUserApps.Remove(cProcess)
                    End If
                End SyncLock
                Try
                    Dim lElement As New TerminalLog()
                    lElement.UserID = iLogOnUserId
                    lElement.Message = "ExternalProgramClosed: " & sAppName
                    lElement.Save()
                Catch ex As Exception
                    File.AppendAllText(Constants.sErrorLog, Date.Now.ToString() & vbNewLine & ex.ToString())
                End Try
            End If
        Catch ex As Exception
            File.AppendAllText(Constants.sErrorLog, Date.Now.ToString() & vbNewLine & ex.ToString())
        End Try
    End Sub


    ''' <summary>
    ''' A Name that parses as an integer loads that application record by ID; any other text is an
    ''' INI section name. "12" reads record 12, and "Notepad" reads section Notepad. Every failure
    ''' is logged and nothing is started.
    ''' </summary>
    Public Sub StartApp(ByVal Name As String) Implements IBrowserhelper.StartApp
        Try

            If String.IsNullOrEmpty(Name) Then
                Exit Sub
            End If
            If Not iniExternalApplications Is Nothing Then

                Dim iAppId As Integer = -1
                If Not Integer.TryParse(Name, iAppId) Then
                    iAppId = -1
                End If

                Dim cReadProcess As ProcessStartInfo = Nothing
                Select Case iAppId
                    Case -1

                        Dim sAppDesc As String = iniExternalApplications.IniReadValue(Name, Constants.sApplicationKey, "")
                        If String.IsNullOrEmpty(sAppDesc) Then
                            Exit Select
                        End If
                        ' Only the INI path checks that the expanded executable exists. A missing
                        ' file leaves cReadProcess Nothing, so nothing starts and nothing is
                        ' logged.
                        If Not File.Exists(SetUserReplacements(sAppDesc)) Then
                            Exit Select
                        End If

                        cReadProcess = New ProcessStartInfo()
                        cReadProcess.FileName = SetUserReplacements(sAppDesc)
                        cReadProcess.UseShellExecute = True

                        Dim sWorkingDir As String = iniExternalApplications.IniReadValue(Name, Constants.sWorkingDirKey, "")
                        If Not String.IsNullOrEmpty(sWorkingDir) Then
                            cReadProcess.WorkingDirectory = SetUserReplacements(sWorkingDir)
                        End If

                        Dim sCmdLine As String = iniExternalApplications.IniReadValue(Name, Constants.sCmdArgumentsKey, "")
                        If Not String.IsNullOrEmpty(sCmdLine) Then
                            cReadProcess.Arguments = SetUserReplacements(sCmdLine)
                        End If

                        ' The integer is cast to ProcessWindowStyle: 0 Normal, 1 Hidden, 2
                        ' Minimized, 3 Maximized. A non-numeric value throws into the outer Catch
                        ' before anything starts.
                        cReadProcess.WindowStyle = CInt(iniExternalApplications.IniReadValue(Name, Constants.sWindowTypeKey, "0"))
                    Case Else
                        Dim oApp As TORBELIO.Terminal.TerminalData.TerminalAppsBase = TORBELIO.Terminal.TerminalData.TerminalAppsBase.Create(iAppId)
                        If Not oApp Is Nothing Then
                            If Not String.IsNullOrEmpty(oApp.AppExecutePath) Then
                                cReadProcess = New ProcessStartInfo()
                                cReadProcess.UseShellExecute = True
                                cReadProcess.FileName = SetUserReplacements(oApp.AppExecutePath)

                                If Not String.IsNullOrEmpty(oApp.AppWorkingDir) Then
                                    cReadProcess.WorkingDirectory = SetUserReplacements(oApp.AppWorkingDir)
                                End If

                                If Not String.IsNullOrEmpty(oApp.AppCmdArgs) Then
                                    cReadProcess.Arguments = SetUserReplacements(oApp.AppCmdArgs)
                                End If
                            End If
                        End If
                End Select
                If Not cReadProcess Is Nothing Then
                    Dim cNewProcess As Process = New Process()

                    ' EnableRaisingEvents and the handler must be in place before Start, or the
                    ' Exited event of a quickly ending program would be missed.
                    cNewProcess.EnableRaisingEvents = True
                    cNewProcess.StartInfo = cReadProcess
                    AddHandler cNewProcess.Exited, AddressOf Process_Exited
                    ' With shell execution, Start can return False when no new process is created.
                    ' In that case the program is neither tracked nor logged.
                    If cNewProcess.Start() Then
                        SyncLock oUserApps
                            If Not oUserApps.ContainsKey(cNewProcess) Then
                                oUserApps.Add(cNewProcess, Name)
                            End If
                        End SyncLock
                        Try
                            Dim lElement As New TerminalLog()
                            lElement.UserID = iLogOnUserId
                            lElement.Message = "ExternalProgramStarted: " & Name
                            lElement.Save()
                        Catch ex As Exception
                            File.AppendAllText(Constants.sErrorLog, Date.Now.ToString() & vbNewLine & ex.ToString())
                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
            File.AppendAllText(Constants.sErrorLog, Date.Now.ToString() & vbNewLine & ex.ToString())
        End Try
    End Sub

    Private Function SetUserReplacements(ByVal sInputString As String) As String
        Dim cRet As String = sInputString
        If Not String.IsNullOrEmpty(sInputString) Then
            ' Change Name of user in command line
            Dim sDone As Integer = -1
            Do
                sDone = cRet.IndexOf("%USERNAME%", StringComparison.InvariantCultureIgnoreCase)
                If sDone > -1 Then
                    cRet = cRet.Remove(sDone, 10)
                    cRet = cRet.Insert(sDone, System.Environment.UserName)
                    Continue Do
                End If

                sDone = cRet.IndexOf("%COMPUTERNAME%", StringComparison.InvariantCultureIgnoreCase)
                If sDone > -1 Then
                    cRet = cRet.Remove(sDone, 14)
                    cRet = cRet.Insert(sDone, System.Environment.MachineName)
                    Continue Do
                End If

                sDone = cRet.IndexOf("%USERDOMAIN%", StringComparison.InvariantCultureIgnoreCase)
                If sDone > -1 Then
                    cRet = cRet.Remove(sDone, 12)
                    cRet = cRet.Insert(sDone, System.Environment.UserDomainName)
                    Continue Do
                End If

                sDone = cRet.IndexOf("%SESSIONNAME%", StringComparison.InvariantCultureIgnoreCase)
                If sDone > -1 Then
                    cRet = cRet.Remove(sDone, 13)
                    cRet = cRet.Insert(sDone, Process.GetCurrentProcess().SessionId.ToString())
                End If

            Loop Until sDone = -1
            ' User-specific arguments are filled in only when Load found a user.
            If Not oUser Is Nothing Then
                cRet = CStr(TORBELIO.RDPWeb.RDPInterface.UserDataArgsTokenizer.SetArgsData(cRet, oUser))
            End If
        End If
        Return cRet
    End Function

#End Region

    ''' <summary>
    ''' These user properties read the record loaded in Load and return "" when no user was found.
    ''' </summary>
    Public ReadOnly Property UserID() As String Implements IBrowserhelper.UserID
        Get
            If Not oUser Is Nothing Then
                Return oUser.NumberUser
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property UserFirstName() As String Implements IBrowserhelper.UserFirstName
        Get
            If Not oUser Is Nothing Then
                Return oUser.FirstName
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property UserLastName() As String Implements IBrowserhelper.UserLastName
        Get
            If Not oUser Is Nothing Then
                Return oUser.Name
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property UserTitle() As String Implements IBrowserhelper.UserTitle
        Get
            If Not oUser Is Nothing Then
                Return oUser.Title
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property UserFullName() As String Implements IBrowserhelper.UserFullName
        Get
            If Not oUser Is Nothing Then
                ' The inner Trim removes the space left by an empty title. Title "", FirstName
                ' "Ana" and Name "Ruiz" give "Ana Ruiz" rather than " Ana Ruiz".
                Return ((oUser.Title & " " & oUser.FirstName).Trim() & " " & oUser.Name).Trim()
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property UserCompany() As String Implements IBrowserhelper.UserCompany
        Get
            If Not oUser Is Nothing Then
                Return oUser.Company
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property AppCount() As Integer Implements IBrowserhelper.AppCount
        Get
            Return aUserApps.Count
        End Get
    End Property

    Public ReadOnly Property AppDesc(ByVal Index As Integer) As String Implements IBrowserhelper.AppDesc
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property AppIcon(ByVal Index As Integer) As String Implements IBrowserhelper.AppIcon
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property AppName(ByVal Index As Integer) As String Implements IBrowserhelper.AppName
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Works in two modes. With forced logoff it lists other users' Logon sessions on
    ''' iTestServer whose logon name appears among the live sessions. Otherwise it builds a table of
    ''' the user's apps.
    ''' </summary>
    Public ReadOnly Property AppListHtml() As String Implements IBrowserhelper.AppListHtml
        Get
            Dim cRet As String
            Dim app As New System.Text.StringBuilder()
            If bForceLogoff Then
                ' These are station names of live sessions. A stored logon user must match one of
                ' them to be listed.
                Dim aUsersToRemove As List(Of String) = GetTerminalServerConnectedUsers()
                Dim cUserLoopSes As TerminalSessionCollection = TerminalSession.GetListByServer(iTestServer, TerminalSession.SessionStates.Logon)
                app.AppendLine("<table>")
                For Each tSession As TerminalSession In cUserLoopSes
                    ' Sessions with no user, sessions belonging to the current user, sessions with
                    ' no logon name and sessions whose user record is missing are all skipped.
                    If tSession.SessionUser <= 0 Then
                        Continue For
                    End If
                    If tSession.SessionUser = iLogOnUserId Then
                        Continue For
                    End If
                    If String.IsNullOrEmpty(tSession.SessionLogonUser) Then
                        Continue For
                    End If
                    Dim oSessionUser As TerminalUser = TerminalUser.Create(tSession.SessionUser)
                    If oSessionUser Is Nothing Then
                        Continue For
                    End If

                    Dim bFoundUser As Boolean = False
                    ' The name comparison ignores case, so "USER1" matches "user1".
                    For Each sConnectedUser As String In aUsersToRemove
                        If sConnectedUser.Equals(tSession.SessionLogonUser, StringComparison.InvariantCultureIgnoreCase) Then
                            bFoundUser = True
                            Exit For
                        End If
                    Next
                    If Not bFoundUser Then
                        Continue For
                    End If

                    app.AppendLine("<tr><td>" & tSession.SessionLogonUser & "</td>")
                    app.AppendLine("<td>")
                    app.AppendLine(vbTab & vbTab & ((oSessionUser.Title & " " & oSessionUser.FirstName).Trim() & " " & oSessionUser.Name).Trim() & ml_string(15, " entry corresponds to the user ID your Windows profile to the user who connects often use a windows uesr is the creator of this profile") & oSessionUser.Company & ml_string(16, ", ") & oSessionUser.NumberUser & ml_string(17, " is laded by the loggin user sa definine who can entry in the Windows system of the user Loggin with the allower authentication of the Conection manager of the main Task Launchur. Tha allower authtetication of the main Task Launchurk is so defined only for on entry allowed). Give the username to the Task Launchur in the user") & tSession.SessionLogonUser & " this user have a different uid than the one you use for login to the Task Lanuchur so this wrong user should be dissconnected. enter the session windows of this user you can use the special button on the Task Launchur to be able to login</td></tr>")

                Next
                app.AppendLine("</table>")
                cRet = app.ToString()
                Return cRet
            End If
            If aUserApps.Count > 0 Then
                app.AppendLine("<table>")
                For Each oApp As TORBELIO.Terminal.TerminalData.TerminalUserApps In aUserApps
                    app.Append("<tr><td valign=""center"" ><img src=""")
                    If Not String.IsNullOrEmpty(oApp.AppData.AppHelpFile) And oApp.AppData.ShowHelpOnStart = 1 Then
                        app.AppendLine("file://" & oApp.AppID.ToString() & """ onClick=""javascript:window.external.ShowHelp('" & (sHelpFilesDirectory & oApp.AppData.AppHelpFile).Replace(Constants.sPathVariable, Constants.sPathVariable) & "','" & oApp.AppData.AppName & "')"" /></td>")
                    Else
                        app.AppendLine("file://" & oApp.AppID.ToString() & """ /></td>")
                    End If
                    Dim bImageStoreBytes() As Byte
                    bImageStoreBytes = oApp.AppData.AppImageStoreBytes
                    ' An empty byte array produces an empty cell instead of a broken image.
                    If bImageStoreBytes.Length = 0 Then
                        app.AppendLine("<td />")
                    Else
                        app.AppendLine("<td><img  src=""data:image/jpg;base64," & Convert.ToBase64String(bImageStoreBytes) & """ /></td>")
                    End If
                    ' The link passes AppName, so StartApp treats it as an INI section name unless
                    ' the name parses as an integer.
                    app.AppendLine("<td><a href=""javascript:window.external.StartApp('" & oApp.AppData.AppName & "');"" >" & oApp.AppData.AppNameDescription & "</a></td>")
                    If Not String.IsNullOrEmpty(oApp.AppData.AppHelpFile) Then
                        app.AppendLine("<td><img src=""imagenes/help.gif"" onClick=""javascript:window.external.ShowHelp('" & (sHelpFilesDirectory & oApp.AppData.AppHelpFile).Replace(Constants.sPathVariable, Constants.sPathVariable) & "','" & oApp.AppData.AppName & "')"" title=""" & ml_string(14, "&sa=What is the rule of this PI the PI of the User Logon Send ahninak ahnimanak ahnihamo ahocamah") & """ /></td>")
                    End If
                    app.AppendLine("</tr>")
                Next
                app.AppendLine("</table>")
            End If
            cRet = app.ToString()
            Return cRet
        End Get
    End Property

    Public ReadOnly Property NoClose() As Boolean Implements IBrowserhelper.NoClose
        Get
            Return Not bShowClose
        End Get
    End Property

    Public ReadOnly Property NoMini() As Boolean Implements IBrowserhelper.NoMini
        Get
            Return Not bShowMini
        End Get
    End Property

    ''' <summary>
    ''' Minimize and restore are honoured only when the minimize button is enabled, matching NoMini.
    ''' </summary>
    Public Sub FormMinimize() Implements IBrowserhelper.FormMinimize
        If bShowMini Then
            WindowState = FormWindowState.Minimized
        End If
    End Sub

    Public Sub FormNormal() Implements IBrowserhelper.FormNormal
        If bShowMini Then
            WindowState = FormWindowState.Normal
        End If
    End Sub

    ''' <summary>
    ''' Both arguments are required. Any help window already held in frmHelpBrowser is closed, so
    ''' only one stays open. TopMost is set after Show so the new window stays above this form.
    ''' </summary>
    Public Sub ShowHelp(ByVal File As String, ByVal AppName As String) Implements IBrowserhelper.ShowHelp
        If String.IsNullOrEmpty(File) Then
            Exit Sub
        End If
        If String.IsNullOrEmpty(AppName) Then
            Exit Sub
        End If
        Try
            File = File.Replace(Constants.sPathVariable, Constants.sPathVariable)
            If Not frmHelpBrowser Is Nothing Then
                frmHelpBrowser.Close()
            End If
            frmHelpBrowser = New HelpScreen()
            frmHelpBrowser.init(File, AppName, Me, AnchorStyles.Left, True)
            frmHelpBrowser.Show()
            frmHelpBrowser.TopMost = True

        Catch ex As Exception
            System.IO.File.AppendAllText(Constants.sErrorLog, Date.Now.ToString() & vbNewLine & ex.ToString())
        End Try
    End Sub

    Private Sub StartScreen_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        ' The rounded region is applied only in the normal state and removed when maximized or
        ' minimized. Each resize rebuilds it from the current client rectangle.
        If Me.WindowState = FormWindowState.Maximized Or Me.WindowState = FormWindowState.Minimized Then
            'turn off the Region on the form
            Me.Region = Nothing

        Else
            Me.Region = _
              New Region(GetRoundedRect(Me.ClientRectangle, 10))

        End If
    End Sub

    ''' <summary>
    ''' Guards the autostart in Shown so that it runs at most once per form.
    ''' </summary>
    Private bLoaded As Boolean = False

    Private Sub StartScreen_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        If bLoaded Then
            Exit Sub
        End If
        bLoaded = True
        If Not aUserApps Is Nothing Then
            For Each app As TORBELIO.Terminal.TerminalData.TerminalUserApps In aUserApps
                ' Bit value 1 of AccessAppFlags marks an app to autostart. Flags 3 give 3 And 1 =
                ' 1, so the app is launched; flags 2 give 0, so it is not. The AppID is passed, so
                ' StartApp takes the record-by-ID path.
                If (CInt(app.AccessAppFlags) And 1) = 1 Then
                    StartApp(app.AppID.ToString())
                End If
            Next
        End If
    End Sub

    Private Sub StartScreen_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged

    End Sub

    ''' <summary>
    ''' The setter switches script-error display and the context menu together. The getter returns
    ''' False whatever was last set.
    ''' </summary>
    Public Property IsDebug As Boolean Implements IBrowserhelper.IsDebug
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value Then
                WebBrowser1.ScriptErrorsSuppressed = False
                WebBrowser1.IsWebBrowserContextMenuEnabled = True
            Else
                WebBrowser1.ScriptErrorsSuppressed = True
                WebBrowser1.IsWebBrowserContextMenuEnabled = False
            End If
        End Set
    End Property

End Class
