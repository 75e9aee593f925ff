Imports System.IO
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Text
Imports TORBELIO.INI

''' <summary>
''' Loads a program's settings from an INI file through IniData, exposes them as mostly read-only
''' properties, and can reload them when the file changes on disk. The constructor calls Load, which
''' resolves the settings path, reads every section in a fixed order and fills the private fields
''' behind the properties. Several steps depend on earlier ones: IsIAM must be known before names
''' and proxy settings are chosen, and client paths must be read before the loader fallbacks that
''' copy them. Secrets found in plain text are written back to the file encrypted through
''' ValueDecode and kept decrypted in memory through ValueEncoded, so the file can change during
''' Load. WatchChanges attaches a FileSystemWatcher whose handler calls Load again and then invokes
''' DataNewloadHandler.
''' </summary>
Public Class TermSettings




    ''' <summary>
    ''' Loads the file at once, so a new instance either has every field read or the constructor
    ''' throws whatever Load throws, such as ArgumentException for a missing file. Watching for
    ''' changes stays off until WatchChanges is set to True.
    ''' </summary>
    Sub New(Settingsfile As String, ProductPath As String)
        Call Load(Settingsfile, ProductPath)
    End Sub


#Region "Web Flag"

    ''' <summary>
    ''' The values are single bits, so they can be combined, and the INI key Web/WebFlags holds
    ''' their integer sum. For example, 10 means DoNotShowHelp plus DoNotShowClientDownload, and 0
    ''' clears every flag.
    ''' </summary>
    <Flags>
    Public Enum WebFlags
        [Default] = &H0
        DoNotAllowPasswordSend = &H1
        DoNotShowHelp = &H2
        DoNotShowSupport = &H4
        DoNotShowClientDownload = &H8
        DoNotAllowPasswordChange = &H10
    End Enum

    ''' <summary>
    ''' Parsed from Web/WebFlags as an integer. UserPasswordChange and UserPasswordRequest read
    ''' their bits from the same field.
    ''' </summary>
    Public ReadOnly Property WebFlag As WebFlags
        Get
            Return _WebFlag
        End Get
    End Property

    Public ReadOnly Property WebHoricontIsLarge As Boolean
        Get
            Return _WebHoricontIsLarge
        End Get
    End Property

    Public ReadOnly Property WebWidthSubstract As Integer
        Get
            Return _WebWidthSubstract
        End Get
    End Property

    Public ReadOnly Property WebHeightSubstract As Integer
        Get
            Return _WebHeightSubstract
        End Get
    End Property

    Public ReadOnly Property WebDoubleClickTime As Integer
        Get
            Return _WebDoubleClickTime
        End Get
    End Property

    Public ReadOnly Property WeAllowUrlLogin As Boolean
        Get
            Return _WeAllowUrlLogin
        End Get
    End Property

    ''' <summary>
    ''' This starting value equals the INI default "1", so sending passwords stays disabled unless
    ''' the file sets other flags. If the stored text is not a number, Load resets the field to
    ''' Default (0) instead.
    ''' </summary>
    Private _WebFlag As WebFlags = WebFlags.DoNotAllowPasswordSend
    Private _WebHoricontIsLarge As Boolean
    Private _WebWidthSubstract As Integer = 0
    Private _WebHeightSubstract As Integer = 0
    Private _WebDoubleClickTime As Integer = 100
    Private _WeAllowUrlLogin As Boolean = False
    Private _SupportMailTemplateFile As String = ""
#End Region

#Region "API Access"

    Public ReadOnly Property APIAccess As Boolean
        Get
            Return _APIAccess
        End Get
    End Property

    Public ReadOnly Property APIKey As String
        Get
            Return _APIKey
        End Get
    End Property

    Private _APIKey As String = ""
    Private _APIAccess As Boolean = False

#End Region

