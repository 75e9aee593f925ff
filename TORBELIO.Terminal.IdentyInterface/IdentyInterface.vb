' The identity interface: implemented by the identity plug-ins (022, 023), loaded and called by
' 002 UserAuth and 025 WebMapper from the DLLs that the settings name.

''' <summary>Host side handed to a plug-in: its settings and navigation.</summary>
Public Interface IIdentyBase
    Property Setting(ByVal Key As String, ByVal DefaultValue As String) As String
    Sub NavigateToUrl(ByVal Url As String)
End Interface

''' <summary>Database access handed to a plug-in.</summary>
Public Interface ITerminalDBHandler
    Property CommandText() As String
    Property CommandType() As CommandType
    ReadOnly Property Prarameter() As System.Collections.Generic.Dictionary(Of String, Object)
    Function ExecuteNonQuery() As Integer
    Function ExecuteReader() As DataTable
    Function ExecuteScalar() As Object
    Function DBObjectExists(ByVal ObjectName As String, ByVal ObjectType As String) As Boolean
    Function DBFieldExists(ByVal TableName As String, ByVal FieldName As String) As Boolean
End Interface

''' <summary>The properties stored for the current user.</summary>
Public Interface ITerminalUserProperty
    Property UserProperty(ByVal Key As String, ByVal DefaultValue As Object) As Object
End Interface

''' <summary>A user validator (e.g. RADIUS).</summary>
Public Interface ITerminalIdenty
    Enum IdentyRetrunvals
        ResultSuccessful
        ResultFail
        ResultToken
        ResultError
        NotSupported
        PasswordExpirng
        AccessDenied
        CantChangedPassword
        PasswordChanged
    End Enum

    Enum AllowedClientDevice
        All
    End Enum

    Function Init(ByVal Ibase As IIdentyBase, ByVal DB As ITerminalDBHandler) As Boolean
    Function ValidateUser(ByVal UserProperty As ITerminalUserProperty, ByVal Username As String, ByVal Password As String, ByVal UserData As String) As IdentyRetrunvals
    Function ChangeUserPassword(ByVal UserProperty As ITerminalUserProperty, ByVal Username As String, ByVal OldPassword As String, ByVal Password As String, ByVal UserData As String) As IdentyRetrunvals
    ReadOnly Property SupportsPasswordChanged() As Boolean
    ReadOnly Property UsedDomainName() As String
    ReadOnly Property CurrentUserID() As Integer
    Sub UserLogon(ByVal UserProperty As ITerminalUserProperty, ByVal UserID As Integer, ByVal UserData As String)
    Sub UserLogoff(ByVal UserProperty As ITerminalUserProperty, ByVal UserID As Integer, ByVal UserData As String)
    Sub UserSessionStarts(ByVal UserProperty As ITerminalUserProperty, ByVal UserID As Integer, ByVal AccessListID As Integer, ByVal UserData As String)
    Sub UserSessionEnds(ByVal UserProperty As ITerminalUserProperty, ByVal UserID As Integer, ByVal AccessListID As Integer, ByVal UserData As String)
    Function GetWebControl() As IdentyWebControl
    Function GetWebAdminControl() As IdentyAdminControl
End Interface

''' <summary>A token (second factor) validator.</summary>
Public Interface ITerminalTokenValidation
    Enum TokenRetrunvals
        ResultSuccessful
        ResultFail
        ResultToken
        ResultError
    End Enum

    Enum TokenTexts
        IdentityName
        TextTitle
        TextDescription
        TextLabel
        TextIntput
        TextDenied
        TokenMinLength
        TokenMaxLength
        ContainerTitle
        InputTitle
        InputEmptyText
        InputMinimumLengthText
        InputMaximumLengthText
        QRTitle
        QRText
        QRText2
        OkScreenToken
        OkMobileToken
        PromptMobileaddres
        PromptMobileContinue
        CaptionGeneric
        CaptionMobile
        CaptionScreen
    End Enum

    Function Init(ByVal Ibase As IIdentyBase, ByVal DB As ITerminalDBHandler) As Boolean
    ReadOnly Property ID() As Guid
    Function GenerateToken(ByVal SessionID As Guid, ByVal UserProperty As ITerminalUserProperty, ByVal UserSetupID As Guid, ByVal Username As String, ByVal Password As String, ByVal UserData As String) As Boolean
    Function ValidateToken(ByVal SessionID As Guid, ByVal UserProperty As ITerminalUserProperty, ByVal UserSetupID As Guid, ByVal Username As String, ByVal Password As String, ByVal Token As String, ByVal UserData As String) As TokenRetrunvals
    Function TokenText(ByVal SessionID As Guid, ByVal Text As TokenTexts, ByVal LCID As Integer) As String
    Function TokenQRPng(ByVal SessionID As Guid) As Byte()
    Function TokenMinLength(ByVal SessionID As Guid) As Integer
    Function TokenMaxLength(ByVal SessionID As Guid) As Integer
    Function GetWebControl() As IdentyWebControl
    Function GetWebAdminControl() As IdentyAdminControl
End Interface

''' <summary>Called by a token web control with the code the user entered; True when the logon succeeded.</summary>
Public Delegate Function ProcessLogonToken(ByVal Sender As Object, ByVal Token As String) As Boolean

''' <summary>A plug-in's control shown in the login page's token step.</summary>
Public MustInherit Class IdentyWebControl
    Inherits System.Web.UI.Control

    Public Sub New(ByVal TerminalToken As ITerminalTokenValidation)
        Tokenvalidation = TerminalToken
    End Sub

    Public ReadOnly Property Tokenvalidation() As ITerminalTokenValidation
    Public Property TerminalBase() As IIdentyBase
    Public Property DB() As ITerminalDBHandler
    Public Property UserProperty() As ITerminalUserProperty
    Public Property LCID() As Integer
    Public Property UserID() As Integer
    Public Property SessionID() As Guid
    Public Property Username() As String
    Public Property UserSetupID() As Guid
    Public ProcessLogonTokenHandler As ProcessLogonToken

    Public MustOverride ReadOnly Property ErrorText() As String
    Public MustOverride Function LoadData() As Boolean
    Public MustOverride Function SaveData() As Boolean
End Class

''' <summary>A plug-in's control shown in the user administration.</summary>
Public MustInherit Class IdentyAdminControl
    Inherits System.Web.UI.Control

    Public MustOverride Property TerminalBase() As IIdentyBase
    Public MustOverride Property DB() As ITerminalDBHandler
    Public MustOverride Property UserProperty() As ITerminalUserProperty
    Public MustOverride Property LCID() As Integer
    Public MustOverride Property UserID() As Integer
    Public MustOverride ReadOnly Property ErrorText() As String
    Public MustOverride Function LoadData() As Boolean
    Public MustOverride Function NewData() As Boolean
    Public MustOverride Function SaveData() As Boolean
End Class
