Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web
Imports TORBELIO.IAM.ServicePlugin.Interfaces
Imports TORBELIO.Terminal.IdentyInterface
Imports TORBELIO.Terminal.TerminalData
Imports TORBELIO.RDPWeb.RessourceData

' The members that the WebMapper parts call under other names than the ones they are written
' under in the other parts: each is pointed at the one that is assigned or written.
Partial Public Class WebMapper
    Implements System.Web.IHttpHandler

    ''' <summary>A handler instance holds the state of one request.</summary>
    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Private Const c_ClientSetupFile As String = "Setup"
    Private Const c_ClientInfoFile As String = "ClientInfo.ini"
    Private Const c_ClientSection_Version As String = "Version"
    Private Const c_ClientInfoFile_Value1 As String = "Version"
    Private Const c_ClientInfoFile_Fallback As String = "0.0.0.0"

    ''' <summary>The hidden strings (006 App.Scripts.StringTable).</summary>
    Private Shared Function ST(ByVal index As Integer) As String
        Return Global.App.Scripts.StringTable.GetString(index)
    End Function

#Region "State under other names"
    Private Shared ReadOnly Property SysConfig As TermSettings
        Get
            Return _Settings
        End Get
    End Property

    Friend Shared ReadOnly Property SettingsTerm As TermSettings
        Get
            Return _Settings
        End Get
    End Property

    Private Shared ReadOnly Property c_SaasServerName As String
        Get
            Return _ServerName
        End Get
    End Property

    Private ReadOnly Property _AccessMode As Integer
        Get
            Return _version
        End Get
    End Property

    Private ReadOnly Property ds_server As DataSet
        Get
            Return ds
        End Get
    End Property

    Private ReadOnly Property _IdentyConnectivity As List(Of ExternalValidateEntry)
        Get
            Return _ExternalValidateList
        End Get
    End Property

    Private ReadOnly Property _PlugInControll As Setup.ServiceLoader
        Get
            Return _ServiceLoader
        End Get
    End Property
#End Region

#Region "Result and request values"
    Private Sub Logger(ByVal retTxt As String, ByVal wert As Object)
        WriteDebugLog(retTxt, wert)
    End Sub

    Private Sub AddResultValue(ByVal retTxt As String, ByVal wert As Object)
        WriteDebugLog(retTxt, wert)
    End Sub

    Private Sub JsAdd(ByVal retTxt As String, ByVal wert As Object)
        WriteDebugLog(retTxt, wert)
    End Sub

    Private Sub WriteLogString(ByVal retTxt As String, ByVal wert As Object)
        WriteDebugLog(retTxt, wert)
    End Sub

    Private Function GetRequestValue(ByVal retTxt As String, ByVal defval As Object) As Object
        Return GetVal(retTxt, defval)
    End Function

    Private Function GetSessionValue(ByVal retTxt As String, ByVal defval As Object) As Object
        Return GetVal(retTxt, defval)
    End Function

    Private Function Encrypt(ByVal retTxt As String, ByVal defval As Object) As Object
        Return GetVal(retTxt, defval)
    End Function

    Private Sub ResultUserLogon(ByVal Message As String, ByVal UserID As Integer, ByVal Result As Integer)
        SimpleLog(Message, UserID, Result)
    End Sub
#End Region

#Region "Error log"
    Friend Shared Sub LogDB(ByVal UserId As Integer, ByVal EventMessage As String)
        WriteToEventLog(UserId, EventMessage)
    End Sub

    Private Shared Sub DbErrorLog(ByVal UserId As Integer, ByVal EventMessage As String)
        WriteToEventLog(UserId, EventMessage)
    End Sub

    Private Shared Sub UpdateError(ByVal UserId As Integer, ByVal EventMessage As String)
        WriteToEventLog(UserId, EventMessage)
    End Sub
#End Region