#Region "Clients Settings"


    ''' <summary>
    ''' Used as the product path for program folders: bin, plug-ins, the client generator, setup,
    ''' message templates and external DLLs. File-watcher reloads also use it. The ProductPath
    ''' argument of Load is used only for data folders such as templates, icons and the client temp
    ''' path.
    ''' </summary>
    Public Const ProgramProductPath As String = "TORBELIO\IAM\"

    Public ReadOnly Property BinPath As String
        Get
            Return _BinPath
        End Get
    End Property

    Public ReadOnly Property CleanTempPathDay As Integer
        Get
            Return _CleanTempPathDay
        End Get
    End Property

    Public ReadOnly Property ClientAccessUrl As String
        Get
            Return _ClientAccessUrl
        End Get
    End Property

    Public ReadOnly Property ClientAlternateAccessUrl As String
        Get
            Return _ClientAlternateAccessUrl
        End Get
    End Property

    Public ReadOnly Property ClientWebAccessUrl As String
        Get
            Return _ClientWebAccessUrl
        End Get
    End Property

    Public ReadOnly Property ClientOutputfileName As String
        Get
            Return _ClientOutputfileName
        End Get
    End Property

    Public ReadOnly Property ClientPackDomain As String
        Get
            Return _ClientPackDomain
        End Get
    End Property

    Public ReadOnly Property ClientPackPassword As String
        Get
            Return _ClientPackPassword
        End Get
    End Property

    Public ReadOnly Property ClientPackUserName As String
        Get
            Return _ClientPackUserName
        End Get
    End Property

    Public ReadOnly Property ClientSetupPath As String
        Get
            Return _ClientSetupPath
        End Get
    End Property
    Public ReadOnly Property ClientSetupBasePath As String
        Get
            Return _ClientSetupBasePath
        End Get
    End Property
    Public ReadOnly Property MsgTemplatePath As String
        Get
            Return _MsgTemplatePath
        End Get
    End Property


    Public ReadOnly Property ClientGeneratorPath As String
        Get
            Return _ClientGeneratorPath
        End Get
    End Property

    Public ReadOnly Property ClientTempPath As String
        Get
            Return _ClientTempPath
        End Get
    End Property

    Public ReadOnly Property ClientWriteUserData As Boolean
        Get
            Return _ClientWriteUserData
        End Get
    End Property


    Public ReadOnly Property ClientAliveInterval As Integer
        Get
            Return _ClientAliveInterval
        End Get
    End Property

    ''' <summary>
    ''' Invoked only after a reload started by the file watcher has finished without an exception.
    ''' Calling Load directly does not invoke it.
    ''' </summary>
    Friend Property DataNewloadHandler As DataNewload
        Get
            Return _DataNewloadHandler
        End Get
        Set(value As DataNewload)
            _DataNewloadHandler = value
        End Set
    End Property

    Public ReadOnly Property DefaultMailSender As String
        Get
            Return _DefaultMailSender
        End Get
    End Property

    Public ReadOnly Property DefaultMailSenderName As String
        Get
            Return _DefaultMailSenderName
        End Get
    End Property


    ''' <summary>
    ''' Index records the N of the ExternalValidation_N section the entry came from. Skipped
    ''' sections leave gaps, so an Index is not a position in ExternalValidateItems.
    ''' </summary>
    Public Structure ExternalValidate
        Dim Index As Integer
        Dim ExternalValidationName As String
        Dim ExternalValidationDll As String
        Dim MustExternalValidate As Boolean
    End Structure

    ''' <summary>
    ''' Index is the N of the TokenValidation_N section. An entry exists only if its DLL file was
    ''' found and its ExternalTokenID parsed as a Guid.
    ''' </summary>
    Public Structure ExternalToken
        Dim Index As Integer
        Dim ExternalTokenName As String
        Dim ExternalTokenID As String
        Dim ExternalTokenDll As String
    End Structure
    ''' <summary>
    ''' Load builds a new list on every call, so a reference taken before a reload keeps showing the
    ''' old entries. The same holds for ExternalTokenItems and AddMenus.
    ''' </summary>
    Public ReadOnly Property ExternalValidateItems As List(Of ExternalValidate)
        Get
            Return _ExternalValidateItems
        End Get
    End Property

    Public ReadOnly Property ExternalTokenItems As List(Of ExternalToken)
        Get
            Return _ExternalTokenItems
        End Get
    End Property

    Public ReadOnly Property SignArguments As String
        Get
            Return _SignArguments
        End Get
    End Property

    Public ReadOnly Property SignExecCommand As String
        Get
            Return _SignExecCommand
        End Get
    End Property

    Public ReadOnly Property PackerClientCopyright As String
        Get
            Return _PackerClientCopyright
        End Get
    End Property

    Public ReadOnly Property PackerClientDateCreated As Date
        Get
            Return _PackerClientDateCreated
        End Get
    End Property


    Public ReadOnly Property PackerClientDescription As String
        Get
            Return _PackerClientDescription
        End Get
    End Property

    Public ReadOnly Property PackerClientProductName As String
        Get
            Return _PackerClientProductName
        End Get
    End Property

    Public ReadOnly Property PackerClientVersion As String
        Get
            Return _PackerClientVersion
        End Get
    End Property

    Public ReadOnly Property ServerAllowWebSocket As Boolean
        Get
            Return _ServerAllowWebSocket
        End Get
    End Property

    Public ReadOnly Property ServerWebSocketPort As Integer
        Get
            Return _ServerWebSocketPort
        End Get
    End Property


    Public ReadOnly Property ServerWebSocketAddress As String
        Get
            Return _ServerWebSocketAddress
        End Get
    End Property


    Public ReadOnly Property LogOffBySessionTimeOut As Boolean
        Get
            Return _LogOffBySessionTimeOut
        End Get
    End Property

    Public ReadOnly Property LogOffBySessionClose As Boolean
        Get
            Return _LogOffBySessionClose
        End Get
    End Property

    Public ReadOnly Property PlugInServiceDirectory As String
        Get
            Return _PlugInServiceDirectory
        End Get
    End Property

    Public ReadOnly Property UserPasswordMinLength As Integer
        Get
            Return _UserPasswordMinLength
        End Get
    End Property


    ''' <summary>
    ''' Read from Server/UserPasswordKomplexMode as an integer, with None (0) as the default and the
    ''' fallback.
    ''' </summary>
    Public ReadOnly Property UserPasswordKomplexMode As PasswordKomplexModes
        Get
            Return _UserPasswordKomplexMode
        End Get
    End Property

    ''' <summary>
    ''' Worked out from the flags on each call: True unless the DoNotAllowPasswordChange bit
    ''' (&amp;H10) is set. For example, WebFlags = 17 (&amp;H11) sets that bit, so this returns
    ''' False.
    ''' </summary>
    Public ReadOnly Property UserPasswordChange As Boolean
        Get
            If (_WebFlag And WebFlags.DoNotAllowPasswordChange) <> WebFlags.DoNotAllowPasswordChange Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True unless the DoNotAllowPasswordSend bit (&amp;H1) is set. With the INI default of 1 this
    ''' returns False, and with 0 it returns True.
    ''' </summary>
    Public ReadOnly Property UserPasswordRequest As Boolean
        Get
            If (_WebFlag And WebFlags.DoNotAllowPasswordSend) <> WebFlags.DoNotAllowPasswordSend Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property ExternalIPAddress As String
        Get
            Return _ExternalIPAddress
        End Get
    End Property

    ''' <summary>
    ''' Load parses this from Server/UserPasswordWrongRetry with a default of 3 and raises negative
    ''' values to 0.
    ''' </summary>
    Public ReadOnly Property UserPasswordWrongRetry As Integer
        Get
            Return _UserPasswordWrongRetry
        End Get
    End Property

    ''' <summary>
    ''' Load parses this with a default of 30 and raises anything below -1 to -1. For example, -5
    ''' becomes -1, while -1 and 0 are kept.
    ''' </summary>
    Public ReadOnly Property UserPasswordWrongLockMinutes As Integer
        Get
            Return _UserPasswordWrongLockMinutes
        End Get
    End Property

    Public ReadOnly Property IsOwnSys As Boolean
        Get
            Return _IsOwnSys
        End Get
    End Property

    ''' <summary>
    ''' minimal Loader Version
    ''' </summary>
    Public ReadOnly Property LoaderMinimalVersion As Version
        Get
            ' Parsed from ClientLoader/MinimalVersion. If the text does not parse, the value
            ' already held is kept, which on a first load is 1.0.0.0.
            Return _LoaderMinimalVersion
        End Get
    End Property

    ''' <summary>
    ''' current Loader Version
    ''' </summary>
    Public ReadOnly Property LoaderCurrentVersion As Version
        Get
            Return _LoaderCurrentVersion
        End Get
    End Property

    ''' <summary>
    ''' set if the loader is aloud to autoupdate
    ''' </summary>
    Public ReadOnly Property LoaderAllowAutoUpdateLoader As Boolean
        Get
            Return _LoaderAllowAutoUpdateLoader
        End Get
    End Property

    ''' <summary>
    ''' set if the loader is aloud to autoupdate
    ''' </summary>
    Public ReadOnly Property LoaderAllowAutoUpdateClient As Boolean
        Get
            Return _LoaderAllowAutoUpdateClient
        End Get
    End Property

    ''' <summary>
    ''' set if the loader is aloud run if update fail
    ''' </summary>
    Public ReadOnly Property LoaderAllowRunOnUpdateError As Boolean
        Get
            Return _LoaderAllowRunOnUpdateError
        End Get
    End Property

    ''' <summary>
    ''' set if the loader must ask the user before update
    ''' </summary>
    Public ReadOnly Property LoaderAskUserUpdate As Boolean
        Get
            Return _LoaderAskUserUpdate
        End Get
    End Property

    Public ReadOnly Property LoaderDebugLevel As TraceLevel
        Get
            ' Set from the integer in ClientLoader/LoaderGlobalDebugLevel. The default "1" is
            ' TraceLevel.Error, and a non-numeric value keeps the previous level.
            Return _LoaderDebugLevel
        End Get
    End Property

    Public ReadOnly Property LoaderUpdateUrl As String
        Get
            ' When ClientLoader/UpdateUrl is empty, Load copies ClientAccessUrl here.
            Return _LoaderUpdateUrl
        End Get
    End Property

    Public ReadOnly Property LoaderClientUse As Boolean
        Get
            Return _LoaderClientUse
        End Get
    End Property

    Public ReadOnly Property LoaderUseLocalCache As Boolean
        Get
            Return _LoaderUseLocalCache
        End Get
    End Property

    Public ReadOnly Property LoaderExeName As String
        Get
            ' Load always ends this with ".exe", appending it when missing. For example,
            ' "MyLoader" becomes "MyLoader.exe".
            Return _LoaderExeName
        End Get
    End Property

    Public ReadOnly Property LoaderCompanyName As String
        Get
            Return _LoaderCompanyName
        End Get
    End Property


    Public ReadOnly Property LoaderExeTemplatePath As String
        Get
            ' If ClientLoader/ExeTemplatePath is empty, Load combines ClientSetupPath with a fixed
            ' executable name.
            Return _LoaderExeTemplatePath
        End Get
    End Property


    Public ReadOnly Property WebMenuShowSystemTab As Boolean
        Get
            Return _WebMenuShowSystemTab
        End Get
    End Property

    ''' <summary>
    ''' Set by Boolean.TryParse on MenuShowSystemMenu without a fallback. A value that does not
    ''' parse therefore leaves False.
    ''' </summary>
    Private _WebMenuShowSystemTab As Boolean = True

    Private _LoaderCurrentVersion As New Version(1, 0, 0, 0)
    Private _LoaderMinimalVersion As New Version(1, 0, 0, 0)
    Private _LoaderAllowAutoUpdateLoader As Boolean = True
    Private _LoaderAllowAutoUpdateClient As Boolean = True
    Private _LoaderAllowRunOnUpdateError As Boolean = True
    Private _LoaderAskUserUpdate As Boolean = False
    Private _LoaderDebugLevel As TraceLevel = TraceLevel.Error
    Private _LoaderUpdateUrl As String = ""
    Private _LoaderClientUse As Boolean = True
    Private _LoaderUseLocalCache As Boolean = True
    Private _LoaderExeName As String = ""
    Private _LoaderCompanyName As String = ""
    Private _LoaderExeTemplatePath As String = ""

    ''' <summary>
    ''' Stays Nothing until Load runs. Because the constructor always calls Load, callers of a
    ''' constructed instance see a list, which may be empty.
    ''' </summary>
    Private _ExternalValidateItems As List(Of ExternalValidate)
    Private _ExternalTokenItems As List(Of ExternalToken)
    Private _IsOwnSys As Boolean = False


    ''' <summary>
    ''' The INI document read by the last Load. GetSetting, IntSetting and Save all work on it, and
    ''' a later Load replaces it, so unsaved changes to the previous document are dropped.
    ''' </summary>
    Private _ini As IniData = Nothing

    Private _LocalResultKey As String = ""
    Private _LocalTestTimeOut As Integer = 5000
    Private _LocalTestUrl As String = ""
    Private _LogonSubText As String = ""
    Private _LogonText As String = ""
    Private _LogonLinkText As String = ""

    Private _LogonLink As String = ""
    Private _SettingsFile As String

    Private _MinimalVersion As New Version(1, 0, 0, 0)
    Private _PasswordMode As PasswordModes = PasswordModes.Normal

    Private _SmtpServer As String = ""
    Private _SmtpServerPort As Integer = 25
    Private _SmtpUsername As String = ""
    Private _SmtpPassword As String = ""
    Private _SupportEmail As String = ""
    Private _SupportPhone As String = ""
    Private _SupportFormEnabled As Boolean = True

    Private _DefaultMailSender As String = ""
    Private _DefaultMailSenderName As String = ""
    Private _TemplatePath As String = ""
    Private _ClientHtmlTemplatePath As String = ""
    ''' <summary>
    ''' Load keeps this between 4 and 32, but the TokenLength property never returns more than 28.
    ''' </summary>
    Private _TokenLength As Integer = 8
    Private _TokenTemplate As String = ""
    Private _PasswordTemplate As String = ""
    Private _TokenUseTimeMinutes As Integer = 15
    Private _UserPrefix As String = ""
    Private _AppIconPath As String = ""
    ''' <summary>
    ''' Keys are a text name followed by a language id, such as "LogonText1031", and each is filled
    ''' from a Language_&lt;id&gt; section. Load rebuilds the dictionary on every call.
    ''' </summary>
    Private _TextData As Dictionary(Of String, String)
    Private _AddMenus As List(Of MenuItems)
    Private _AllowTokenSystem As Boolean = True

    Private _ClientSetupPath As String
    Private _ClientSetupBasePath As String
    Private _MsgTemplatePath As String
    Private _IsIAM As Boolean
    Private _ClientGeneratorPath As String
    Private _ClientOutputfileName As String
    Private _ClientAccessUrl As String
    Private _ClientAlternateAccessUrl As String
    Private _ClientWebAccessUrl As String
    Private _ClientWriteUserData As Boolean
    Private _ClientTempPath As String
    Private _ClientPackUserName As String
    Private _ClientPackPassword As String
    Private _ClientPackDomain As String
    Private _ClientAliveInterval As Integer

    Private _SystemID As String = ""
    Private _SystemID_Guid As Guid = Guid.Empty
    Private _PlugInServiceDirectory As String
    Private _ServerAllowWebSocket As Boolean = True
    Private _ServerWebSocketPort As Integer = 8080
    Private _ServerWebSocketAddress As String = ""
    Private _LogOffBySessionTimeOut As Boolean = True
    Private _LogOffBySessionClose As Boolean = True
    Private _DataNewloadHandler As DataNewload
    Private _SignExecCommand As String = ""
    Private _SignArguments As String = ""
    Private _PackerClientVersion As String = ""
    Private _PackerClientDateCreated As Date = New Date(1970, 1, 1)
    Private _PackerClientDescription As String = ""
    Private _PackerClientProductName As String = ""
    Private _PackerClientCopyright As String = ""
    Private _CleanTempPathDay As Integer = 1
    Private _UserPasswordMinLength As Integer = 6
    Private _ExternalIPAddress As String = ""
    Private _UserPasswordKomplexMode As PasswordKomplexModes = PasswordKomplexModes.None
    Private _UserPasswordWrongRetry As Integer = 3
    Private _UserPasswordWrongLockMinutes As Integer = 30
    ''' <summary>
    ''' Declared with upper bound 7, so it holds 8 bytes, which Load copies from the start of the
    ''' ConnectionHash Guid.
    ''' </summary>
    Private _ConnectionHash(7) As Byte

