' Reads per-account printer profiles from an ini file next to the executable, matches them against
' the printers installed on the machine, and writes each matched printer's server and port into
' the account's target ini files. Main builds an AppRun, registers the command-line switches and
' calls Run, which parses the switches and then either shows a FormMain or goes straight to
' StartProcess. StartProcess runs the chain RunLicenseControl, SetupProfile, ReadAllPrinters and
' PrinterProfiles in that order, and each step depends on state the previous one left in the m_
' fields. The shared WriteLog sends text to the form's log through DoLog and to the file named by
' m_LogPath, which SetupProfile sets.
Imports TORBELIO.Licensing.Runtime
Imports System.Drawing.Printing
Imports System.IO
Imports System.Threading

''' <summary>
''' Keeps the state of one run: parsed switches, the loaded configuration, and the two printer
''' dictionaries that PrinterProfiles joins.
''' </summary>
Public Class AppRun

    Private m_CommandLineParser As New CommandLineParser
    Private m_StartMainForm As Boolean = False
    Private m_ShowMainForm As Boolean = False
    ''' <summary>
    ''' Account name after the domain part is removed, taken from the command-line value or
    ''' Environment.UserName; it replaces %user% in mapped ini paths.
    ''' </summary>
    Private m_CopyPrinterProfile As String = ""
    ''' <summary>
    ''' Form of m_CopyPrinterProfile with every character that is not a letter or digit turned into
    ''' "_". It names the account's ini sections and replaces %user% in the log path.
    ''' </summary>
    Private m_PrinterProfile As String = ""
    ''' <summary>
    ''' Holds the full path of the configuration ini file, not a directory.
    ''' </summary>
    Private m_ProfileFileDirectory As String = ""
    Private m_iniData As IniData
    ''' <summary>
    ''' Base directory that each printer's MappedToIni path is combined with; SetupProfile returns 0
    ''' unless it exists.
    ''' </summary>
    Private m_CopyPrinterDirectory As String = ""
    Private m_AppPrinterProfile As Boolean = True
    ''' <summary>
    ''' Printers configured for the account, keyed by PrinterName. A later section whose name is
    ''' already a key is skipped without a log entry.
    ''' </summary>
    Private m_Printers As Dictionary(Of String, PrinterInfo)
    ''' <summary>
    ''' Printers installed on the machine, keyed by printer name. PrinterServer holds that name and
    ''' PrinterPort holds the port.
    ''' </summary>
    Private m_APSPrinters As Dictionary(Of String, PrinterInfo)
    ''' <summary>
    ''' Set once a license check succeeds, so later StartProcess calls skip the check and the
    ''' dialogs.
    ''' </summary>
    Private m_LicenseMessageVisible As Boolean = False
    ''' <summary>
    ''' While this is set, the shared WriteLog also forwards each message to the form's log view.
    ''' </summary>
    Friend Shared DoLog As FormMain.DoLogDelegate = Nothing
    ''' <summary>
    ''' Shared so the shared WriteLog can read it; while it is empty, nothing is written to a file.
    ''' </summary>
    Private Shared m_LogPath As String = ""

    <STAThread>
    Public Shared Sub Main(ByVal args() As String)

        ' These two calls run before any AppRun exists, so they come before all parsing and
        ' configuration.
        SESign.CAppSign.AppID()
        Methods.AppIDClass.AppID()

        ' The switches must be registered before Run, because Run parses against the registered
        ' set.
        Dim App As New AppRun()
        App.InitCommandLineArguments()
        App.Run(args)

    End Sub

    ''' <summary>
    ''' Handles the ThreadException event of the Application control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.Threading.ThreadExceptionEventArgs" /> instance containing the event data.</param>
    Private Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        ' Shows the full exception text when there is one, and otherwise a fixed message through
        ' the same resource format. In both cases the application keeps running after OK.
        If e.Exception Is Nothing = False Then
            Dim result As DialogResult = MessageBox.Show(String.Format(My.Resources.MessageErrorMessage, e.Exception.ToString), My.Resources.MessageCloseAppTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            Dim result As DialogResult = MessageBox.Show(String.Format(My.Resources.MessageErrorMessage, "Message on appid(1435)"), My.Resources.MessageCloseAppTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub InitCommandLineArguments()

        ' Each switch pairs a name with its help text, and ShowHelp lists the same pairs. Only
        ' copyprinterprofile is a value switch, so only it can carry a value.
        m_CommandLineParser.AddArg(New CmdLineArg("help", My.Resources.CmdHelpText))
        m_CommandLineParser.AddArg(New CmdLineArg("configure", My.Resources.CmdConfigureText))
        m_CommandLineParser.AddArg(New CmdLineArg("silentconfig", My.Resources.CmdSilentConfigureText))
        m_CommandLineParser.AddArg(New CmdLineArg("thetime", My.Resources.CmdThetimeText))
        m_CommandLineParser.AddArg(New CmdLineValueArg("copyprinterprofile", My.Resources.CmdCopyProfileText))

    End Sub

    Friend Shared Sub WriteLog(ByVal Text As String)
        ' Empty text is dropped before it reaches either the delegate or the file.
        If String.IsNullOrEmpty(Text) Then
            Exit Sub
        End If
        ' If we have a subscriber to the DoLog delegate, pass the text to it
        If DoLog IsNot Nothing Then
            DoLog(Text)
        End If

        ' If we have an specific file name to use, write the information to it
        If String.IsNullOrEmpty(m_LogPath) = False Then

            ' File errors are swallowed so a bad log path never stops processing, and the delegate
            ' has already received the text.
            Try
                Dim FileName As String = m_LogPath
                ' Before SetupProfile knows the account, any %user% left in the path is removed
                ' rather than substituted. After SetupProfile replaces %user% with the profile
                ' name, this line has nothing left to change.
                FileName = FileName.Replace("%user%", "")
                File.AppendAllText(FileName, String.Concat("[", DateTime.Now.ToString(My.Resources.DateTimeLogFileSafeString), "] ", Text, Environment.NewLine))
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub Run(ByVal args() As String)

        ' The handler is attached first so exceptions raised in forms shown later, including
        ' during the DoEvents loop, reach the error dialog. It is detached on every normal exit
        ' path that follows.
        AddHandler Application.ThreadException, AddressOf Application_ThreadException

        If ReadConfig() = False Then
            ' Detaching here keeps the handler from staying registered when Run ends early.
            RemoveHandler Application.ThreadException, AddressOf Application_ThreadException
            Exit Sub
        End If

        Try
            ' A CmdLineArgumentException is shown to the user in a dialog. Any other exception
            ' only reaches the Trace listeners through WriteError.
            m_CommandLineParser.ParseCmdLineToArgs(args)
        Catch ex As CmdLineArgumentException
            Dim result As DialogResult = MessageBox.Show(String.Format(My.Resources.CmdErrorMessageBox, ex.Message), My.Resources.CmdErrorMessageBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        Catch ex As Exception
            WriteError("Unknown commandline parsing error", ex)
            Exit Sub
        End Try

        ' Create dictionaries to containers user data format
        m_Printers = New Dictionary(Of String, PrinterInfo)
        m_APSPrinters = New Dictionary(Of String, PrinterInfo)
        ' default to starting the process without the main form
        Dim StartWithoutMainForm As Boolean = True
        Dim MF As FormMain = Nothing
        Dim SilentConfigureServer As String = ""
        ' What is the version of the assembly.
        Dim AppVersion As Version = Me.GetType().Assembly.GetName().Version

        ' Only switches that were given on the command line are acted on. "help" ends Run before
        ' any profile work is done.
        For Each arg As CmdLineArg In m_CommandLineParser
            If arg.IsPresent = False Then
                Continue For
            End If
            Select Case arg.Name.ToLower
                Case "help"
                    ShowHelp()
                    Exit Sub
                Case "configure"
                    ' If we are running in configure mode
                    ' Set startprogram to true
                    m_StartMainForm = True
                    MF = New FormMain
                    MF.Show()
                    ' The first message is written straight to the form because DoLog is assigned
                    ' only on the next line. From then on every WriteLog call also reaches the
                    ' form.
                    MF.DoLog(String.Concat("Starting in config mode, Assembly version: ", AppVersion.ToString))
                    DoLog = AddressOf MF.DoLog
                Case "silentconfig"
                    ' Silent configuration only collects installed printers into m_APSPrinters.
                    ' Because this flag is cleared, StartProcess is not called from Run in this
                    ' mode.
                    StartWithoutMainForm = False
                    m_StartMainForm = True
                    MF = New FormMain
                    MF.Show()
                    MF.DoLog(String.Concat("Starting in config mode, Assembly version: ", AppVersion.ToString))
                    MF.DoLog("Added SILENTCONFIGURE")
                    DoLog = AddressOf MF.DoLog
                    Dim PrinterCount As Integer = ReadAllPrinters()
                Case "copyprinterprofile"
                    Dim co As CmdLineValueArg = TryCast(arg, CmdLineValueArg)
                    If co IsNot Nothing Then
                        If co.HasValue Then
                            ' The value is later passed to SetupProfile as the account name, in
                            ' place of Environment.UserName. A switch given without a value leaves
                            ' the current user in effect.
                            SilentConfigureServer = co.Value
                        End If
                        co = Nothing
                    End If
                Case "thetime"
                    StartWithoutMainForm = False
                    m_StartMainForm = True
                    MF = New FormMain
                    m_ShowMainForm = True
                    MF.TheTimeMode = True
                    ' The form's StartProcess event is wired to StartProcess, so processing runs
                    ' from inside the modal dialog, possibly more than once.
                    AddHandler MF.StartProcess, AddressOf StartProcess
                    DoLog = AddressOf MF.DoLog
                    ' ShowDialog blocks until the form closes. The form is then disposed and MF is
                    ' cleared, so the wait loop below is skipped.
                    Dim d As DialogResult = MF.ShowDialog()
                    MF.Dispose()
                    MF = Nothing
            End Select
        Next

        If StartWithoutMainForm = True Then
            StartProcess(SilentConfigureServer)
        End If

        ' If we have started the main form, show it
        ' and wait until it is closed
        If MF IsNot Nothing Then
            MF.ButtonClose.Visible = True
            Do
                Thread.Sleep(1)
                Application.DoEvents()
            Loop While MF.IsDisposed = False
            MF = Nothing
        End If

        ' Make sure we clean up iniData
        If m_iniData IsNot Nothing Then
            m_iniData = Nothing
        End If

        RemoveHandler System.Windows.Forms.Application.ThreadException, AddressOf Application_ThreadException

    End Sub

    Private Sub StartProcess(ByVal SilentConfigureServer As String)

        ' Nothing is read or written unless the license check passes.
        If RunLicenseControl() Then
            ' Read data from config file
            Dim result As Integer = SetupProfile(SilentConfigureServer)
            ' -1 means printer profiles were loaded, and 99 means the account has none, which ends
            ' quietly without a dialog. Any other value, in practice 0 from a missing ini file or
            ' directory, shows the error box.
            If result = -1 Then
                ' Read all installed printers
                Dim PrinterCount As Integer = ReadAllPrinters()
                ' PrinterProfiles only runs when this call added at least one installed printer. A
                ' repeated StartProcess finds every printer already recorded, gets 0 back, and so
                ' skips the update.
                If PrinterCount = -1 Then
                    '
                    ' Create the Printer profiles
                    '
                    Dim Update1 As Boolean = PrinterProfiles()
                End If

            ElseIf result = 99 Then
            Else
                MessageBox.Show("Could not complete the task. See log output", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If

    End Sub

    Private Function PrinterProfiles() As Boolean

        Dim Updated As Boolean = False
        Dim SuccsesInCopying As Boolean = False ' Set to false
        WriteLog("Starting printer profiles")
        ' Enumerate all printer profiles of the account
        For Each v As PrinterInfo In m_Printers.Values
            Dim FoundAps As String = ""

            For Each ApsPrinterInfo As PrinterInfo In m_APSPrinters.Values

                ' A named profile matches an installed printer whose name starts with the
                ' configured name, ignoring case. For example, "Lab" matches "LAB-Printer2".
                If String.IsNullOrEmpty(v.PrinterName) = False Then
                    If ApsPrinterInfo.PrinterServer.StartsWith(v.PrinterName, StringComparison.InvariantCultureIgnoreCase) Then
                        v.PrinterServer = ApsPrinterInfo.PrinterServer
                        v.PrinterPort = ApsPrinterInfo.PrinterPort
                        v.NotFound = False
                        FoundAps = ApsPrinterInfo.PrinterServer
                        WriteLog(String.Concat("Found started printerprofile for printer ", v.AppId.ToString, " named to ", v.PrinterName, ", setting printerport to ", FoundAps, My.Resources.LogEndOfLine))
                        SuccsesInCopying = True
                        Exit For
                    End If
                ElseIf ApsPrinterInfo.PrinterPort.StartsWith("APS", StringComparison.InvariantCulture) Then
                    v.PrinterServer = ApsPrinterInfo.PrinterServer
                    v.PrinterPort = ApsPrinterInfo.PrinterPort
                    v.NotFound = False
                    SuccsesInCopying = True
                    FoundAps = ApsPrinterInfo.PrinterServer
                    WriteLog(String.Concat("Printerprofile is started for printer ", v.AppId.ToString, ", Printer port is ", FoundAps, My.Resources.LogEndOfLine))
                    Exit For
                End If
            Next

            ' No started printer was found for the current printer info
            If String.IsNullOrEmpty(FoundAps) Then
                WriteLog(String.Concat("Found started printerprofile for printer ", v.AppId.ToString, " named to ", v.PrinterName, " is not started"))
                v.NotFound = True
            End If
        Next

        ' The write pass runs only when at least one profile matched. Otherwise a single resource
        ' message is logged.
        If SuccsesInCopying = True Then

            For Each u As PrinterInfo In m_Printers.Values
                If u.NotFound Then
                    Continue For
                End If

                Dim Dst As String = ""
                If String.IsNullOrEmpty(u.MappedToIni) Then
                    ' The default target is APS_INI\Ansv1.ini under a folder named after the
                    ' account. For account "abc" the path becomes "abc\APS_INI\Ansv1.ini" relative
                    ' to m_CopyPrinterDirectory.
                    u.MappedToIni = IO.Path.Combine(m_CopyPrinterProfile, "APS_INI", "Ansv1.ini")
                End If
                ' Updating the printer info in the appserver profile
                Dim FileName As String = u.MappedToIni
                ' %user% takes the unsanitized account name here, unlike the log path, which takes
                ' the sanitized profile name.
                FileName = FileName.Replace("%user%", m_CopyPrinterProfile)
                Dst = IO.Path.Combine(m_CopyPrinterDirectory, FileName)
                ' A missing target file is logged and skipped, so this method never creates new
                ' ini files.
                If IO.File.Exists(Dst) = False Then
                    WriteLog(String.Concat("appid = '", u.AppId.ToString, "' mapped to '", Dst, "' but this file do not exists"))
                    Continue For
                End If
                Try
                    Dim appDstData As IniData = IniData.Load(Dst)
                    If appDstData IsNot Nothing Then
                        ' The file is saved only if it already has the configuration section. The
                        ' server key is always overwritten there.
                        If appDstData(My.Resources.SectionApsConfig).Count > 0 Then
                            Dim OldServerName As String = appDstData(My.Resources.SectionApsConfig)(My.Resources.KeyPrinterServer, "(empty)")
                            appDstData(My.Resources.SectionApsConfig)(My.Resources.KeyPrinterServer) = u.PrinterServer
                            WriteLog(String.Concat("Server for appid = '", u.AppId.ToString, "' in '", Dst, "', PrinterServerName='", OldServerName, "' will be changed to '", u.PrinterServer, My.Resources.LogEndOfLine))
                            ' The port key is written only for profiles whose TsProfile flag is
                            ' False, so TsProfile entries get only the server name changed.
                            If u.TsProfile = False Then
                                Dim OldPort As String = appDstData(My.Resources.SectionApsConfig)(My.Resources.KeyPrinterPort, "(empty)")
                                appDstData(My.Resources.SectionApsConfig)(My.Resources.KeyPrinterPort) = u.PrinterPort
                                WriteLog(String.Concat("Port for appid = '", u.AppId.ToString, "' in '", Dst, "', PrinterServerPort='", OldPort, "' changed to '", u.PrinterPort, My.Resources.LogEndOfLine))

                            End If

                            appDstData.Save()
                        Else
                            WriteLog(String.Concat("Error for appid = '", u.AppId.ToString, "' mapped to '", Dst, "' but the file has no printer section"))
                        End If
                    Else
                        WriteLog(String.Concat("appid = '", u.AppId.ToString, "' mapped to '", Dst, "' but the file could not be loaded"))
                    End If
                Catch ex As Exception
                    WriteLog(String.Concat("Error for appid = '", u.AppId.ToString, "' mapped to '", Dst, "' but a exception occured '", ex.Message))
                End Try

            Next
        Else
            WriteLog(My.Resources.PrinterProfileNotSupportedEntry)
        End If

        WriteLog("Printer profiles is complete")

        Return Updated

    End Function

    Private Function RunLicenseControl() As Boolean

        ' A check that already succeeded in this run is not repeated.
        If m_LicenseMessageVisible = True Then
            Return True
        End If
        Dim result As Boolean = False
        ' The licensing settings are set on each check before asking for the license state,
        ' including a 14-day trial period.
        License.StoreUser = True
        License.Flags = 0
        License.LicenseProductName = My.Resources.LicenseProductName
        License.LicenseKey = My.Resources.LicenseKey
        License.TrialTimeOutDays = 14
        License.HasLicenseCount = False

        If License.IsLicense() Then
            WriteLog(My.Resources.LicensOk)
            result = True
            m_LicenseMessageVisible = True
        ElseIf License.IsTimeOut() = False Then
            WriteLog((My.Resources.LicenseDaysLeft &
                (License.TrialDaysToTimeOut().ToString & My.Resources.LicenseDaysLeftPart2)))
            Dim frm As New FormLicenseDialog
            frm.DialogMode = FormLicenseDialog.LicenseModes.InTrail
            Dim r As DialogResult = frm.ShowDialog
            result = True
            If License.IsLicense = True Then
                WriteLog(My.Resources.LicensOk)
            Else
                WriteLog(My.Resources.LicenseFailure)
            End If
            m_LicenseMessageVisible = True
        Else
            WriteLog(My.Resources.LicenseExpired)
            Dim frm As New FormLicenseDialog
            frm.DialogMode = FormLicenseDialog.LicenseModes.Expiered
            ' After expiry, only an OK from the dialog lets processing continue. Any other result
            ' returns False and leaves the flag unset, so the next call checks again.
            Dim r As DialogResult = frm.ShowDialog
            If r = DialogResult.OK Then
                WriteLog(My.Resources.LicensOk)
                result = True
                m_LicenseMessageVisible = True
            Else
                WriteLog(My.Resources.LicenseFailure)
            End If

        End If

        Return result


    End Function

    ''' <summary>
    ''' Setup the profile
    '''   this is done by reading the printer profiles of the account from the
    '''   configuration file
    ''' </summary>
    ''' <returns>
    ''' Return 0 (zero) on failure.
    '''    Return -1 if printer profiles for the account were found.
    '''    Return 99 if the account or its printer profiles are missing.
    '''</returns>
    ''' <remarks></remarks>
    Private Function SetupProfile(ByVal SignOnUser As String) As Integer

        Dim result As Integer = 0
        Dim p As String = IO.Path.GetDirectoryName(Me.GetType().Assembly.Location)
        m_ProfileFileDirectory = IO.Path.Combine(p, My.Resources.DefaultIniFilename)
        m_LogPath = IO.Path.Combine(p, IO.Path.Combine(IO.Path.GetTempPath, My.Resources.DefaultLoggFilename))

        Dim UseLogFile As Integer = 0

        ' Does the ini file for configuring of local machine exists
        If IO.File.Exists(m_ProfileFileDirectory) Then
            ' Yes this file exists
            ' Lets read in the content and use it on demand
        Else
            ' This file do not exists. 
            ' Dump an error message to log
            ' Return zero (0)
            WriteLog("INI File " & m_ProfileFileDirectory & " didn't exists")
            ' Returning 0 here makes StartProcess show its error box.
            Return 0
        End If
        ' Is m_iniData initialized with some configuration
        If m_iniData Is Nothing = False Then
            ' Yes. Free up resources
            m_iniData = Nothing
        End If
        ' Load the configration from the inifile
        m_iniData = IniData.Load(m_ProfileFileDirectory)
        m_CopyPrinterDirectory = m_iniData.Global("CopyPrinterDirectory", "")
        ' The ini's global log file setting overrides the temporary default. If that setting is
        ' missing or empty, file logging stays off.
        m_LogPath = m_iniData.Global(My.Resources.GlobalLogFile, "")
        ' The logging switch comes from the UseLogFile key. A value that does not parse turns
        ' logging on (1), and only an explicit 0 turns it off.
        If Integer.TryParse(m_iniData.Global("UseLogFile", "0"), UseLogFile) = False Then
            UseLogFile = 1
        End If
        If UseLogFile = 0 Then
            m_LogPath = ""
        End If
        ' A log name with no directory goes under the temp folder, so "run.log" becomes the temp
        ' path plus "run.log". The folder is created if it is missing so AppendAllText can write
        ' the file.
        If String.IsNullOrEmpty(m_LogPath) = False Then
            ' We are using a specific log path
            '
            If String.IsNullOrEmpty(IO.Path.GetDirectoryName(m_LogPath)) Then
                ' Missing the directory path of the log file.
                m_LogPath = IO.Path.Combine(IO.Path.GetTempPath, m_LogPath)
            End If
            Dim fi As New IO.FileInfo(m_LogPath)
            If fi.Directory.Exists = False Then
                fi.Directory.Create()
            End If


        End If
        ' This is the first message that can reach the configured log file. Until %user% is
        ' replaced further down, WriteLog strips it from the path.
        WriteLog("Begin processing of script")
        ' CopyPrinterDirectory takes precedence. The resource-named global key is used only when
        ' CopyPrinterDirectory is empty.
        If String.IsNullOrEmpty(m_CopyPrinterDirectory) Then
            m_CopyPrinterDirectory = m_iniData.Global(My.Resources.GlobalApsConfig, "")
        End If
        If String.IsNullOrEmpty(m_CopyPrinterDirectory) OrElse
            IO.Directory.Exists(m_CopyPrinterDirectory) = False Then
            WriteLog("Failure: Missing indata from script")
            Return 0
        End If


        ' Both names are reset here because they are built up again for each call.
        m_PrinterProfile = ""
        m_CopyPrinterProfile = ""

        ' Have we gotten a signed on user from the command line
        If String.IsNullOrEmpty(SignOnUser) Then
            ' No.
            ' Set the signed on user to the current user
            m_CopyPrinterProfile = Environment.UserName
        Else
            ' Yes.
            ' Set the signed on user to the given value
            WriteLog(String.Concat("Use of thetime is used and initials ", SignOnUser, " is used as the current appid"))
            m_CopyPrinterProfile = SignOnUser
        End If


        If String.IsNullOrEmpty(m_CopyPrinterProfile) Then
            WriteLog(My.Resources.SignedOnUserIsMissing)
        End If

        ' Split keeps at most two parts and drops empty ones. "DOM\abc" gives "abc", while "\abc"
        ' and "abc\" each give the single part "abc".
        If m_CopyPrinterProfile.IndexOf("\") > -1 Then
            ' Domain Account used
            Dim d As String() = m_CopyPrinterProfile.Split("\", 2, StringSplitOptions.RemoveEmptyEntries)
            If d.Length = 2 Then
                ' OK found domain and user
                m_CopyPrinterProfile = d(1)
            Else
                ' Try using without domain

                m_CopyPrinterProfile = d(0)
            End If
        End If

        ' Fix account name if having chars not in letters or numbers
        For Each c As Char In m_CopyPrinterProfile.ToCharArray
            If Char.IsLetter(c) = True OrElse
                Char.IsNumber(c) = True Then
                m_PrinterProfile &= c

            Else
                ' Fix name
                m_PrinterProfile &= "_"
            End If
        Next

        If String.IsNullOrEmpty(m_LogPath) = False Then
            If m_LogPath.IndexOf("%user%") > -1 Then
                m_LogPath = m_LogPath.Replace("%user%", m_PrinterProfile)

            End If
            WriteLog(My.Resources.AddedUserToLogFileLabel & m_LogPath & My.Resources.LogEndOfLine)
        End If

        WriteLog(String.Concat(My.Resources.CheckAccountEntry, m_CopyPrinterProfile, "', profile name '", m_PrinterProfile, My.Resources.LogEndOfLine))

        WriteLog("Printer profile directory is '" & m_CopyPrinterDirectory & My.Resources.LogEndOfLine)


        ' An account is configured by a section named after the sanitized profile name. If that
        ' section has no entries, the account is treated as missing and the result is 99.
        If m_iniData(m_PrinterProfile).Count = 0 Then

            WriteLog(My.Resources.AccountNotFoundEntry _
                  & m_PrinterProfile _
                  & My.Resources.AccountNotFoundEntry2 _
                  & m_CopyPrinterProfile _
                  & My.Resources.AccountNotFoundEntry3)
            result = 99

        Else

            Dim ProfileCount As Integer = 0
            ' A PrinterCount value that does not parse is treated as 0, so the account is reported
            ' as missing and the result is 99.
            If Integer.TryParse(m_iniData(m_PrinterProfile)("PrinterCount", "0"), ProfileCount) = False Then
                WriteLog(My.Resources.ReadTsProfileForAccount & m_PrinterProfile & " has an invalid printer count, set to 0")
                ProfileCount = 0
            End If

            If ProfileCount = 0 Then

                WriteLog(My.Resources.AccountNotFoundEntry _
                      & m_PrinterProfile _
                      & My.Resources.AccountNotFoundEntry2 _
                      & m_CopyPrinterProfile _
                      & My.Resources.AccountNotFoundEntry3)
                result = 99

            Else

                ' Printer sections are numbered from 1. With profile "a_b" and PrinterCount=2, the
                ' sections read are "a_b_1" and "a_b_2", and i becomes the AppId.
                For i As Integer = 1 To ProfileCount

                    If m_iniData(m_PrinterProfile & "_" & i).Count > 0 Then
                        Dim p2 As New PrinterInfo
                        p2.AppId = i
                        Dim u As String = m_iniData(m_PrinterProfile & "_" & i)(My.Resources.ConfigurationInfoKey, "False")
                        ' A TsProfile value that is not a valid Boolean is logged and set to
                        ' False, which means the port will also be written.
                        If Boolean.TryParse(u, p2.TsProfile) = False Then
                            WriteLog(My.Resources.ReadTsProfileForAccount & m_PrinterProfile & "_" & i & My.Resources.SetTsProfileToFalse)
                            p2.TsProfile = False
                        End If

                        p2.PrinterName = m_iniData(m_PrinterProfile & "_" & i)(My.Resources.PrinterServerInfoToLower, "")
                        p2.MappedToIni = m_iniData(m_PrinterProfile & "_" & i)(My.Resources.PrinterAppServerNameToLower, "")
                        ' Is the printer name unique
                        If Me.m_Printers.ContainsKey(p2.PrinterName) = False Then
                            WriteLog(String.Concat(My.Resources.AddedProfile, m_PrinterProfile, My.Resources.AccountNotFoundEntry2, m_CopyPrinterProfile, My.Resources.ProfilePrinterPortEntry, p2.PrinterName, My.Resources.ProfilePApsPrinterEntry, p2.MappedToIni, My.Resources.LogEndOfLine))
                            Me.m_Printers.Add(p2.PrinterName, p2)
                        End If
                    Else
                        WriteLog("Missing printer section " & i & " for account '" & m_PrinterProfile & My.Resources.AccountNotFoundEntry2 & m_CopyPrinterProfile & My.Resources.AccountNotFoundEntry3)
                    End If
                Next

                ' Result -1 needs at least one profile in m_Printers. This also counts entries
                ' kept from earlier calls.
                If m_Printers.Count = 0 Then
                    WriteLog(My.Resources.AccountNotFoundEntry _
                          & m_PrinterProfile _
                          & My.Resources.AccountNotFoundEntry2 _
                          & m_CopyPrinterProfile _
                          & My.Resources.AccountNotFoundEntry3)
                    result = 99
                Else
                    result = -1
                End If

            End If

        End If

        WriteLog("Setup of printer profile is complete")
        Return result

    End Function

    ''' <summary>
    ''' Gets all installed printers and their ports
    ''' </summary>
    ''' <returns>
    ''' Returns -1 if printers were found, 99 if no printer is installed
    ''' </returns>
    Private Function ReadAllPrinters() As Integer
        ' The result is 0 when printers are installed but none was newly added, because each one
        ' failed or was already recorded. It is 99 only when no printer is installed at all.
        Dim fx As Integer = 0
        WriteLog("Trying to locate all prosesses running with APS (Ansv1) on this server")

        If PrinterSettings.InstalledPrinters.Count > 0 Then
            For Each ApsPrinter As String In PrinterSettings.InstalledPrinters


                Dim p As New PrinterInfo
                ' A printer whose details cannot be read is logged and left out of m_APSPrinters.
                Dim p2 As PrinterHelper.PRINTER_INFO_2? = PrinterHelper.GetPrinterInfo(ApsPrinter)

                If p2.HasValue Then
                    ' Continue with this process

                    p.PrinterServer = ApsPrinter
                    p.PrinterPort = p2.Value.pPortName
                    '
                    ' Ignore if we already found this process
                    '
                    If m_APSPrinters.ContainsKey(p.PrinterServer) = True Then
                        Continue For
                    End If
                    ' Installed entries start out as NotFound. PrinterProfiles only reads their
                    ' name and port.
                    p.NotFound = True
                    m_APSPrinters.Add(p.PrinterServer, p)
                    WriteLog(String.Concat("APS process is determined = '", ApsPrinter, "', port = '", p.PrinterPort, "'"))
                    fx = -1
                Else
                    WriteLog(String.Concat("Invalid APS process ,", ApsPrinter, " or error getting printer information"))
                End If

            Next
        Else
            WriteLog("Missing appid definitions for APS process")
            fx = 99
        End If

        WriteLog("Searching APS processes is complete")
        Return fx

    End Function

    Private Sub ShowHelp()
        Dim str As New Text.StringBuilder

        For Each cmd As CmdLineArg In m_CommandLineParser

            ' Entries whose ToString is empty are left out of the list. Each remaining entry is
            ' shown as its name followed by its ToString text.
            If String.IsNullOrEmpty(cmd.ToString) Then
                Continue For
            End If
            str.AppendLine((String.Format("{0} - {1}", cmd.Name, cmd.ToString)))

        Next

        Dim result As DialogResult = MessageBox.Show(String.Format(My.Resources.CmdHelpMessageBoxText, str.ToString), My.Resources.CmdHelpMessageBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Function ReadConfig() As Boolean

        ' Run stops before parsing when this returns False.
        Return True

    End Function

    ''' <summary>
    ''' This overload writes to the Trace listeners instead of the file or form log, prefixing each
    ''' message with the given name. Verbose is sent as information, and any other level writes
    ''' nothing.
    ''' </summary>
    Public Shared Sub WriteLog(ByVal FunctionName As String, ByVal Text As String, ByVal Level As TraceLevel)
        Try
            If String.IsNullOrEmpty(Text) = False Then
                Select Case Level
                    Case TraceLevel.Error
                        Trace.TraceError("[" & FunctionName & "] " & Text)
                    Case TraceLevel.Info
                        Trace.TraceInformation("[" & FunctionName & "] " & Text)
                    Case TraceLevel.Warning
                        Trace.TraceWarning("[" & FunctionName & "] " & Text)
                    Case TraceLevel.Verbose
                        Trace.TraceInformation("[" & FunctionName & "] " & Text)
                End Select
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub WriteError(ByVal FunctionName As String, ByVal ex As Exception)
        ' The whole exception text, including the stack trace, is traced at error level under the
        ' given name.
        WriteLog(FunctionName, ex.ToString(), TraceLevel.Error)
    End Sub
End Class