#Region "Token, texts, crypto"
    Private Enum PasswordURLs
        PasswordSend
        PasswordChange
    End Enum

    Private Function TokenEnabled(ByVal TokenSystem As String) As Boolean
        Return HasExternalToken(TokenSystem)
    End Function

    Private Function GetToken(ByVal TokenSystem As String) As ExternalTokenEntry
        Return GetExternalToken(TokenSystem)
    End Function

    Private Sub SaveToken2Files(ByVal User As TerminalUser, ByVal Token As String, ByVal lcid As Integer)
        SendPasswordNotify(User, Token, lcid)
    End Sub

    Private Shared Function FormatMsgBoxText(ByVal User As TerminalUser, ByVal Text As String) As String
        Return CStr(UserDataArgsTokenizer.SetArgsData(Text, User))
    End Function

    ''' <summary>The client's enciphered values (TextMaker).</summary>
    Private NotInheritable Class IAM
        Friend Shared Function Encrypt(ByVal Text As String) As String
            Return TextMaker.GetData(Text)
        End Function

        Friend Shared Function Decrypt(ByVal Text As String) As String
            Return TextMaker.SetData(Text)
        End Function
    End Class
#End Region

#Region "Denied texts (009)"
    Private Shared ReadOnly Property DeniedText_Code1091 As String
        Get
            Return SR.GetString("DeniedText_Code1091")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_Code1092 As String
        Get
            Return SR.GetString("DeniedText_Code1092")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_Code1093 As String
        Get
            Return SR.GetString("DeniedText_Code1093")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_Code1094 As String
        Get
            Return SR.GetString("DeniedText_Code1094")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_Code1095 As String
        Get
            Return SR.GetString("DeniedText_Code1095")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_Code1096 As String
        Get
            Return SR.GetString("DeniedText_Code1096")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_Deactive As String
        Get
            Return SR.GetString("DeniedText_Deactive")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_LogonNotAllowed As String
        Get
            Return SR.GetString("DeniedText_NotAllowed")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_NoServerFound As String
        Get
            Return SR.GetString("DeniedText_NoServerFound")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_NovalidateLicense As String
        Get
            Return SR.GetString("DeniedText_NovalidateLicense")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_TokenFail As String
        Get
            Return SR.GetString("DeniedText_TokenFail")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_TokenSystemError As String
        Get
            Return SR.GetString("DeniedText_TokenSystemError")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_TokenWrongData As String
        Get
            Return SR.GetString("DeniedText_TokenWrongData")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_Weekend As String
        Get
            Return SR.GetString("DeniedText_Weekend")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_WrongPass As String
        Get
            Return SR.GetString("DeniedText_WrongPass")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_WrongToken As String
        Get
            Return SR.GetString("DeniedText_WrongToken")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_WrongToken2 As String
        Get
            Return SR.GetString("DeniedText_WrongToken2")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_locked As String
        Get
            Return SR.GetString("DeniedText_locked")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_max_logon As String
        Get
            Return SR.GetString("DeniedText_max_logon")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_timeout As String
        Get
            Return SR.GetString("DeniedText_timeout")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_timeout_hour As String
        Get
            Return SR.GetString("DeniedText_timeout_hour")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_timestart As String
        Get
            Return SR.GetString("DeniedText_timestart")
        End Get
    End Property
    Private Shared ReadOnly Property DeniedText_timestart_hour As String
        Get
            Return SR.GetString("DeniedText_timestart_hour")
        End Get
    End Property
#End Region
End Class

''' <summary>
''' An identity plug-in entry: 002's AuthClass, with its settings read from the WebMapper's settings
''' (section "Setting" &amp; Index) instead of the portal's.
''' </summary>
Friend Class ExternalValidateEntry
    Inherits TORBELIO.RDPWeb.RDPInterface.UserAuth.AuthClass
    Implements IIdentyBase

    Public Shadows Property Setting(ByVal Key As String, ByVal DefaultValue As String) As String Implements IIdentyBase.Setting
        Get
            Return WebMapper.SettingsTerm.IntSetting(SR.GetString("SD_ITokenValidation_Setting_Prefix") & Index, Key, DefaultValue)
        End Get
        Set(ByVal value As String)
            WebMapper.SettingsTerm.IntSetting(SR.GetString("SD_ITokenValidation_Setting_Prefix") & Index, Key) = value
        End Set
    End Property
End Class

''' <summary>
''' A token plug-in entry: 002's TokenClass, with its settings read from the WebMapper's settings
''' (section "Token setting" &amp; Index) instead of the portal's.
''' </summary>
Friend Class ExternalTokenEntry
    Inherits TORBELIO.RDPWeb.RDPInterface.UserAuth.TokenClass
    Implements IIdentyBase

    Public Shadows Property Setting(ByVal Key As String, ByVal DefaultValue As String) As String Implements IIdentyBase.Setting
        Get
            Return WebMapper.SettingsTerm.IntSetting(SR.GetString("SD_ITokenValidation_TokenSetting_Prefix") & Index, Key, DefaultValue)
        End Get
        Set(ByVal value As String)
            WebMapper.SettingsTerm.IntSetting(SR.GetString("SD_ITokenValidation_TokenSetting_Prefix") & Index, Key) = value
        End Set
    End Property
End Class

''' <summary>
''' The licence record of a system that is no IAM system (TerminalCom "UserLogonWithDomain"):
''' the system it belongs to, its user numbers and whether it may run.
''' </summary>
<Serializable>
Friend Class TerminalLicenseData
    Public SystemID As String = ""
    Public UserNumbers As New List(Of String)
    Public IsRunning As Boolean

    Public Function SetStreamData(ByVal Data As Byte()) As Boolean
        Try
            Using ms As New MemoryStream(Data)
                Dim stored As TerminalLicenseData = CType(New BinaryFormatter().Deserialize(ms), TerminalLicenseData)
                SystemID = stored.SystemID
                UserNumbers = stored.UserNumbers
                IsRunning = stored.IsRunning
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetStreamData() As Byte()
        Using ms As New MemoryStream()
            Call New BinaryFormatter().Serialize(ms, Me)
            Return ms.ToArray()
        End Using
    End Function

    Public Overrides Function ToString() As String
        Return SystemID & " users:" & UserNumbers.Count & " running:" & IsRunning
    End Function
End Class

Namespace Setup
    ''' <summary>The service plug-ins of the plug-in folder (002's plug-in controller).</summary>
    Friend Class ServiceLoader
        Inherits TORBELIO.RDPWeb.RDPInterface.PluginHandler

        Public Sub New(ByVal PlugInPath As String)
            MyBase.New(PlugInPath)
        End Sub
    End Class

    ''' <summary>Hands a changed settings file on to the database connection.</summary>
    Friend NotInheritable Class SettingsNotifier
        Friend Shared Sub Notify()
            Connection.DefaultConnectionString = WebMapper.SettingsTerm.DBConnectstring
            Connection.AlternateConnectionString = WebMapper.SettingsTerm.DBConnectstringAlternate
            Connection.DefaultConnectTimeOut = WebMapper.SettingsTerm.DBConnectTimeOut
        End Sub
    End Class
End Namespace