#End Region

#Region "Events"
    ''' <summary>
    ''' The signature for DataNewloadHandler: no arguments and no result, so the handler must read
    ''' the new values from this instance.
    ''' </summary>
    Friend Delegate Sub DataNewload()

    ''' <summary>
    ''' Setting True creates one watcher for the settings file, and only if none exists and the path
    ''' is known. Setting False stops and disposes the watcher. Setting True twice does not create a
    ''' second watcher.
    ''' </summary>
    Public Property WatchChanges As Boolean
        Get
            Return _WatchChanges
        End Get
        Set(ByVal value As Boolean)
            _WatchChanges = value

            If _WatchChanges = True Then
                ' _SettingsFile is set by Load, and the constructor always calls Load, so on a
                ' constructed instance this checks the resolved path and not a null one.
                If _watcher Is Nothing AndAlso String.IsNullOrEmpty(_SettingsFile) = False Then
                    _watcher = New System.IO.FileSystemWatcher()
                    _watcher.Path = System.IO.Path.GetDirectoryName(_SettingsFile)
                    _watcher.Filter = System.IO.Path.GetFileName(_SettingsFile)
                    ' Only last-write changes raise Changed. Renames, deletes or changes to other
                    ' files in the same folder do not trigger a reload.
                    _watcher.NotifyFilter = IO.NotifyFilters.LastWrite
                    AddHandler _watcher.Changed, AddressOf Me.IniFileChanged
                    _watcher.EnableRaisingEvents = True
                End If
            ElseIf _watcher IsNot Nothing Then
                _watcher.EnableRaisingEvents = False
                RemoveHandler _watcher.Changed, AddressOf Me.IniFileChanged
                _watcher.Dispose()
                _watcher = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Handles the watcher's Changed event by reloading the whole file. Any exception is swallowed,
    ''' so a failed reload leaves the fields read before the failure with their new values and the
    ''' rest with the old ones.
    ''' </summary>
    Private Sub IniFileChanged(ByVal sender As Object, ByVal e As IO.FileSystemEventArgs)
        Try
            ' Load can write the file back through _ini.Save when it encrypts or migrates values.
            ' Disabling events first keeps those writes from starting further reloads while this
            ' one runs.
            _watcher.EnableRaisingEvents = False
            ' Reloads with ProgramProductPath rather than the product path given to the
            ' constructor. This affects only the folders Load resolves from relative entries,
            ' because the stored settings path is normally already absolute and is returned
            ' unchanged.
            Load(_SettingsFile, ProgramProductPath)
            If _DataNewloadHandler IsNot Nothing Then
                ' Runs only if Load returned normally, so listeners are never told about a reload
                ' that threw.
                _DataNewloadHandler.Invoke()
            End If
        Catch ex As Exception

        End Try

        ' Runs after both success and failure, so a bad edit does not stop watching, and the next
        ' save of the file tries again.
        _watcher.EnableRaisingEvents = True
    End Sub

    Private _watcher As System.IO.FileSystemWatcher
    Private _WatchChanges As Boolean

#End Region

