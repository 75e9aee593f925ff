' Runs script events for one terminal server: a polling timer sweeps the event store again and
' again, fails events left Running for over an hour and runs each newly Created event through a
' scripting host. Init must run first. It builds the two shared loggers, calls LoadSettings to
' resolve the server ID and the logging, mail and detection settings from the mapped config file,
' and then starts the timer. Every timer pass and every client request from HandleScriptRequest
' ends in RunScriptEvent, which picks the script text, calls ExecuteScript and saves the event's
' final state and result. DeInit sets the stopping flag before it tears down the timer and
' loggers, so a pass already in flight does not restart polling.
Imports System.CodeDom.Compiler

Imports TORBELIO.ScriptingHost
Imports TORBELIO.Terminal.ScriptInterfaces
Imports TORBELIO.Terminal.TerminalData
Imports TORBELIO.Terminal.ServerService
Imports TORBELIO.Terminal.ServerService.Logging

Namespace ScriptEvents
''' <summary>
''' Holds per-instance settings that LoadSettings fills once and that the timer handler and request
''' handler read afterwards; only the two loggers are shared across instances.
''' </summary>
Friend Class ScriptEventService

    ''' <summary>
    ''' Created in Init. The Elapsed handler switches it off for each pass and back on afterwards,
    ''' so the interval runs from the end of one pass to the start of the next.
    ''' </summary>
    Private pollTimer As System.Timers.Timer
    Private serverAccessKey As String = ""
    ''' <summary>
    ''' Milliseconds between polling passes; 10000 gives a pass about every ten seconds plus the
    ''' time the pass itself takes.
    ''' </summary>
    Private pollInterval As Integer = 10000
    ''' <summary>
    ''' Zero until LoadSettings finds an enabled server with a positive ID. GetEventScript refuses
    ''' to look up scripts while it is zero, and every event query filters on it.
    ''' </summary>
    Private serverID As Integer = 0
    ''' <summary>
    ''' When False, Init skips its two extra startup entries in the system log.
    ''' </summary>
    Private logStartupInfo As Boolean = True
    ''' <summary>
    ''' Set only by DeInit and never cleared, so a stopped instance cannot resume polling.
    ''' </summary>
    Private stopping As Boolean = False

    ''' <summary>
    ''' Base folder handed to every ScriptHost. It falls back to the folder of the executing
    ''' assembly when the setting is absent or empty.
    ''' </summary>
    Private dllBasePath As String = ""

    ''' <summary>
    ''' Decrypted credentials passed to each UserManager that ExecuteScript exposes to scripts; they
    ''' stay empty when their settings are absent.
    ''' </summary>
    Private adminUserName As String = ""
    Private adminPassword As String = ""

    ''' <summary>
    ''' When True, RunScriptEvent lowers each stored script language code by one before casting it
    ''' to ScriptHost.CodeTypes.
    ''' </summary>
    Private legacyLanguageCodes As Boolean = False

    Private appDetectPath As String = ""
    Private autoDetectApps As Boolean = False
    Private detectIntervalHours As Integer = 24
    ''' <summary>
    ''' Time of the last automatic detection. Init back-dates it so the first detection comes about
    ''' thirty seconds after start rather than a full interval later.
    ''' </summary>
    Private lastDetect As Date
    Private appDetectFlag As Boolean = False
    Private appDetectArguments As String = ""

    ''' <summary>
    ''' Shared by every instance: MainLogger traces the service flow and ScriptLogger records script
    ''' runs and failures. Both are Nothing before Init and after DeInit.
    ''' </summary>
    Friend Shared MainLogger As Logger
    Friend Shared ScriptLogger As Logger


    ''' <summary>
    ''' Reads all settings and configures the destinations of both loggers, so MainLogger and
    ''' ScriptLogger must already exist, which Init ensures. Any exception is written to the system
    ''' log and reported as False, and the settings after the failing step keep their field
    ''' defaults. Such exceptions include a missing config file, a malformed key or a disabled
    ''' server.
    ''' </summary>
    Private Function LoadSettings() As Boolean
        Try
            Dim configMap As New System.Configuration.ExeConfigurationFileMap
            ' The config file is found by appending a string-table suffix to the full path of the
            ' running assembly, rather than through the default application configuration.
            configMap.ExeConfigFilename = System.Reflection.Assembly.GetExecutingAssembly().Location & StringTable.GetString(8470)

            If Not System.IO.File.Exists(configMap.ExeConfigFilename) Then _
                    Throw New Exception(StringTable.GetString(8485))

            ' Both connection values must be present before anything else is read; a missing one
            ' ends the method with False.
            If String.IsNullOrEmpty(ConnectionSettings.ConnectionString) Then _
            Throw New System.ArgumentException(StringTable.GetString(8536), StringTable.GetString(4564))

            If String.IsNullOrEmpty(ConnectionSettings.ServerAccessKey) Then _
            Throw New System.ArgumentException(StringTable.GetString(8613), StringTable.GetString(4647))

            ' The text must parse as a Guid; if it does not, the constructor throws and the catch
            ' below returns False.
            Connection.AccessKey = New Guid(StringTable.GetString(8686))
            ' These assignments come before TerminalServer.GetByAccessKey, the first data call in
            ' this method.
            Connection.DefaultConnectionString = ConnectionSettings.ConnectionString
            Connection.AlternateConnectionString = ConnectionSettings.AlternateConnectionString
            Connection.DefaultConnectTimeOut = ConnectionSettings.ConnectTimeOut
            Connection.ConnectStringIsWebService = ConnectionSettings.ConnectStringIsWebService
            serverAccessKey = ConnectionSettings.ServerAccessKey


            Dim serverKey As New Guid
            ' A malformed key is rethrown as an ArgumentException, so the logged error names the
            ' setting instead of the bare Guid parse failure.
            Try
                serverKey = New Guid(serverAccessKey)
            Catch ex As Exception
                Throw New ArgumentException(StringTable.GetString(8759), StringTable.GetString(4647))
            End Try

            Dim server As TerminalServer = TerminalServer.GetByAccessKey(serverKey)
            ' The server must exist, have an ID of at least 1 and be enabled; otherwise startup
            ' fails and serverID stays 0.
            If server Is Nothing OrElse server.ID < 1 OrElse Not server.Enabled Then _
            Throw New ArgumentException(StringTable.GetString(8838), StringTable.GetString(4647))


            serverID = server.ID


            ' Opens the same file whose existence was checked above. This config object is written
            ' back later whenever a plain credential gets encrypted.
            Dim config As System.Configuration.Configuration
            config = System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(configMap, System.Configuration.ConfigurationUserLevel.None)

            ' Integer.TryParse writes 0 into pollInterval when the text does not parse, replacing
            ' the default, and a zero interval makes the timer constructor in Init throw, so Init
            ' returns False. An absent key keeps 10000.
            If Not config.AppSettings.Settings(StringTable.GetString(8961)) Is Nothing Then _
            Integer.TryParse(config.AppSettings.Settings(StringTable.GetString(8961)).Value, pollInterval)

            If Not config.AppSettings.Settings(StringTable.GetString(8978)) Is Nothing Then _
            Boolean.TryParse(config.AppSettings.Settings(StringTable.GetString(8978)).Value, logStartupInfo)

            ' Only a non-empty value replaces the empty default, so the fallback below covers both
            ' an absent and a blank setting.
            If config.AppSettings.Settings(StringTable.GetString(9019)) IsNot Nothing AndAlso Not String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(9019)).Value) Then _
                    dllBasePath = config.AppSettings.Settings(StringTable.GetString(9019)).Value

            If String.IsNullOrEmpty(dllBasePath) Then _
                dllBasePath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)

            ' Builds three holders: a file and a mail destination for MainLogger, and a mail
            ' destination for ScriptLogger. The ScriptLogger one receives the same mail settings
            ' but has its own level and one separate optional value.
            Dim fileDestination As New DestinationHolder
            Dim mailDestination As New DestinationHolder
            Dim scriptMailDestination As New DestinationHolder

            ' An absent or empty path setting falls back to a fixed subfolder of the common
            ' application data folder.
            If Not (config.AppSettings.Settings(StringTable.GetString(9042)) Is Nothing OrElse String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(9042)).Value)) Then
                fileDestination.AddSetting(StringTable.GetString(9081), config.AppSettings.Settings(StringTable.GetString(9042)).Value)
            Else
                fileDestination.AddSetting(StringTable.GetString(9081), System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), StringTable.GetString(9106)))
            End If
            ' Three cases apply. An absent key gives the string-table default, and a key that is
            ' present but empty keeps 30. Text that does not parse gives 0, because TryParse
            ' overwrites keepDays on failure. For example, "14" stores "14" and "x" stores "0".
            If config.AppSettings.Settings(StringTable.GetString(9143)) IsNot Nothing Then
                Dim keepDays As Integer = 30
                If Not String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(9143)).Value) Then _
                Integer.TryParse(config.AppSettings.Settings(StringTable.GetString(9143)).Value, keepDays)
                fileDestination.AddSetting(StringTable.GetString(9188), keepDays.ToString)
            Else
                fileDestination.AddSetting(StringTable.GetString(9188), StringTable.GetString(9221))
            End If
            ' Follows the same three-way rule as the day count, with 3 kept when the setting is
            ' empty.
            If Not config.AppSettings.Settings(StringTable.GetString(9226)) Is Nothing Then
                Dim keepCount As Integer = 3
                If Not String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(9226)).Value) Then _
                Integer.TryParse( _
                    config.AppSettings.Settings(StringTable.GetString(9226)).Value, keepCount)
                fileDestination.AddSetting(StringTable.GetString(9269), keepCount.ToString)
            Else
                fileDestination.AddSetting(StringTable.GetString(9269), StringTable.GetString(9292))
            End If
            ' The number is cast straight to TraceLevel, where 0 is Off and 4 is Verbose, so "2"
            ' gives Warning. Unparsable text yields 0 and therefore Off, while an absent key gives
            ' Info.
            If config.AppSettings.Settings(StringTable.GetString(9295)) IsNot Nothing Then
                Dim fileLevel As Integer = CInt(TraceLevel.Info)
                Integer.TryParse(config.AppSettings.Settings(StringTable.GetString(9295)).Value, fileLevel)
                fileDestination.Level = CType(fileLevel, System.Diagnostics.TraceLevel)
            Else
                fileDestination.Level = Diagnostics.TraceLevel.Info
            End If

            ' Each mail value is written into both mail holders so the script logger mails through
            ' the same settings as the main logger.
            If Not (config.AppSettings.Settings(StringTable.GetString(9324)) Is Nothing OrElse String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(9324)).Value)) Then
                mailDestination.AddSetting(StringTable.GetString(9324), config.AppSettings.Settings(StringTable.GetString(9324)).Value)
                scriptMailDestination.AddSetting(StringTable.GetString(9324), config.AppSettings.Settings(StringTable.GetString(9324)).Value)
            Else
                mailDestination.AddSetting(StringTable.GetString(9324), StringTable.GetString(9347))
                scriptMailDestination.AddSetting(StringTable.GetString(9324), StringTable.GetString(9347))
            End If
            If Not config.AppSettings.Settings(StringTable.GetString(9366)) Is Nothing Then
                Dim mailRetries As Integer = 3
                Integer.TryParse(config.AppSettings.Settings(StringTable.GetString(9366)).Value, mailRetries)
                mailDestination.AddSetting(StringTable.GetString(9366), mailRetries.ToString)
                scriptMailDestination.AddSetting(StringTable.GetString(9366), mailRetries.ToString)
            Else
                mailDestination.AddSetting(StringTable.GetString(9366), StringTable.GetString(9397))
                scriptMailDestination.AddSetting(StringTable.GetString(9366), StringTable.GetString(9397))
            End If


            Dim mailPassword As String
            ' These credential values are stored encrypted behind a string-table marker. A value
            ' with the marker is decrypted after its first four characters are dropped. A plain
            ' value is used as it is for this run and written back encrypted, so the next start
            ' takes the decrypt branch. A config file that cannot be saved throws here, and
            ' LoadSettings returns False.
            If Not config.AppSettings.Settings(StringTable.GetString(9402)) Is Nothing Then
                If Not String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(9402)).Value) Then
                    mailPassword = config.AppSettings.Settings(StringTable.GetString(9402)).Value
                    If mailPassword.StartsWith(StringTable.GetString(4599)) Then
                        mailPassword = SettingsCrypto.Decrypt(mailPassword.Substring(4))
                    Else
                        config.AppSettings.Settings.Remove(StringTable.GetString(9402))
                        config.AppSettings.Settings.Add(StringTable.GetString(9402), StringTable.GetString(4599) & SettingsCrypto.Encrypt(mailPassword))
                        config.Save(System.Configuration.ConfigurationSaveMode.Modified)
                        ' RefreshSection makes the next read of that section come from the saved
                        ' file instead of a cached copy.
                        System.Configuration.ConfigurationManager.RefreshSection(StringTable.GetString(9441))
                    End If
                    mailDestination.AddSetting(StringTable.GetString(9464), mailPassword)
                    scriptMailDestination.AddSetting(StringTable.GetString(9464), mailPassword)
                End If
            End If

            ' Follows the same encrypt-on-first-read rule as the mail password.
            If Not config.AppSettings.Settings(StringTable.GetString(9503)) Is Nothing Then
                If Not String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(9503)).Value) Then
                    Dim mailAccount As String = config.AppSettings.Settings(StringTable.GetString(9503)).Value
                    If mailAccount.StartsWith(StringTable.GetString(4599)) Then
                        mailAccount = SettingsCrypto.Decrypt(mailAccount.Substring(4))
                    Else
                        config.AppSettings.Settings.Remove(StringTable.GetString(9503))
                        config.AppSettings.Settings.Add(StringTable.GetString(9503), StringTable.GetString(4599) & SettingsCrypto.Encrypt(mailAccount))
                        config.Save(System.Configuration.ConfigurationSaveMode.Modified)
                        System.Configuration.ConfigurationManager.RefreshSection(StringTable.GetString(9441))
                    End If
                    mailDestination.AddSetting(StringTable.GetString(9503), mailAccount)
                    scriptMailDestination.AddSetting(StringTable.GetString(9503), mailAccount)
                End If
            End If

            If Not config.AppSettings.Settings(StringTable.GetString(9542)) Is Nothing Then
                If Not String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(9542)).Value) Then
                    mailDestination.AddSetting(StringTable.GetString(9542), config.AppSettings.Settings(StringTable.GetString(9542)).Value)
                    scriptMailDestination.AddSetting(StringTable.GetString(9542), config.AppSettings.Settings(StringTable.GetString(9542)).Value)
                End If
            End If

            ' Unparsable text gives False, as does an absent or empty key.
            If Not (config.AppSettings.Settings(StringTable.GetString(9581)) Is Nothing OrElse String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(9581)).Value)) Then
                Dim mailOption As Boolean = False
                Boolean.TryParse(config.AppSettings.Settings(StringTable.GetString(9581)).Value, mailOption)
                mailDestination.AddSetting(StringTable.GetString(9616), mailOption)
                scriptMailDestination.AddSetting(StringTable.GetString(9616), mailOption)
            Else
                mailDestination.AddSetting(StringTable.GetString(9616), False)
                scriptMailDestination.AddSetting(StringTable.GetString(9616), False)
            End If

            ' Absent or empty values are stored as empty strings, so both holders always carry
            ' this setting.
            If Not (config.AppSettings.Settings(StringTable.GetString(9639)) Is Nothing OrElse String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(9639)).Value)) Then
                mailDestination.AddSetting(StringTable.GetString(9639), config.AppSettings.Settings(StringTable.GetString(9639)).Value)
                scriptMailDestination.AddSetting(StringTable.GetString(9639), config.AppSettings.Settings(StringTable.GetString(9639)).Value)
            Else
                mailDestination.AddSetting(StringTable.GetString(9639), "")
                scriptMailDestination.AddSetting(StringTable.GetString(9639), "")
            End If

            If Not (config.AppSettings.Settings(StringTable.GetString(9654)) Is Nothing OrElse String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(9654)).Value)) Then
                mailDestination.AddSetting(StringTable.GetString(9654), config.AppSettings.Settings(StringTable.GetString(9654)).Value)
                scriptMailDestination.AddSetting(StringTable.GetString(9654), config.AppSettings.Settings(StringTable.GetString(9654)).Value)
            Else
                mailDestination.AddSetting(StringTable.GetString(9654), "")
                scriptMailDestination.AddSetting(StringTable.GetString(9654), "")
            End If

            ' The admin credentials follow the same encrypt-on-first-read rule. They go into
            ' fields rather than a destination because ExecuteScript hands them to each
            ' UserManager.
            If Not config.AppSettings.Settings(StringTable.GetString(9673)) Is Nothing Then
                If Not String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(9673)).Value) Then
                    Dim userName As String = config.AppSettings.Settings(StringTable.GetString(9673)).Value
                    If userName.StartsWith(StringTable.GetString(4599)) Then
                        userName = SettingsCrypto.Decrypt(userName.Substring(4))
                    Else
                        config.AppSettings.Settings.Remove(StringTable.GetString(9673))
                        config.AppSettings.Settings.Add(StringTable.GetString(9673), StringTable.GetString(4599) & SettingsCrypto.Encrypt(userName))
                        config.Save(System.Configuration.ConfigurationSaveMode.Modified)
                        System.Configuration.ConfigurationManager.RefreshSection(StringTable.GetString(9441))
                    End If
                    adminUserName = userName
                End If
            End If

            If Not config.AppSettings.Settings(StringTable.GetString(9714)) Is Nothing Then
                If Not String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(9714)).Value) Then
                    Dim password As String = config.AppSettings.Settings(StringTable.GetString(9714)).Value
                    If password.StartsWith(StringTable.GetString(4599)) Then
                        password = SettingsCrypto.Decrypt(password.Substring(4))
                    Else
                        config.AppSettings.Settings.Remove(StringTable.GetString(9714))
                        config.AppSettings.Settings.Add(StringTable.GetString(9714), StringTable.GetString(4599) & SettingsCrypto.Encrypt(password))
                        config.Save(System.Configuration.ConfigurationSaveMode.Modified)
                        System.Configuration.ConfigurationManager.RefreshSection(StringTable.GetString(9441))
                    End If
                    adminPassword = password
                End If
            End If

            ' The mail level is Warning when the key is absent; unparsable text gives 0, which
            ' casts to TraceLevel.Off.
            If Not config.AppSettings.Settings(StringTable.GetString(9763)) Is Nothing Then
                Dim mailLevel As Integer = CInt(TraceLevel.Warning)
                Integer.TryParse(config.AppSettings.Settings(StringTable.GetString(9763)).Value, mailLevel)
                mailDestination.Level = CType(mailLevel, Diagnostics.TraceLevel)
            Else
                mailDestination.Level = Diagnostics.TraceLevel.Warning
            End If

            ' This optional setting reaches only the main mail destination; the script mail
            ' destination takes its value from a separate key further down.
            If config.AppSettings.Settings(StringTable.GetString(9802)) IsNot Nothing AndAlso Not String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(9802)).Value) Then _
            mailDestination.AddSetting(StringTable.GetString(9847), config.AppSettings.Settings(StringTable.GetString(9802)).Value)

            ' An absent key or unparsable text leaves legacy codes off.
            If Not config.AppSettings.Settings(StringTable.GetString(9874)) Is Nothing Then
                Dim legacyCodes As Boolean = False
                Boolean.TryParse(config.AppSettings.Settings(StringTable.GetString(9874)).Value, legacyCodes)
                legacyLanguageCodes = legacyCodes
            Else
                legacyLanguageCodes = False
            End If

            fileDestination.AddSetting(StringTable.GetString(9901), StringTable.GetString(9926))
            fileDestination.AddSetting(StringTable.GetString(9965), StringTable.GetString(9982))
            ' Each destination is identified by the full name of its class. Every holder is added
            ' to its logger before Init calls Initialize on that logger.
            fileDestination.Type = GetType(Destinations.FileDestination).FullName
            MainLogger.Destinations.Add(fileDestination)

            mailDestination.Type = GetType(Destinations.EmailDestination).FullName
            MainLogger.Destinations.Add(mailDestination)

            ' A new holder is needed because the previous one now belongs to MainLogger; refilling
            ' it would change the main file destination.
            fileDestination = New DestinationHolder
            ' Script log files follow the same path, day, count and level rules as the main file
            ' destination, but read their own keys.
            If Not (config.AppSettings.Settings(StringTable.GetString(10003)) Is Nothing OrElse String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(10003)).Value)) Then
                fileDestination.AddSetting(StringTable.GetString(9081), config.AppSettings.Settings(StringTable.GetString(10003)).Value)
            Else
                fileDestination.AddSetting(StringTable.GetString(9081), System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), StringTable.GetString(9106)))
            End If
            If Not config.AppSettings.Settings(StringTable.GetString(10042)) Is Nothing Then
                Dim keepDays As Integer = 30
                If Not String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(10042)).Value) Then
                    Integer.TryParse(config.AppSettings.Settings(StringTable.GetString(10042)).Value, keepDays)
                End If
                fileDestination.AddSetting(StringTable.GetString(9188), keepDays.ToString)
            Else
                fileDestination.AddSetting(StringTable.GetString(9188), StringTable.GetString(9221))
            End If
            If Not config.AppSettings.Settings(StringTable.GetString(10087)) Is Nothing Then
                Dim keepCount As Integer = 3
                If Not String.IsNullOrEmpty( _
                    config.AppSettings.Settings(StringTable.GetString(10087)).Value) Then _
                Integer.TryParse(config.AppSettings.Settings(StringTable.GetString(10087)).Value, keepCount)
                fileDestination.AddSetting(StringTable.GetString(9269), keepCount.ToString)
            Else
                fileDestination.AddSetting(StringTable.GetString(9269), StringTable.GetString(9292))
            End If
            If Not (config.AppSettings.Settings(StringTable.GetString(10130)) Is Nothing) Then
                Dim fileLevel As Integer = CInt(TraceLevel.Info)
                Integer.TryParse(config.AppSettings.Settings(StringTable.GetString(10130)).Value, fileLevel)
                fileDestination.Level = CType(fileLevel, System.Diagnostics.TraceLevel)
            Else
                fileDestination.Level = Diagnostics.TraceLevel.Info
            End If

            ' The script mail level reads its own key, with the same default and cast as the main
            ' mail level.
            If Not config.AppSettings.Settings(StringTable.GetString(10159)) Is Nothing Then
                Dim mailLevel As Integer = CInt(TraceLevel.Warning)
                Integer.TryParse(config.AppSettings.Settings(StringTable.GetString(10159)).Value, mailLevel)
                scriptMailDestination.Level = CType(mailLevel, System.Diagnostics.TraceLevel)
            Else
                scriptMailDestination.Level = Diagnostics.TraceLevel.Warning
            End If

            ' Gives the script mail destination its own value for the optional setting that the
            ' main mail destination took from a different key.
            If Not (config.AppSettings.Settings(StringTable.GetString(10198)) Is Nothing OrElse String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(10198)).Value)) Then _
            scriptMailDestination.AddSetting(StringTable.GetString(9847), config.AppSettings.Settings(StringTable.GetString(10198)).Value)

            fileDestination.AddSetting(StringTable.GetString(9901), StringTable.GetString(10243))
            fileDestination.AddSetting(StringTable.GetString(9965), StringTable.GetString(10288))
            fileDestination.Type = GetType(Destinations.FileDestination).FullName
            ScriptLogger.Destinations.Add(fileDestination)

            scriptMailDestination.Type = GetType(Destinations.EmailDestination).FullName
            ScriptLogger.Destinations.Add(scriptMailDestination)

            ' The detection path and arguments are taken as they are, empty values included; only
            ' the two flags and the interval are parsed.
            If Not config.AppSettings.Settings(StringTable.GetString(10315)) Is Nothing Then
                appDetectPath = config.AppSettings.Settings(StringTable.GetString(10315)).Value
            End If


            If Not config.AppSettings.Settings(StringTable.GetString(10356)) Is Nothing Then
                appDetectArguments = config.AppSettings.Settings(StringTable.GetString(10356)).Value
            End If

            ' autoDetectApps and appDetectFlag stay False when their keys are absent or empty, and
            ' unparsable text also gives False.
            If Not config.AppSettings.Settings(StringTable.GetString(10399)) Is Nothing Then
                If Not String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(10399)).Value) Then _
                Boolean.TryParse(config.AppSettings.Settings(StringTable.GetString(10399)).Value, autoDetectApps)
            End If

            If Not config.AppSettings.Settings(StringTable.GetString(10434)) Is Nothing Then
                If Not String.IsNullOrEmpty(config.AppSettings.Settings(StringTable.GetString(10434)).Value) Then _
                Boolean.TryParse( _
                    config.AppSettings.Settings(StringTable.GetString(10434)).Value, appDetectFlag)
            End If

            ' An unparsable interval becomes 0, which makes the elapsed-hours test in
            ' PollTimer_Elapsed true on every pass, so detection then runs on each poll.
            If Not config.AppSettings.Settings(StringTable.GetString(10483)) Is Nothing Then
                Integer.TryParse(config.AppSettings.Settings( _
                    StringTable.GetString(10483)).Value, detectIntervalHours)
            End If

            Return True
        Catch ex As Exception
            SystemLog.LogException(StringTable.GetString(10530), ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds both loggers and then loads settings; the loggers are initialized and the timer
    ''' started only when LoadSettings succeeds. On failure the loggers exist but are not
    ''' initialized, and no polling takes place.
    ''' </summary>
    Public Function Init(ByVal args() As String) As Boolean
        Try
            MainLogger = New Logger
            ScriptLogger = New Logger
            MainLogger.Name = StringTable.GetString(10569)
            ScriptLogger.Name = StringTable.GetString(10582)
            SystemLog.WriteInfo(StringTable.GetString(10597), StringTable.GetString(10606))
            If LoadSettings() Then
                MainLogger.Initialize()
                ScriptLogger.Initialize()
                MainLogger.EnterMethod()

                If logStartupInfo Then
                    SystemLog.WriteInfo(StringTable.GetString(10597), StringTable.GetString(10639))

                    SystemLog.WriteInfo(StringTable.GetString(10597), StringTable.GetString(10702))
                End If

                ' The timer starts disabled; setting Enabled below begins the first interval.
                pollTimer = New System.Timers.Timer(pollInterval)
                If autoDetectApps Then
                    ' Back-dates the last detection by one interval less 30 seconds. With 24
                    ' hours, lastDetect becomes now minus 23:59:30, so the elapsed-hours test
                    ' first reaches 24 on a pass at least 30 seconds after start.
                    lastDetect = Date.Now.Subtract(New TimeSpan(detectIntervalHours - 1, 59, 30))
                End If
                AddHandler pollTimer.Elapsed, AddressOf PollTimer_Elapsed
                pollTimer.Enabled = True

                MainLogger.ExitMethod()
                Return True
            End If
        Catch ex As Exception
            SystemLog.LogException(StringTable.GetString(10530), ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets stopping first so that a running pass does not re-enable the timer, then releases the
    ''' timer and both loggers. Each teardown step checks for Nothing, so the method also runs
    ''' through when Init failed before creating the timer.
    ''' </summary>
    Public Function DeInit() As Boolean
        Try
            SystemLog.WriteInfo(StringTable.GetString(10597), StringTable.GetString(10765))


            stopping = True

            If Not pollTimer Is Nothing Then
                pollTimer.Enabled = False
                pollTimer.Close()
                pollTimer.Dispose()
                pollTimer = Nothing
            End If
            If Not ScriptLogger Is Nothing Then
                ScriptLogger.DeInitialize()
                ScriptLogger = Nothing
            End If
            If Not MainLogger Is Nothing Then
                MainLogger.DeInitialize()
                MainLogger = Nothing
            End If
            Return True
        Catch ex As Exception
            SystemLog.LogException(StringTable.GetString(10530), ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on a timer thread. The timer is switched off first so a slow pass cannot overlap the
    ''' next tick, and it is switched on again only if DeInit has not set stopping.
    ''' </summary>
    Private Sub PollTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        pollTimer.Enabled = False
        MainLogger.EnterMethod()
        Try
            ProcessScriptEvents()

            ' Detection runs when autoDetectApps is on and at least detectIntervalHours have
            ' passed since lastDetect. lastDetect changes only after StartDetect returns, so an
            ' exception leaves it as it was and the next pass tries again.
            If autoDetectApps AndAlso _
            Date.Now.Subtract(lastDetect).TotalHours >= detectIntervalHours Then
                With New AppDetect(appDetectPath, appDetectArguments, appDetectFlag)
                    Dim detected As Boolean = .StartDetect(serverID)
                End With
                lastDetect = Date.Now
            End If

        Catch ex As Exception
            SystemLog.LogException(StringTable.GetString(10794), ex)
        End Try
        ' Once DeInit has set stopping, polling is left off.
        If Not stopping Then _
                pollTimer.Enabled = True
        MainLogger.ExitMethod()
    End Sub

    ''' <summary>
    ''' One pass first fails stale Running events and then runs each Created event in turn on the
    ''' calling thread. An exception that escapes stops the rest of the pass; it is logged, and the
    ''' next pass queries the store afresh.
    ''' </summary>
    Private Sub ProcessScriptEvents()
        Try
            MainLogger.EnterMethod()

            Dim events As TerminalScriptEventCollection
            ' Stale Running events are handled before Created ones are started, so events started
            ' in this pass are not examined until the next pass.
            events = TerminalScriptEvent.GetListByServerState(serverID, TerminalScriptEvent.States.Running)
            If Not events Is Nothing AndAlso events.Count > 0 Then


                For Each runningEvent As TerminalScriptEvent In events
                    'Running events that are too old are marked as failed.
                    Dim currentTime As Date = Date.Now()
                    Dim age As TimeSpan = currentTime.Subtract(runningEvent.CreatedDate)
                    ' Age counts from CreatedDate, not from the start of the run. An event created
                    ' at 09:00 and still Running at 10:01 is 1.02 hours old and is marked Error,
                    ' while at exactly 10:00 it is kept. Events whose run never reached its final
                    ' Save end up here.
                    If age.TotalHours > 1 Then

                        runningEvent.State = TerminalScriptEvent.States.Error
                        runningEvent.Result = StringTable.GetString(10865)
                        runningEvent.Save()
                    End If
                Next

            End If

            events = TerminalScriptEvent.GetListByServerState(serverID, TerminalScriptEvent.States.Created)
            If Not events Is Nothing AndAlso events.Count > 0 Then
                ' accessID is reset for each event, so only events of the Access object type carry
                ' their DataObjectID as the access ID. All others run with 0, and every event here
                ' runs with no client context.
                Dim accessID As Integer = 0
                For Each waitingEvent As TerminalScriptEvent In events
                    'Event state waiting, start running
                    accessID = 0
                    If waitingEvent.DataObjectType = TerminalScriptEvent.OjectTypes.Access Then
                        accessID = waitingEvent.DataObjectID
                    End If
                    RunScriptEvent(waitingEvent, Nothing, accessID)
                Next
            End If
            MainLogger.ExitMethod()
        Catch ex As Exception
            SystemLog.LogException(StringTable.GetString(10926), ex)
        End Try
    End Sub


    ''' <summary>
    ''' Runs one event and then saves it, whatever branch it took. Events with script text run
    ''' through ExecuteScript, while events without text are either detection requests keyed on
    ''' their object ID and type or failed as unknown. client is Nothing for timer-driven events and
    ''' is the requesting context for HandleScriptRequest.
    ''' </summary>
    Private Sub RunScriptEvent(ByVal scriptEvent As TerminalScriptEvent, _
                                           ByVal client As ClientContext, ByVal accessID As Integer)
        Try
            If Not scriptEvent.Script Is Nothing AndAlso Not String.IsNullOrEmpty(scriptEvent.Script.ScriptText) Then
                ' Saving Running before the run lets the hourly sweep in ProcessScriptEvents fail
                ' the event if this run never reaches the final Save.
                scriptEvent.State = TerminalScriptEvent.States.Running
                scriptEvent.Save()
                ScriptLogger.SendString(StringTable.GetString(10969) & scriptEvent.Script.ScriptName, Diagnostics.TraceLevel.Verbose)
                Try
                    Dim executeResult As Integer = 0
                    ' Timing starts before the script file is read, so the logged elapsed time
                    ' covers reading, compiling and running.
                    Dim startTime As Date = Date.Now
                    ' For example, with legacy codes on, a stored language of 2 is cast to
                    ' CodeTypes value 1.
                    Dim scriptLanguage As Integer = CInt(scriptEvent.Script.ScriptLanguage)
                    If legacyLanguageCodes Then
                        scriptLanguage -= 1
                    End If


                    ' The text is read from a file only when ScriptFlag is non-negative and has
                    ' the AsFilePath bit set. Any negative flag means the text is the code itself,
                    ' whatever its bits.
                    Dim codetext As String = ""
                    'flags must be set to execute this held script from File
                    'if the ScriptText is a filename, read to string
                    'if filename does not exist this is a problem.
                    If scriptEvent.Script.ScriptFlag < 0 OrElse _
                        (scriptEvent.Script.ScriptFlag And TerminalScript.ScriptFlags.AsFilePath) <> TerminalScript.ScriptFlags.AsFilePath Then
                        codetext = scriptEvent.Script.ScriptText
                    Else
                        Dim scriptFile As String = scriptEvent.Script.ScriptText
                        ' A missing or empty file path marks the event Error, and Exit Try skips
                        ' execution; the Save at the end still records the state and message.
                        If Not String.IsNullOrEmpty(scriptFile) AndAlso System.IO.File.Exists(scriptFile) Then
                            ScriptLogger.SendString(StringTable.GetString(11040) & scriptEvent.Script.ScriptName & StringTable.GetString(11099) & scriptFile, Diagnostics.TraceLevel.Verbose)
                            codetext = System.IO.File.ReadAllText(scriptFile)
                        Else
                            scriptEvent.State = TerminalScriptEvent.States.Error
                            scriptEvent.Result = StringTable.GetString(11116) & scriptFile.ToString & StringTable.GetString(11131)
                            ScriptLogger.SendError(StringTable.GetString(11116) & scriptFile.ToString & StringTable.GetString(11131), Diagnostics.TraceLevel.Error)
                            Exit Try
                        End If
                    End If

                    ' executeResult is passed by reference. ExecuteScript sets it from the host's
                    ' Execute call, or to -1 when something inside throws.
                    Dim result As String = ExecuteScript( _
                        client, _
                        scriptEvent.Script.ScriptName, _
                        codetext, _
                        CType(scriptLanguage, ScriptHost.CodeTypes), _
                        executeResult, _
                        accessID)

                    Dim elapsed As TimeSpan = Date.Now.Subtract(startTime)

                    ' A zero return from the host counts as success. Any other value marks the
                    ' event Error.
                    If executeResult <> 0 Then
                        ' A non-zero value includes the -1 that ExecuteScript sets when it catches
                        ' an exception.
                        scriptEvent.State = TerminalScriptEvent.States.Error
                        ScriptLogger.SendError(StringTable.GetString(11164) & scriptEvent.Result, Diagnostics.TraceLevel.Error)
                    Else
                        scriptEvent.State = TerminalScriptEvent.States.Finished
                        ' On success the stored result joins the zero return code with the text
                        ' from ExecuteScript.
                        scriptEvent.Result = StringTable.GetString(11221) & executeResult.ToString & StringTable.GetString(11238) & result
                        ScriptLogger.SendString(StringTable.GetString(11271) & scriptEvent.Script.ScriptName & StringTable.GetString(11338) & elapsed.ToString & StringTable.GetString(11361) & scriptEvent.Result, Diagnostics.TraceLevel.Verbose)
                    End If

                Catch ex As Exception
                    ' Failures inside the run, such as an unreadable script file, are kept in the
                    ' event's Result with the full exception text.
                    scriptEvent.State = TerminalScriptEvent.States.Error
                    scriptEvent.Result = StringTable.GetString(1274) & ex.ToString
                    ScriptLogger.SendError(StringTable.GetString(11164) & scriptEvent.Result, Diagnostics.TraceLevel.Error)
                End Try


            Else
                ' When there is no script text, an object ID of -1001 on a Client event runs
                ' AppDetect.StartDetect for this server. An ID of -1002 with a positive
                ' DataObjectID1 passes that ID to SetRemoteApp. Both cases are marked Finished
                ' whatever the detector returns.
                If scriptEvent.DataObjectID = -1001 _
                    AndAlso scriptEvent.DataObjectType = TerminalScriptEvent.OjectTypes.Client Then
                    Dim detector As New AppDetect(appDetectPath, appDetectArguments, appDetectFlag)
                    Dim detected As Boolean = detector.StartDetect(serverID)
                    scriptEvent.State = TerminalScriptEvent.States.Finished
                    scriptEvent.Result = StringTable.GetString(11366)

                ElseIf scriptEvent.DataObjectID = -1002 _
                   AndAlso scriptEvent.DataObjectType = TerminalScriptEvent.OjectTypes.Client _
                   AndAlso scriptEvent.DataObjectID1 > 0 Then
                    Dim detector As New AppDetect(appDetectPath, appDetectArguments, appDetectFlag)
                    Dim detected As Boolean = detector.SetRemoteApp(scriptEvent.DataObjectID1)
                    scriptEvent.State = TerminalScriptEvent.States.Finished
                    scriptEvent.Result = StringTable.GetString(11439)
                Else
                    'unknown object type
                    scriptEvent.State = TerminalScriptEvent.States.Error
                    scriptEvent.Result = StringTable.GetString(11500)
                    ScriptLogger.SendError(StringTable.GetString(11565) & scriptEvent.Result, Diagnostics.TraceLevel.Error)
                End If
            End If

        Catch ex As Exception
            ' Covers failures outside the inner run, such as the Save of the Running state
            ' throwing; the event still gets Error and is saved below.
            scriptEvent.State = TerminalScriptEvent.States.Error
            scriptEvent.Result = StringTable.GetString(11636) & ex.ToString
            ScriptLogger.SendError(scriptEvent.Result, Diagnostics.TraceLevel.Error)
            SystemLog.LogException(StringTable.GetString(10926), ex)
        End Try
        ' Runs on every path, including Exit Try and both catch blocks, so the final state reaches
        ' the store. An exception from this Save itself goes to the caller.
        scriptEvent.Save()
    End Sub

    ''' <summary>
    ''' Handles a script request from a client context. If this server offers the script and the
    ''' script is enabled for events, a new event tied to the server is built and run at once on the
    ''' calling thread rather than queued for the timer.
    ''' </summary>
    Friend Sub HandleScriptRequest(ByVal sender As Object, ByVal e As ClientContext)
        Try
            Dim script As TerminalScript = GetEventScript(CInt(e.ScriptID))
            If Not script Is Nothing Then
                ' The event is new and not yet stored; RunScriptEvent saves it when it sets
                ' Running and again at its final Save.
                Dim scriptEvent As New TerminalScriptEvent
                scriptEvent.TServerID = serverID
                scriptEvent.DataObjectID = serverID
                scriptEvent.DataObjectType = TerminalScriptEvent.OjectTypes.TerminalServer
                scriptEvent.ScriptID = script.ID


                Dim accessID As Integer = 0
                ' The session lookup needs both a user name and a client address; without them the
                ' script runs with access ID 0.
                If e IsNot Nothing AndAlso Not String.IsNullOrEmpty(e.UserName) AndAlso e.ClientAddress IsNot Nothing Then
                    Dim session As TerminalSession = TerminalSession.GetLogonSessionID(serverID, e.UserName, e.ClientAddress.ToString)
                    If Not session Is Nothing Then
                        ' A session without a positive SessionAccess is still marked handled, but
                        ' the script then runs with access ID 0.
                        If session.SessionAccess > 0 Then _
                        accessID = session.SessionAccess
                        ' The session is marked LogonHandled and saved before the script runs.
                        session.CurrentState = TerminalSession.SessionStates.LogonHandled
                        session.Save()
                    End If
                End If

                RunScriptEvent(scriptEvent, e, accessID)
            End If

        Catch ex As Exception
            SystemLog.LogException(StringTable.GetString(11721), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing unless LoadSettings has set a positive serverID, the server record is
    ''' enabled, it offers the requested script and that script's ScriptEventEnable is non-zero. The
    ''' server is read afresh on every call, so disabling it takes effect on the next request.
    ''' </summary>
    Private Function GetEventScript(ByVal scriptID As Integer) As TerminalScript
        Dim eventScript As TerminalScript = Nothing
        If serverID > 0 Then
            Dim server As TerminalServer = TerminalServer.GetByID(serverID)
            If Not server Is Nothing AndAlso server.Enabled Then
                Dim serverScript As TerminalScript = server.GetScriptsForServer(scriptID)
                If Not serverScript Is Nothing AndAlso serverScript.ScriptEventEnable <> 0 Then
                    eventScript = serverScript
                End If
            End If
        End If
        Return eventScript
    End Function


    ''' <summary>
    ''' Compiles and runs one script that sees three objects: a Scriptrunner for the client context
    ''' as IServerServices, UserData for the access ID, and a UserManager holding the admin
    ''' credentials. Returns a formatted listing when the host reports compiler errors and an empty
    ''' string otherwise.
    ''' </summary>
    Public Function ExecuteScript(ByVal WTSE As ClientContext, _
                       ByVal ScriptName As String, ByVal ScriptText As String, _
                       ByVal Scriptlang As ScriptHost.CodeTypes, _
                       ByRef ExecuteResult As Integer, ByVal AccessID As Integer) As String

        Dim result As String = ""
        Try

            ' An exception sets the ExecuteResult passed in by reference to -1, so the caller
            ' marks the event Error.
            Dim host As New TORBELIO.ScriptingHost.ScriptHost(Scriptlang)
            ' Every run uses the single base folder resolved by LoadSettings.
            host.DLLBasePath = dllBasePath

            '*** ScriptText ***
            ScriptText = StringTable.GetString(11770) & ScriptText
            host.SourceCode = ScriptText


            Dim runner As New Scriptrunner(WTSE, ScriptName)
            Dim serverServices As IServerServices = runner
            ' Each object is registered under a string-table name together with the interface type
            ' it is exposed as.
            Dim added As Boolean = host.AddObject(StringTable.GetString(11853), serverServices, GetType(IServerServices))

            '*** Interface UserData
            Dim userDataObject As IUserData = New UserData(AccessID)
            host.AddObject(StringTable.GetString(11866), userDataObject, GetType(IUserData))

            '*** Interface UserManager
            Dim manager As New UserManager(Nothing)
            manager.AdminUserName = adminUserName
            manager.AdminPassword = adminPassword
            Dim userManagerObject As IUserManager = manager
            host.AddObject(StringTable.GetString(11883), userManagerObject, GetType(IUserManager))


            '*** compile and run
            ExecuteResult = host.Execute()
            '*** check for compiler errors

            If host.CompilerErrors.Count > 0 Then
                Dim Errors As New System.Text.StringBuilder
                Errors.AppendLine(StringTable.GetString(11906) & ScriptName)
                Errors.AppendLine()
                Dim i As Integer = 1
                For Each compileError As CompilerError In host.CompilerErrors
                    If compileError Is Nothing Then Continue For
                    Errors.AppendLine(StringTable.GetString(11969) & i)
                    Errors.AppendLine(StringTable.GetString(12006) & compileError.Line & StringTable.GetString(12021) & compileError.Column)
                    Errors.AppendLine(StringTable.GetString(12044) & compileError.ErrorNumber)
                    Errors.AppendLine(StringTable.GetString(12063))
                    Errors.AppendLine(compileError.ErrorText)
                    Errors.AppendLine()
                    i += 1
                Next
                Errors.AppendLine()
                Errors.AppendLine(StringTable.GetString(12084) & ScriptName)

                ' ScriptLogger is Nothing before Init and after DeInit, and in that case the
                ' listing goes to the system event log instead.
                If ScriptLogger Is Nothing Then
                    SystemLog.WriteEntry(Errors.ToString, Diagnostics.EventLogEntryType.Error)
                Else
                    ScriptLogger.SendError(Errors.ToString, Diagnostics.TraceLevel.Error)
                End If
                result = Errors.ToString
            Else
                result = ""
            End If

            runner = Nothing

            If Not manager Is Nothing Then
                manager.Dispose()
                manager = Nothing
            End If

        Catch ex As Exception
            ' result keeps whatever it held when the exception was raised, usually its empty
            ' starting value.
            ExecuteResult = -1
            SystemLog.LogException(StringTable.GetString(12135), ex)
        End Try
        Return result
    End Function

End Class
End Namespace