#Region "IniAccess"

    ''' <summary>
    ''' The default indexer. It returns the stored value, decrypting it through ValueEncoded when it
    ''' carries the "XENC_" prefix. It returns "" when no INI is loaded, when Region or Key is
    ''' empty, or when DefaultValue is Nothing.
    ''' </summary>
    Default Public Property GetSetting(Region As String, Key As String, DefaultValue As String) As String
        Get
            If _ini IsNot Nothing AndAlso Not String.IsNullOrEmpty(Region) AndAlso Not String.IsNullOrEmpty(Key) AndAlso DefaultValue IsNot Nothing Then
                Return ValueEncoded(_ini(Region)(Key, DefaultValue))
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If _ini IsNot Nothing AndAlso Not String.IsNullOrEmpty(Region) AndAlso Not String.IsNullOrEmpty(Key) AndAlso value IsNot Nothing Then
                ' Writes the value encrypted with the "XENC_" prefix. The change stays in memory
                ' until Save is called, and an empty string is stored as-is.
                _ini(Region)(Key) = ValueDecode(value)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Like GetSetting but with no encryption, so prefixed values come back raw and written values
    ''' are stored as given.
    ''' </summary>
    Friend Property IntSetting(Region As String, Key As String, Optional DefaultValue As String = "") As String
        Get
            If _ini IsNot Nothing AndAlso Not String.IsNullOrEmpty(Region) AndAlso Not String.IsNullOrEmpty(Key) AndAlso DefaultValue IsNot Nothing Then
                Return _ini(Region)(Key, DefaultValue)
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If _ini IsNot Nothing AndAlso Not String.IsNullOrEmpty(Region) AndAlso Not String.IsNullOrEmpty(Key) AndAlso value IsNot Nothing Then
                _ini(Region)(Key) = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Writes the in-memory INI, including any GetSetting or IntSetting changes, back to the file.
    ''' With the watcher on, this write can itself start a reload.
    ''' </summary>
    Public Sub Save()
        If _ini IsNot Nothing Then
            _ini.Save()
        End If
    End Sub

    ''' <summary>
    ''' Despite its name, this encrypts: it returns "XENC_" plus the Base64 DES ciphertext from
    ''' GetData. For example, "abc" becomes "XENC_" followed by Base64 text, and an empty or null
    ''' value is returned unchanged.
    ''' </summary>
    Private Function ValueDecode(value As String) As String
        If String.IsNullOrEmpty(value) = False Then
            Return "XENC_" & GetData(value)
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Despite its name, this decrypts: it drops the five-character "XENC_" prefix and passes the
    ''' rest to SetData. Values without the prefix are returned unchanged, and a prefixed value that
    ''' fails to decrypt comes back as "".
    ''' </summary>
    Private Function ValueEncoded(value As String) As String
        If String.IsNullOrEmpty(value) = False AndAlso value.StartsWith("XENC_", StringComparison.InvariantCulture) = True Then
            Return SetData(value.Substring(5))
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Checks only for the case-sensitive "XENC_" prefix, not whether the rest is valid ciphertext.
    ''' </summary>
    Private Function IsEnctrypted(value As String) As Boolean
        If String.IsNullOrEmpty(value) = False AndAlso value.StartsWith("XENC_", StringComparison.InvariantCulture) = True Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Ini Load"

    ''' <summary>
    ''' Reads the settings in a fixed order and may throw on a missing file, an unreadable file, an
    ''' empty database connect string, an undecryptable DataSys value or non-numeric text in the
    ''' fields read with Convert.ToInt32. A throw leaves fields read so far updated. Missing keys
    ''' take their defaults, and some keys are added to or rewritten in the file.
    ''' </summary>
    Public Sub Load(Settingsfile As String, ProductPath As String)

        ' A relative name is placed under the common application-data folder and ProductPath,
        ' while a name containing a colon, such as "D:\cfg\app.ini", is used as-is.
        _SettingsFile = GetDataPath(Settingsfile, ProductPath, True)
        DoTrace("Load Settingsfile: '" & _SettingsFile & "'")
        If IO.File.Exists(_SettingsFile) = False Then
            Throw New ArgumentException("Settingsfile was not found. Path:" & Settingsfile, "Settingsfile")
        End If

        ' The old document is dropped before parsing, so if IniData.Load returns Nothing the
        ' instance has no INI and the next line throws.
        If _ini Is Nothing = False Then
            _ini = Nothing
        End If

        _ini = IniData.Load(_SettingsFile)

        If _ini Is Nothing Then
            Throw New ArgumentException("Settings file was not found or can not read. Filename:'" & Settingsfile & "'", "Settingsfile")
        End If

        ' Template, HTML template, icon and client temp folders are resolved against the
        ' ProductPath argument, while program folders use ProgramProductPath.
        _TemplatePath = GetDataPath(_ini.Global("TemplatePath", "Templates"), ProductPath, True)
        DoTrace("TemplatePath: '" & _TemplatePath & "'")
        _ClientHtmlTemplatePath = GetDataPath(_ini.Global("ClientHtmlTemplates", "ClientHtmlTemplates"), ProductPath, True)
        ' A trailing backslash is added so callers can append a file name directly. For example,
        ' "...\ClientHtmlTemplates" becomes "...\ClientHtmlTemplates\".
        If _ClientHtmlTemplatePath.EndsWith("\") = False Then
            _ClientHtmlTemplatePath &= "\"
        End If
        DoTrace("ClientHtmlTemplatePath: '" & _ClientHtmlTemplatePath & "'")

        ' The default is a fresh Guid that is not saved, and text that does not parse falls back
        ' to another fresh Guid. In both cases the hash changes on every load unless the file
        ' holds a valid Guid.
        Dim ConnectionHash As String = _ini.Global("ConnectionHash", Guid.NewGuid.ToString("N"))
        Dim ConnectionGuid As Guid = Guid.NewGuid
        Try
            ConnectionGuid = New Guid(ConnectionHash)
        Catch

        End Try
        ' Copies only the first 8 of the Guid's 16 bytes, the length of _ConnectionHash.
        Buffer.BlockCopy(ConnectionGuid.ToByteArray, 0, _ConnectionHash, 0, _ConnectionHash.Length)

        _AppIconPath = GetDataPath(_ini.Global("AppIconPath", "AppIcons"), ProductPath, True)
        DoTrace("AppIconPath: '" & _AppIconPath & "'")

        _IconPath = GetDataPath(_ini.Global("IconPath", "Icons"), ProductPath, True)
        DoTrace("IconPath: '" & _IconPath & "'")

        _BinPath = GetDataPath(_ini.Global("BinPath", "bin"), ProgramProductPath, False)
        DoTrace("BinPath: '" & _BinPath & "'")

        ' IsIAM is true when a particular shared DLL exists in BinPath. It must be set here,
        ' because the name defaults and the License proxy section below depend on it. A later load
        ' never resets it to False.
        If File.Exists(System.IO.Path.Combine(_BinPath, "UBsaasShared.dll")) Then
            _IsIAM = True
        End If
        DoTrace("Is IAM: '" & _IsIAM & "'")
        _PlugInServiceDirectory = GetDataPath(_ini.Global("PlugInPath", "PlugInService"), ProgramProductPath, False)
        DoTrace("PlugInServiceDirectory: '" & _PlugInServiceDirectory & "'")

        _TokenTemplate = _ini.Global("TokenTemplate", "TokenMail.xml")
        _PasswordTemplate = _ini.Global("PasswordTemplate", "SendPassword.xml")


        ' Moves a value stored under the misspelled key "SmptServer" to "SmtpServer", removes the
        ' old key and saves, so the move happens only once.
        _SmtpServer = _ini.Global("SmptServer", "")
        If String.IsNullOrEmpty(_SmtpServer) = False Then
            _ini.Global("SmtpServer") = _SmtpServer
            _ini.Global.RemoveKey("SmptServer")
            _ini.Save()
        End If

        _SmtpServer = _ini.Global("SmtpServer", "localhost")
        ' Convert.ToInt32 throws on non-numeric text, which aborts Load at this point. The same
        ' holds for TokenLength, TokenUseTimeMinutes, LocalTestTimeOut and the License proxy port.
        _SmtpServerPort = Convert.ToInt32(_ini.Global("SmtpServerPort", "25"))
        _SmtpUsername = _ini.Global("SmtpUserName", "")
        _SupportEmail = _ini.Global("SupportEmail", "")
        _SupportPhone = _ini.Global("SupportPhone", "")
        _SupportMailTemplateFile = _ini.Global("SupportMailTemplateFile", "SupportMail.txt")
        ' A value that is not "true" or "false" disables the support form.
        If Boolean.TryParse(_ini.Global("SupportFormEnabled", "true"), _SupportFormEnabled) = False Then
            _SupportFormEnabled = False
        End If

        ' When DataSys is empty, a new Guid in "N" format (32 hex digits) is created, stored
        ' encrypted and saved. Otherwise the stored value is decrypted. Either way _SystemID ends
        ' up as plain text.
        _SystemID = _ini.Global("DataSys", "")
        If String.IsNullOrEmpty(_SystemID) Then
            _SystemID = Guid.NewGuid.ToString("N")
            _ini.Global("DataSys") = ValueDecode(_SystemID)
            _ini.Save()
        Else
            _SystemID = ValueEncoded(_SystemID)
        End If
        ' Throws if the decrypted text is not a Guid. For example, a value SetData cannot decrypt
        ' comes back as "" and stops Load here.
        _SystemID_Guid = New Guid(_SystemID)

        ' A plain-text user name is written back encrypted and saved, while the field keeps the
        ' plain text. An encrypted one is decrypted into the field. The SMTP password, database
        ' connect strings, proxy credentials and client pack password below follow the same
        ' pattern.
        If String.IsNullOrEmpty(_SmtpUsername) = False Then
            If IsEnctrypted(_SmtpUsername) = False Then
                _ini.Global("SmtpUserName") = ValueDecode(_SmtpUsername)
                _ini.Save()
            Else
                _SmtpUsername = ValueEncoded(_SmtpUsername)
            End If
        End If

        _SmtpPassword = _ini.Global("SmtpPassword", "")
        If String.IsNullOrEmpty(_SmtpPassword) = False Then
            If IsEnctrypted(_SmtpPassword) = False Then
                _ini.Global("SmtpPassword") = ValueDecode(_SmtpPassword)
                _ini.Save()
            Else
                _SmtpPassword = ValueEncoded(_SmtpPassword)
            End If
        End If

        _DefaultMailSender = _ini.Global("DefaultMailSender", "")
        _DefaultMailSenderName = _ini.Global("DefaultMailSenderName", "")

        If Boolean.TryParse(_ini.Global("SystemOffline", "false"), _SystemOffline) = False Then
            _SystemOffline = False
        End If

        ' A missing API key is generated as a Guid in "N" format and saved in plain text, so it
        ' stays the same on later loads.
        _APIKey = _ini.Global("APIKey", "")
        If String.IsNullOrEmpty(_APIKey) Then
            _APIKey = Guid.NewGuid.ToString("N")
            _ini.Global("APIKey") = _APIKey
            _ini.Save()
        End If

        ' IsOwnSys is set only when this fixed key holds exactly this fixed value. The comparison
        ' is ordinal and case-sensitive, and IsOwnSys is never reset to False by a later load.
        Dim UNIQUEID As String = _ini.Global("99F0D65D9B2E4218A56097E710C69D94", "")
        If String.IsNullOrEmpty(UNIQUEID) = False AndAlso UNIQUEID.Equals("83A847816C874A64B4B8B4FA4831C938") Then
            _IsOwnSys = True
        End If

        ' Only the exact text "1" enables API access. The INI default is "1", so a missing key
        ' enables it.
        If _ini.Global("APIAccess", "1") = "1" Then
            _APIAccess = True
        Else
            _APIAccess = False
        End If

        ' Only the defaults differ between the two editions. Explicit AppName, WebAdminName and
        ' WebUserName keys win in both cases.
        If IsIAM = False Then
            _AppName = _ini.Global("AppName", "UNIQUE Business for SaaS Server")
            _WebAdminName = _ini.Global("WebAdminName", "UNIQUE Business for SaaS Admin")
            _WebUserName = _ini.Global("WebUserName", "UNIQUE Business for SaaS Management")
        Else
            _AppName = _ini.Global("AppName", "UNIQUE Identity Access Management Server")
            _WebAdminName = _ini.Global("WebAdminName", "UNIQUE Identity Access Management Admin")
            _WebUserName = _ini.Global("WebUserName", "UNIQUE Identity Access Management")
        End If

        _UserPrefix = _ini.Global("UserPrefix", "IXRORIO")

        ' Clamped to 4..32. For example, 3 becomes 4, 40 becomes 32 and 10 stays 10. The
        ' TokenLength property then caps what callers see at 28.
        _TokenLength = Convert.ToInt32(_ini.Global("TokenLength", "8"))
        If _TokenLength <= 4 Then
            _TokenLength = 4
        ElseIf _TokenLength > 32 Then
            _TokenLength = 32
        End If

        ' Token lifetimes under 2 minutes are raised to 2.
        _TokenUseTimeMinutes = Convert.ToInt32(_ini.Global("TokenUseTimeMinutes", "15"))
        If _TokenUseTimeMinutes < 2 Then
            _TokenUseTimeMinutes = 2
        End If

        If _ini.Global("AllowTokenSystem", "1") = "1" Then
            _AllowTokenSystem = True
        Else
            _AllowTokenSystem = False
        End If


        ' Any value other than the exact text "1" selects Passwordless, including an empty value
        ' or "2".
        If _ini.Global("PasswordMode", "1") = "1" Then
            _PasswordMode = PasswordModes.Normal
        Else
            _PasswordMode = PasswordModes.Passwordless
        End If

        ' The default text depends on the current thread culture through GetText, so the same file
        ' can give a German or English LogonText.
        _LogonText = _ini("Logon")("LogonText", GetText("InputUserName"))
        _LogonSubText = _ini("Logon")("LogonSubText", "")
        _LogonLinkText = _ini("Logon")("LogonLinkText", "")
        _LogonLink = _ini("Logon")("LogonLink", "")

        _LocalTestUrl = _ini.Global("LocalTestUrl", "")
        _LocalResultKey = _ini.Global("LocalResultKey", "")
        _LocalTestTimeOut = Convert.ToInt32(_ini.Global("LocalTestTimeOut", "5000"))

        ' An unparsable version such as "abc" throws from the Version constructor and aborts Load,
        ' unlike the loader versions, which are wrapped in Try.
        Dim MinimalVersionText As String = _ini.Global("MinimalVersion", "1.0.0.0")
        If Not String.IsNullOrEmpty(MinimalVersionText) Then
            _MinimalVersion = New Version(MinimalVersionText)
        End If

        _ClientUpdateUrl = _ini.Global("ClientUpdateUrl", "http://www.ixrorio-ag.example")

        ' Reads the same Logon/LogonText key as LogonText, so both values are always equal after a
        ' load.
        _UserLogonhelpString = _ini("Logon")("LogonText", GetText("InputUserName"))

        If _ini.Global("DoLog", "1") = "1" Then
            _DoLog = True
        Else
            _DoLog = False
        End If


        ' An empty database connect string stops Load with an exception, so every later setting
        ' keeps its previous or initial value.
        _DBConnectstring = _ini("Database")("ConnectString", "")
        If String.IsNullOrEmpty(_DBConnectstring) Then
            Throw New Exception("Database ConnectString can not be empty")
        Else
            If Not String.IsNullOrEmpty(_DBConnectstring) Then
                If IsEnctrypted(_DBConnectstring) = False Then
                    _ini("Database")("ConnectString") = ValueDecode(_DBConnectstring)
                    _ini.Save()
                Else
                    _DBConnectstring = ValueEncoded(_DBConnectstring)
                End If
            End If
        End If

        ' Always SQLServer. The file does not select the database type.
        _DBType = DataBaseTypes.SQLServer

        _DBConnectstringAlternate = _ini("Database")("ConnectStringAlternate", "")
        If Not String.IsNullOrEmpty(_DBConnectstringAlternate) Then
            If IsEnctrypted(_DBConnectstringAlternate) = False Then
                _ini("Database")("ConnectStringAlternate") = ValueDecode(_DBConnectstringAlternate)
                _ini.Save()
            Else
                _DBConnectstringAlternate = ValueEncoded(_DBConnectstringAlternate)
            End If
        End If

        ' The section names "DataBase" and "Database" are written with different case. Matching
        ' them depends on IniData.
        If Boolean.TryParse(_ini("DataBase")("ConnectStringIsWebService", "false"), _DBConnectStringIsWebService) = False Then
            _DBConnectStringIsWebService = False
        End If

        ' A non-numeric timeout gives 0, not the INI default of 1000.
        If Integer.TryParse(_ini("DataBase")("DefaultConnectTimeOut", "1000"), _DBConnectTimeOut) = False Then
            _DBConnectTimeOut = 0
        End If

        ' Integer.TryParse writes directly into the enum field, so a value with bits outside the
        ' defined flags is accepted as it is.
        If Integer.TryParse(_ini("Web")("WebFlags", "1"), _WebFlag) = False Then
            _WebFlag = WebFlags.Default
        End If

        If Boolean.TryParse(_ini("Web")("WebHoricontIsLarge", "False"), _WebHoricontIsLarge) = False Then
            _WebHoricontIsLarge = False
        End If


        If Integer.TryParse(_ini("Web")("WebWidthSubstract", "0"), _WebWidthSubstract) = False Then
            _WebWidthSubstract = 0
        End If

        If Integer.TryParse(_ini("Web")("WebHeightSubstract", "0"), _WebHeightSubstract) = False Then
            _WebHeightSubstract = 0
        End If

        If Integer.TryParse(_ini("Web")("WebDoubleClickTime", "100"), _WebDoubleClickTime) = False Then
            _WebDoubleClickTime = 100
        End If

        ' An unparsable value disables URL login, although the INI default is "true".
        If Boolean.TryParse(_ini("Web")("WeAllowUrlLogin", "true"), _WeAllowUrlLogin) = False Then
            _WeAllowUrlLogin = False
        End If

        ' An unparsable AllowWebSockets turns WebSocket support off, while an unparsable
        ' WebSocketPort returns to 8080.
        If Boolean.TryParse(_ini("Server")("AllowWebSockets", "true"), _ServerAllowWebSocket) = False Then
            _ServerAllowWebSocket = False
        End If

        If Integer.TryParse(_ini("Server")("WebSocketPort", "8080"), _ServerWebSocketPort) = False Then
            _ServerWebSocketPort = 8080
        End If

        _ServerWebSocketAddress = _ini("Server")("SocketAddress", "")

        If Boolean.TryParse(_ini("Server")("LogOffBySessionTimeOut", "true"), _LogOffBySessionTimeOut) = False Then
            _LogOffBySessionTimeOut = True
        End If

        If Boolean.TryParse(_ini("Server")("LogOffBySessionClose", "true"), _LogOffBySessionClose) = False Then
            _LogOffBySessionClose = True
        End If

        If Integer.TryParse(_ini("Server")("UserPasswordMinLength", "6"), _UserPasswordMinLength) = False Then
            _UserPasswordMinLength = 6
        End If


        If Integer.TryParse(_ini("Server")("UserPasswordKomplexMode", "0"), _UserPasswordKomplexMode) = False Then
            _UserPasswordKomplexMode = PasswordKomplexModes.None
        End If

        If Integer.TryParse(_ini("Server")("UserPasswordWrongRetry", "3"), _UserPasswordWrongRetry) = False Then
            _UserPasswordWrongRetry = 3
        End If
        ' Negative retry counts are raised to 0, so the property never goes below zero.
        If _UserPasswordWrongRetry < 0 Then
            _UserPasswordWrongRetry = 0
        End If

        If Integer.TryParse(_ini("Server")("UserPasswordWrongLockMinutes", "30"), _UserPasswordWrongLockMinutes) = False Then
            _UserPasswordWrongLockMinutes = 30
        End If
        If _UserPasswordWrongLockMinutes < -1 Then
            _UserPasswordWrongLockMinutes = -1
        End If


        ' Rebuilt on each load, so per-language texts removed from the file disappear after a
        ' reload.
        _TextData = New Dictionary(Of String, String)

        Dim LanguageList As String = _ini.Global("Languages", "").Trim
        If Not String.IsNullOrEmpty(LanguageList) Then
            Dim allLanguages() As String
            ' Languages is a comma-separated list of ids, with empty entries dropped and each id
            ' trimmed. For "1031, 1033", the sections Language_1031 and Language_1033 are read,
            ' and a non-empty LogonText there is stored under "LogonText1031" and "LogonText1033".
            allLanguages = LanguageList.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim StringData As String = ""
            Dim strName As String
            For Each strName In allLanguages
                StringData = _ini("Language_" & strName.Trim())("LogonText", "")
                If Not String.IsNullOrEmpty(StringData) Then
                    _TextData("LogonText" & strName.Trim()) = StringData
                End If
                StringData = _ini("Language_" & strName.Trim())("LogonSubText", "")
                If Not String.IsNullOrEmpty(StringData) Then
                    _TextData("LogonSubText" & strName.Trim()) = StringData
                End If
                StringData = _ini("Language_" & strName.Trim())("LogonLinkText", "")
                If Not String.IsNullOrEmpty(StringData) Then
                    _TextData("LogonLinkText" & strName.Trim()) = StringData
                End If
                StringData = _ini("Language_" & strName.Trim())("LogonLink", "")
                If Not String.IsNullOrEmpty(StringData) Then
                    _TextData("LogonLink" & strName.Trim()) = StringData
                End If
            Next
        End If

        ' Menu sections MenuItem_1 to MenuItem_N are read, with N taken from AddMenuCount. If the
        ' count is not an integer or is 0, no menus are added.
        _AddMenus = New List(Of MenuItems)

        Dim MenuCount As Integer = 0
        If Integer.TryParse(_ini.Global("AddMenuCount", "0"), MenuCount) Then
            Dim MenuString As String = ""
            Dim lc As Integer
            For lc = 1 To MenuCount
                MenuString = _ini("MenuItem_" & lc)("SiteName", "")
                ' An item is added only if SiteName, ImageUrl, MenuText and MenuTextDesc are all
                ' non-empty. Otherwise the whole section is skipped and the remaining numbers are
                ' still read.
                If Not String.IsNullOrEmpty(MenuString) Then
                    Dim NewMenuItems As New MenuItems
                    NewMenuItems.SiteName = MenuString
                    MenuString = _ini("MenuItem_" & lc)("ImageUrl", "")
                    If Not String.IsNullOrEmpty(MenuString) Then
                        NewMenuItems.ImageUrl = MenuString
                        MenuString = _ini("MenuItem_" & lc)("MenuText", "")
                        If Not String.IsNullOrEmpty(MenuString) Then
                            NewMenuItems.MenuText = MenuString
                            MenuString = _ini("MenuItem_" & lc)("MenuTextDesc", "")
                            If Not String.IsNullOrEmpty(MenuString) Then
                                NewMenuItems.MenuSubText = MenuString
                                _AddMenus.Add(NewMenuItems)
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' The TryParse result is ignored. On failure TryParse sets its output to False, so an
        ' invalid value hides the system tab.
        Boolean.TryParse(_ini.Global("MenuShowSystemMenu", "true"), _WebMenuShowSystemTab)

        ' Proxy settings from the License section are read only when IsIAM is False. Otherwise the
        ' proxy properties keep whatever they held before.
        If IsIAM = False Then
            ProxyServer = _ini("License")("ProxyServer", "")
            ProxyServerPort = Convert.ToInt32(_ini("License")("ProxyServerPort", "80"))
            ProxyServerUser = _ini("License")("ProxyServerUser", "")
            ProxyServerPassword = _ini("License")("ProxyServerPassword", "")

            ' A prefixed ProxyServer is decrypted in memory, and a plain one is kept as read.
            ' Unlike the proxy user and password below, a plain value is not written back
            ' encrypted.
            If String.IsNullOrEmpty(ProxyServer) = False Then
                If IsEnctrypted(ProxyServer) Then
                    ProxyServer = ValueEncoded(ProxyServer)
                    _ini.Save()
                End If
            End If


            If String.IsNullOrEmpty(ProxyServerUser) = False Then
                If IsEnctrypted(ProxyServerUser) = False Then
                    _ini("License")("ProxyServerUser") = ValueDecode(ProxyServerUser)
                    _ini.Save()
                Else
                    ProxyServerUser = ValueEncoded(ProxyServerUser)
                End If
            End If
            If String.IsNullOrEmpty(ProxyServerPassword) = False Then
                If IsEnctrypted(ProxyServerPassword) = False Then
                    _ini("License")("ProxyServerPassword") = ValueDecode(ProxyServerPassword)
                    _ini.Save()
                Else
                    ProxyServerPassword = ValueEncoded(ProxyServerPassword)
                End If
            End If
        End If
        ' Generator, setup, base and message template folders are resolved against
        ' ProgramProductPath. The client temp folder uses the ProductPath argument.
        _ClientGeneratorPath = GetDataPath(_ini("Client")("GeneratorPath", "ClientGenerator"), ProgramProductPath, False)
        DoTrace("ClientGeneratorPath: '" & _ClientGeneratorPath & "'")
        _ClientSetupPath = GetDataPath(_ini("Client")("SetupPath", "Client"), ProgramProductPath, False)
        _ClientSetupBasePath = GetDataPath(_ini("Client")("BasePath", "ClientBase"), ProgramProductPath, False)
        DoTrace("ClientSetupPath: '" & _ClientSetupPath & "'")

        _MsgTemplatePath = GetDataPath(_ini("Client")("MsgTemplatePath", "MsgTemplate"), ProgramProductPath, False)
        _ClientTempPath = GetDataPath(_ini("Client")("TempPath", "ClientTemp"), ProductPath, True)
        DoTrace("ClientTempPath: '" & _ClientTempPath & "'")
        _ClientOutputfileName = _ini("Client")("OutputFileName", "PCSUIAM.exe")

        _ClientAccessUrl = _ini("Client")("AccessUrl", "https://" & System.Environment.MachineName & "/WebService/")
        _ClientAlternateAccessUrl = _ini("Client")("AlternateAccessUrl", "")
        _ClientWebAccessUrl = _ini("Client")("WebAccessUrl", "")
        If Boolean.TryParse(_ini("Client")("WriteUserData", "false"), _ClientWriteUserData) = False Then
            _ClientWriteUserData = False
        End If

        ' Only the pack password is encrypted in the file. The pack user name and domain are read
        ' in plain text.
        _ClientPackPassword = _ini("Client")("PackPassword", "")
        If Not String.IsNullOrEmpty(_ClientPackPassword) Then
            If IsEnctrypted(_ClientPackPassword) = False Then
                _ini("Client")("PackPassword") = ValueDecode(_ClientPackPassword)
                _ini.Save()
            Else
                _ClientPackPassword = ValueEncoded(_ClientPackPassword)
            End If
        End If

        _ClientPackUserName = _ini("Client")("PackUsername", "")
        _ClientPackDomain = _ini("Client")("PackDomain", "")

        ' Missing or non-numeric values give 60000.
        If Integer.TryParse(_ini("Client")("ClientAliveInterval", "60000"), _ClientAliveInterval) = False Then
            _ClientAliveInterval = 60000
        End If

        '----- Loader
        _SignExecCommand = _ini("Client")("SignExecCommand", "")
        _SignArguments = _ini("Client")("SignArguments", "")

        If Integer.TryParse(_ini("Client")("CleanTempPathDay", "1"), _CleanTempPathDay) = False Then
            _CleanTempPathDay = 1
        End If

        Dim VersionString As String = _ini("ClientLoader")("CurrentVersion", "2.0.0.0")
        Try
            _LoaderCurrentVersion = New Version(VersionString)
        Catch

        End Try

        VersionString = _ini("ClientLoader")("MinimalVersion", "1.0.0.0")
        Try
            _LoaderMinimalVersion = New Version(VersionString)
        Catch
        End Try

        If Boolean.TryParse(_ini("ClientLoader")("AllowAutoUpdateLoader", "true"), _LoaderAllowAutoUpdateLoader) = False Then
            _LoaderAllowAutoUpdateLoader = True
        End If

        If Boolean.TryParse(_ini("ClientLoader")("AllowAutoUpdateClient", "true"), _LoaderAllowAutoUpdateClient) = False Then
            _LoaderAllowAutoUpdateClient = True
        End If

        If Boolean.TryParse(_ini("ClientLoader")("AllowRunOnUpdateError", "true"), _LoaderAllowRunOnUpdateError) = False Then
            _LoaderAllowRunOnUpdateError = True
        End If

        ' If AskUserUpdate does not parse, the value becomes True, while a missing key gives the
        ' default "false".
        If Boolean.TryParse(_ini("ClientLoader")("AskUserUpdate", "false"), _LoaderAskUserUpdate) = False Then
            _LoaderAskUserUpdate = True
        End If


        ' Non-numeric text keeps the previous level, initially TraceLevel.Error. A number is cast
        ' to TraceLevel without checking its range.
        Try
            _LoaderDebugLevel = Convert.ToInt32(_ini("ClientLoader")("LoaderGlobalDebugLevel", "1"))
        Catch

        End Try

        _LoaderUpdateUrl = _ini("ClientLoader")("UpdateUrl", "")
        ' Must run after ClientAccessUrl has been read, since an empty UpdateUrl copies it.
        If String.IsNullOrEmpty(_LoaderUpdateUrl) Then
            _LoaderUpdateUrl = _ClientAccessUrl
        End If

        If Boolean.TryParse(_ini("ClientLoader")("UseLoader", "true"), _LoaderClientUse) = False Then
            _LoaderClientUse = True
        End If

        If Boolean.TryParse(_ini("ClientLoader")("UseLocalCache", "true"), _LoaderUseLocalCache) = False Then
            _LoaderUseLocalCache = True
        End If

        _LoaderExeName = _ini("ClientLoader")("ExeName", "BaasLoader.exe")

        ' The check is case-sensitive, so "Loader.EXE" becomes "Loader.EXE.exe".
        If _LoaderExeName.EndsWith(".exe") = False Then
            _LoaderExeName = _LoaderExeName & ".exe"
        End If

        _LoaderCompanyName = _ini("ClientLoader")("CompanyName", "IXRORIO AG")

        _LoaderExeTemplatePath = _ini("ClientLoader")("ExeTemplatePath", "")
        If String.IsNullOrEmpty(_LoaderExeTemplatePath) Then

            ' Uses the ClientSetupPath property, so it depends on _ClientSetupPath having been
            ' resolved earlier in this method.
            _LoaderExeTemplatePath = System.IO.Path.Combine(ClientSetupPath, "BSaaSLoader.exe")
        End If


        '----
        _PackerClientVersion = _ini("Client")("PackerClientVersion", "")
        _PackerClientDescription = _ini("Client")("PackerClientDescription", "")
        _PackerClientProductName = _ini("Client")("PackerClientProductName", "")
        _PackerClientCopyright = _ini("Client")("PackerClientCopyright", "")

        Dim DataCreate As String = _ini("Client")("PackerClientDateCreated", "")
        ' An empty or unparsable date falls back to 1 January 1970. Parsing uses the current
        ' culture.
        If String.IsNullOrEmpty(DataCreate) OrElse DateTime.TryParse(DataCreate, _PackerClientDateCreated) = False Then
            _PackerClientDateCreated = New Date(1970, 1, 1)
        End If

        _ExternalValidateItems = New List(Of ExternalValidate)
        Dim ExternalValidate As Integer = 0
        ' Reads ExternalValidation_1 to ExternalValidation_N, with N from ExternalValidationCount.
        ' An entry is added only when its DLL path resolves to an existing file and its name is
        ' non-empty.
        If Integer.TryParse(_ini.Global("ExternalValidationCount", "0"), ExternalValidate) Then
            Dim ValidateString As String = ""
            Dim lc As Integer
            For lc = 1 To ExternalValidate
                ValidateString = _ini("ExternalValidation_" & lc)("ExternalValidationDll", "")
                If Not String.IsNullOrEmpty(ValidateString) Then
                    Dim NewMenuItems As New ExternalValidate
                    NewMenuItems.ExternalValidationDll = GetDataPath(ValidateString, ProgramProductPath, False)
                    DoTrace("Load ExternalValidation DLL: '" & NewMenuItems.ExternalValidationDll & "'")
                    If File.Exists(NewMenuItems.ExternalValidationDll) Then
                        ValidateString = _ini("ExternalValidation_" & lc)("ExternalValidationName", "")
                        If Not String.IsNullOrEmpty(ValidateString) Then
                            NewMenuItems.ExternalValidationName = ValidateString
                            ValidateString = _ini("ExternalValidation_" & lc)("MustExternalValidate", "")
                            ' An empty MustExternalValidate leaves the structure default False,
                            ' and an unparsable one also gives False. Only "true" in any letter
                            ' case sets it.
                            If Not String.IsNullOrEmpty(ValidateString) AndAlso Boolean.TryParse(ValidateString, NewMenuItems.MustExternalValidate) = False Then
                                NewMenuItems.MustExternalValidate = False
                            End If
                            NewMenuItems.Index = lc
                            _ExternalValidateItems.Add(NewMenuItems)
                        End If
                    End If
                End If
            Next
        End If

        _ExternalTokenItems = New List(Of ExternalToken)
        Dim ExternalToken As Integer = 0
        ' Reads TokenValidation_1 to TokenValidation_N, with N from TokenValidationCount. A
        ' missing DLL is traced, and the entry is dropped.
        If Integer.TryParse(_ini.Global("TokenValidationCount", "0"), ExternalToken) Then
            Dim TokenString As String = ""
            Dim lc As Integer
            For lc = 1 To ExternalToken
                TokenString = _ini("TokenValidation_" & lc)("ExternalTokenDll", "")
                If Not String.IsNullOrEmpty(TokenString) Then
                    Dim NewMenuItems As New ExternalToken
                    NewMenuItems.ExternalTokenDll = GetDataPath(TokenString, ProgramProductPath, False)
                    DoTrace("Load ExternalToken DLL: '" & NewMenuItems.ExternalTokenDll & "'")
                    If File.Exists(NewMenuItems.ExternalTokenDll) Then
                        TokenString = _ini("TokenValidation_" & lc)("ExternalTokenName", "")
                        If Not String.IsNullOrEmpty(TokenString) Then
                            NewMenuItems.ExternalTokenName = TokenString
                            TokenString = _ini("TokenValidation_" & lc)("ExternalTokenID", "")
                            Try
                                ' The Guid constructor checks the ID format. An empty or malformed
                                ' ExternalTokenID throws, is traced and skips the entry, so every
                                ' stored ID parses as a Guid.
                                Dim Gid As New Guid(TokenString)
                                If Not String.IsNullOrEmpty(TokenString) Then
                                    NewMenuItems.ExternalTokenID = TokenString
                                    NewMenuItems.Index = lc
                                    _ExternalTokenItems.Add(NewMenuItems)
                                End If
                            Catch ex As Exception
                                DoTrace("!!ERROR TokenValidation Loading: '" & ex.ToString & "'")
                            End Try

                        End If
                    Else
                        DoTrace("!!ERROR ExternalToken DLL : '" & NewMenuItems.ExternalTokenDll & "' was not found")
                    End If

                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Resolves a configured path. Empty gives the common application-data folder joined with
    ''' ProductPath. Text without a colon is placed under that folder, so "Templates" with
    ''' ProductPath "Vendor\App\" gives "&lt;CommonApplicationData&gt;\Vendor\App\Templates". Text
    ''' with a colon, such as "E:\Data", is returned unchanged. UseShared does not change the
    ''' result.
    ''' </summary>
    Public Shared Function GetDataPath(SubPath As String, ProductPath As String, UseShared As Boolean) As String
        If String.IsNullOrEmpty(SubPath) Then
            Return System.IO.Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), ProductPath)
        ElseIf SubPath.IndexOf(":") = -1 Then
            Return System.IO.Path.Combine(System.IO.Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), ProductPath), SubPath)
        Else
            Return SubPath
        End If
    End Function

    Public Enum DataBaseTypes
        SQLServer = 1
        SQLCE = 2
    End Enum

    Public Enum PasswordModes
        Normal = 1
        Passwordless = 2
    End Enum

    ''' <summary>
    ''' Mode3UpperLetterNumber has the value 3, the sum of modes 1 and 2, and the INI stores the
    ''' integer directly.
    ''' </summary>
    Public Enum PasswordKomplexModes
        None = 0
        Mode1UpperLetter = 1
        Mode2Number = 2
        Mode3UpperLetterNumber = 3
    End Enum

    ''' <summary>
    ''' Filled only from a MenuItem_N section whose four keys are all non-empty. MenuTextDesc goes
    ''' into MenuSubText.
    ''' </summary>
    Public Structure MenuItems
        Public SiteName As String
        Public ImageUrl As String
        Public MenuText As String
        Public MenuSubText As String
    End Structure

    ''' <summary>
    ''' Settable from outside, but every Load that reads the License section overwrites it, since
    ''' the setters do not write to the INI.
    ''' </summary>
    Public Property ProxyServer As String
        Get
            Return _ProxyServer
        End Get
        Set(ByVal value As String)
            _ProxyServer = value
        End Set
    End Property

    Public Property ProxyServerPort As Integer
        Get
            Return _ProxyServerPort
        End Get
        Set(ByVal value As Integer)
            _ProxyServerPort = value
        End Set
    End Property

    Public Property ProxyServerUser As String
        Get
            Return _ProxyServerUser
        End Get
        Set(ByVal value As String)
            _ProxyServerUser = value
        End Set
    End Property

    Public Property ProxyServerPassword As String
        Get
            Return _ProxyServerPassword
        End Get
        Set(ByVal value As String)
            _ProxyServerPassword = value
        End Set
    End Property

    Private _ProxyServer As String
    Private _ProxyServerPort As Integer
    Private _ProxyServerUser As String
    Private _ProxyServerPassword As String


    Public ReadOnly Property AddMenus As List(Of MenuItems)
        Get
            Return _AddMenus
        End Get
    End Property

    Public ReadOnly Property AllowTokenSystem As Boolean
        Get
            Return _AllowTokenSystem
        End Get
    End Property

    Public ReadOnly Property IsIAM As Boolean
        Get
            Return _IsIAM
        End Get
    End Property

    ''' <summary>
    ''' Always 3. It reads no setting.
    ''' </summary>
    Public ReadOnly Property ComUser As Integer
        Get
            Return 3
        End Get
    End Property

    ''' <summary>
    ''' Returns the same flag as IsIAM.
    ''' </summary>
    Public ReadOnly Property IsComedition As Boolean
        Get
            Return _IsIAM
        End Get
    End Property

    Public ReadOnly Property AppIconPath As String
        Get
            Return _AppIconPath
        End Get
    End Property

    Public ReadOnly Property AppName As String
        Get
            Return _AppName
        End Get
    End Property


    Public ReadOnly Property SystemID As String
        Get
            Return _SystemID
        End Get
    End Property

    Public ReadOnly Property SystemID_Guid As Guid
        Get
            Return _SystemID_Guid
        End Get
    End Property

    Public ReadOnly Property ClientUpdateUrl As String
        Get
            Return _ClientUpdateUrl
        End Get
    End Property

    Public ReadOnly Property DBCEDataBasefile As String
        Get
            Return _DBCEDataBasefile
        End Get
    End Property

    Public ReadOnly Property SettingsFile As String
        Get
            Return _SettingsFile
        End Get
    End Property

    Public ReadOnly Property SmtpPassword As String
        Get
            Return _SmtpPassword
        End Get
    End Property

    Public ReadOnly Property SmtpUsername As String
        Get
            Return _SmtpUsername
        End Get
    End Property

    Public ReadOnly Property SupportEmail As String
        Get
            Return _SupportEmail
        End Get
    End Property

    Public ReadOnly Property SupportPhone As String
        Get
            Return _SupportPhone
        End Get
    End Property

    Public ReadOnly Property SupportMailTemplateFile As String
        Get
            Return _SupportMailTemplateFile
        End Get
    End Property


    Public ReadOnly Property SupportFormEnabled As Boolean
        Get
            Return _SupportFormEnabled
        End Get
    End Property

    Public ReadOnly Property SystemOffline As Boolean
        Get
            Return _SystemOffline
        End Get
    End Property

    Public ReadOnly Property UserLogonhelpString As String
        Get
            Return _UserLogonhelpString
        End Get
    End Property

    Public ReadOnly Property DBConnectstring As String
        Get
            Return _DBConnectstring
        End Get
    End Property

    Public ReadOnly Property DBConnectstringAlternate As String
        Get
            Return _DBConnectstringAlternate
        End Get
    End Property

    Public ReadOnly Property DBConnectStringIsWebService As Boolean
        Get
            Return _DBConnectStringIsWebService
        End Get
    End Property

    Public ReadOnly Property DBType As DataBaseTypes
        Get
            Return _DBType
        End Get
    End Property

    Public ReadOnly Property DBConnectTimeOut As Integer
        Get
            Return _DBConnectTimeOut
        End Get
    End Property

    Public ReadOnly Property DoLog As Boolean
        Get
            Return _DoLog
        End Get
    End Property

    Public ReadOnly Property IconPath As String
        Get
            Return _IconPath
        End Get
    End Property

    Public ReadOnly Property LocalResultKey As String
        Get
            Return _LocalResultKey
        End Get
    End Property

    Public ReadOnly Property LocalTestTimeOut As Integer
        Get
            Return _LocalTestTimeOut
        End Get
    End Property

    Public ReadOnly Property LocalTestUrl As String
        Get
            Return _LocalTestUrl
        End Get
    End Property

    Public ReadOnly Property LogonLink As String
        Get
            Return _LogonLink
        End Get
    End Property

    ''' <summary>
    ''' Looks up "LogonLink" followed by the id in the per-language texts and falls back to the
    ''' default LogonLink. For example, id 1031 uses the value from Language_1031 if one was loaded.
    ''' The other LanguageID overloads work the same way for their texts.
    ''' </summary>
    Public ReadOnly Property LogonLink(LanguageID As Integer) As String
        Get
            If _TextData.ContainsKey("LogonLink" & LanguageID) Then
                Return _TextData("LogonLink" & LanguageID)
            Else
                Return _LogonLink
            End If
        End Get
    End Property


    Public ReadOnly Property LogonLinkText As String
        Get
            Return _LogonLinkText
        End Get
    End Property


    Public ReadOnly Property LogonLinkText(LanguageID As Integer) As String
        Get
            If _TextData.ContainsKey("LogonLinkText" & LanguageID) Then
                Return _TextData("LogonLinkText" & LanguageID)
            Else
                Return _LogonLinkText
            End If
        End Get
    End Property


    Public ReadOnly Property LogonSubText As String
        Get
            Return _LogonSubText
        End Get
    End Property

    Public ReadOnly Property LogonText As String
        Get
            Return _LogonText
        End Get
    End Property

    Public ReadOnly Property LogonSubText(LanguageID As Integer) As String
        Get
            If _TextData.ContainsKey("LogonSubText" & LanguageID) Then
                Return _TextData("LogonSubText" & LanguageID)
            Else
                Return _LogonSubText
            End If
        End Get
    End Property


    Public ReadOnly Property LogonText(LanguageID As Integer) As String
        Get
            If _TextData.ContainsKey("LogonText" & LanguageID) Then
                Return _TextData("LogonText" & LanguageID)
            Else
                Return _LogonText
            End If
        End Get
    End Property

    Public ReadOnly Property MinimalVersion As Version
        Get
            Return _MinimalVersion
        End Get
    End Property


    Public ReadOnly Property PasswordMode As PasswordModes
        Get
            Return _PasswordMode
        End Get
    End Property

    Public ReadOnly Property SmtpServer As String
        Get
            Return _SmtpServer
        End Get
    End Property

    Public ReadOnly Property SmtpServerPort As Integer
        Get
            Return _SmtpServerPort
        End Get
    End Property

    Public ReadOnly Property ClientHtmlTemplatePath As String
        Get
            Return _ClientHtmlTemplatePath
        End Get
    End Property

    Public ReadOnly Property TemplatePath As String
        Get
            Return _TemplatePath
        End Get
    End Property

    ''' <summary>
    ''' Load allows values up to 32, but this getter caps the result at 28. A stored 30 is returned
    ''' as 28, while 10 is returned unchanged.
    ''' </summary>
    Public ReadOnly Property TokenLength As Integer
        Get
            If _TokenLength > 28 Then
                Return 28
            Else
                Return _TokenLength
            End If
        End Get
    End Property

    Public ReadOnly Property TokenTemplate As String
        Get
            Return _TokenTemplate
        End Get
    End Property

    Public ReadOnly Property PasswordTemplate As String
        Get
            Return _PasswordTemplate
        End Get
    End Property

    Public ReadOnly Property TokenUseTimeMinutes As Integer
        Get
            Return _TokenUseTimeMinutes
        End Get
    End Property

    Public ReadOnly Property UserPrefix As String
        Get
            Return _UserPrefix
        End Get
    End Property


#End Region


    ''' <summary>
    ''' Encrypts UTF-8 text with DESCryptoServiceProvider, whose defaults are CBC mode with PKCS7
    ''' padding, using a fixed key and IV, and returns the ciphertext as Base64. Empty input or any
    ''' exception gives "".
    ''' </summary>
    Private Function GetData(strText As String) As String
        Dim bytIV() As Byte = {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8}

        If String.IsNullOrEmpty(strText) = False Then
            Try
                Dim key() As Byte = {&H10, &H20, &H30, &H40, &H50, &H60, &H70, &H80}

                Dim InputbyteArray() As Byte = Encoding.UTF8.GetBytes(strText)
                If InputbyteArray.Length > 0 Then
                    Dim des As New DESCryptoServiceProvider
                    Using ms As New MemoryStream
                        Dim cs As New CryptoStream(ms, des.CreateEncryptor(key, bytIV), CryptoStreamMode.Write)
                        cs.Write(InputbyteArray, 0, InputbyteArray.Length)
                        ' FlushFinalBlock writes the last padded block into the memory stream.
                        ' Without it, ms.ToArray would miss the final block and SetData could not
                        ' decrypt the result.
                        cs.FlushFinalBlock()
                        Return Convert.ToBase64String(ms.ToArray())
                    End Using
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try

        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Reverses GetData: it decodes the Base64, decrypts with the same key and IV and reads the
    ''' bytes as UTF-8. Invalid Base64, a padding error or empty input returns "".
    ''' </summary>
    Private Function SetData(strText As String) As String
        Dim bytIV() As Byte = {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8}

        If String.IsNullOrEmpty(strText) = False Then
            Dim inputbyteArray(strText.Length) As Byte
            Try
                Dim key() As Byte = {&H10, &H20, &H30, &H40, &H50, &H60, &H70, &H80}

                Dim des As New DESCryptoServiceProvider
                ' Convert.FromBase64String throws on text that is not Base64, and the Catch below
                ' turns that into "".
                inputbyteArray = Convert.FromBase64String(strText)
                If inputbyteArray.Length > 0 Then
                    Using ms As New MemoryStream
                        Dim cs As New CryptoStream(ms, des.CreateDecryptor(key, bytIV), CryptoStreamMode.Write)
                        cs.Write(inputbyteArray, 0, inputbyteArray.Length)
                        cs.FlushFinalBlock()
                        Return Encoding.UTF8.GetString(ms.ToArray())
                    End Using
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try

        Else
            Return ""
        End If
    End Function

    Public ReadOnly Property WebUserName As String
        Get
            Return _WebUserName
        End Get
    End Property

    Public ReadOnly Property WebAdminName As String
        Get
            Return _WebAdminName
        End Get
    End Property


    ''' <summary>
    ''' Returns built-in text by key, ignoring letter case. With LCID 1031 it returns German text
    ''' and otherwise English. An unknown key returns "".
    ''' </summary>
    Private Function GetText(Key As String) As String
        Dim Value As String = ""

        Dim Lcid As Integer = Thread.CurrentThread.CurrentCulture.LCID
        If Lcid = 1031 Then
            Dim cText As String = Key.ToLower
            Select Case cText
                Case "InputUserName".ToLower : Value = "Bitte geben Sie Ihre Benutzerkennung ein."

            End Select
        Else
            Dim cText As String = Key.ToLower
            Select Case cText
                Case "InputUserName".ToLower : Value = "Please enter your user ID."

            End Select
        End If
        Return Value

    End Function

    ''' <summary>
    ''' Writes to the Trace listeners with a fixed tag so these lines can be filtered. Empty text
    ''' writes nothing.
    ''' </summary>
    Private Sub DoTrace(Text As String)
        If String.IsNullOrEmpty(Text) Then
            Return
        Else
            Trace.WriteLine("[UBSaaS Settings] " & Text)
        End If
    End Sub

    Private _SystemOffline As Boolean = False
    Private _AppName As String = ""
    Private _WebAdminName As String = ""
    Private _WebUserName As String = ""
    Private _UserLogonhelpString As String = ""
    Private _DBConnectstring As String = ""
    Private _DBCEDataBasefile As String = ""
    Private _DBConnectstringAlternate As String = ""
    Private _DBType As DataBaseTypes = DataBaseTypes.SQLServer
    Private _DBConnectTimeOut As Integer
    Private _DBConnectStringIsWebService As Boolean
    Private _ClientUpdateUrl As String = ""
    Private _DoLog As Boolean = False
    Private _IconPath As String = ""
    Private _BinPath As String = ""
End Class
