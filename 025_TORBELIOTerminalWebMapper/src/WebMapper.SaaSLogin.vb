' Builds the data a SaaS client receives when it first contacts the handler, as key/value pairs
' queued through JsAdd that name a client-side function (IamInfoLoad or IamLoginLoad) and the
' values it needs. LoadSaaSLogin compares the client version against the shared settings' minimum
' and sends either an update prompt or the full login setup, including password page addresses
' built by GetPasswordUrl. LoadSaaSParameters sends a maintenance message decoded from the
' TerminalCom payload. Every method here reads the shared mcEasySettings, so it must be assigned
' before any request reaches them.
Imports System.Web
Imports System.Web.SessionState
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text

Imports TORBELIO.Terminal.TerminalData
Imports TORBELIO.Terminal.TerminalData.Helper
Imports TORBELIO.MailTemplate
Imports TORBELIO.INI
Imports TORBELIO.Licensing.Runtime
Imports TORBELIO.Terminal.WebMapper.GatewayAccess_2_5_Import.ClientBase

Imports System.Data.SqlClient

''' <summary>
''' Die Web-Requests bearbeitende Klasse
''' </summary>
''' <remarks></remarks>
Partial Public Class WebMapper
    Implements System.Web.IHttpHandler

#Region "Declarations"
    ''' <summary>
    ''' Shared by all handler instances; WriteToEventLog stamps it on every error entry it writes.
    ''' </summary>
    Shared SaaSServer As String

#Region "Documentation"
    '
    ' Code type       General 
    ' Description     Classes 
#End Region
    Private Version As Integer

    ''' <summary>
    ''' Shared settings read by the login, password URL and version checks; a Nothing value makes
    ''' those methods throw.
    ''' </summary>
    Friend Shared mcEasySettings As TermSettings

#End Region

#Region "Implements System.Web.IHttpHandler"


#End Region

#Region "Protected Methods"

#End Region

#Region "Helper MEthods"
    Private Sub LoadSaaSParameters(ByVal SessionID As System.Guid, ByVal context As HttpContext, ByVal ComVersion As System.Version, ByVal MonitoringType As Integer, ByVal TermView As String, ByVal clientCom As TerminalCom)
        Dim strMessage As String

        Try

            Call (New TerminalLog() With { _
                .UserID = 0, _
                .Message = My.Resources.IAM_RegisterSaas & context.Request.ServerVariables("REMOTE_ADDR") & "!"}).Save()

        Catch ex As Exception
            ' A failed audit entry is recorded as an error and does not stop the maintenance
            ' message from being sent.
            WriteToEventLog(-1011, ex.ToString())
        End Try

        Call JsAdd("Function", "IamInfoLoad()")

        strMessage = ""
        ' A missing TerminalCom or an empty payload leaves the message empty so the default text
        ' below is used.
        If clientCom IsNot Nothing Then
            If clientCom.Data.Length > 0 Then
                strMessage = System.Text.Encoding.UTF8.GetString(clientCom.Data)
            End If
        End If

        ' Trim also treats a whitespace-only payload as empty.
        If String.IsNullOrEmpty(strMessage.Trim) Then
            strMessage = My.Resources.DeniedText_WartungsModus_DefaultText
        End If

        Call JsAdd(My.Resources.MaintModeMessage, strMessage)

    End Sub

    Private Sub LoadSaaSLogin(ByVal SessionID As System.Guid, ByVal context As HttpContext, ByVal ComVersion As System.Version, ByVal MonitoringType As Integer, ByVal TermView As String)

        Try

            Call (New TerminalLog() With { _
                .UserID = 0, _
                .Message = My.Resources.IAM_RegisterSaas & context.Request.ServerVariables("REMOTE_ADDR")}).Save()

        Catch ex As Exception
            WriteToEventLog(-1010, ex.ToString())
        End Try

        Dim sVersion As String = ""
        ' Mode 0 reads the version from the request, mode 1 from the session; any other mode
        ' leaves it empty, which skips the version check and approves the login.
        Select Case _AccessMode

            Case 0
                sVersion = context.Request(My.Resources.IAM_ClientVersion)

            Case 1
                sVersion = CStr(GetSessionValue(My.Resources.IAM_ClientVersion, ""))

        End Select


        ' Example: version "1.2.0" against a minimum of 1.3 gives a negative CompareTo and sends
        ' the update prompt with approval "false".
        If Not String.IsNullOrEmpty(sVersion) Then
            Try
                Dim MyVersion As System.Version = New System.Version(sVersion)

                If MyVersion.CompareTo(mcEasySettings.MinimalVersion) < 0 Then
                    Call JsAdd("Function", "IamLoginLoad()")
                    Call JsAdd(My.Resources.Login & My.Resources.Approve, "false")
                    Call JsAdd("UpdateText", My.Resources.ClientUpText)
                    Call JsAdd(My.Resources.IAM_UpdateUrl, mcEasySettings.ClientUpdateUrl)
                    Exit Sub
                End If
            Catch ex As Exception
                WriteToEventLog(-1011, ex.ToString())

                Call JsAdd("Function", "IamLoginLoad()")
                Call JsAdd(My.Resources.Login & My.Resources.Approve, "false")
                Call JsAdd("UpdateText", My.Resources.ClientUpText)
                Call JsAdd(My.Resources.IAM_UpdateUrl, mcEasySettings.ClientUpdateUrl)
                Exit Sub
            End Try
        End If

        ' Reached when no version was given or it is at least the minimum, so the login is
        ' approved.
        Call JsAdd("Function", "IamLoginLoad()")
        Call JsAdd(My.Resources.Login & My.Resources.Approve, "true")
        Call JsAdd(My.Resources.IAM_AppName, mcEasySettings.AppName)

        Call JsAdd(My.Resources.ID_Prefix, mcEasySettings.UserPrefix)
        Call JsAdd(My.Resources.PasswordMode, CType(mcEasySettings.PasswordMode, Integer).ToString)


        ' The texts and link are looked up by MonitoringType, so each monitoring type can show its
        ' own login wording.
        Call JsAdd(My.Resources.LoginText, mcEasySettings.LogonText(MonitoringType))
        Call JsAdd(My.Resources.SubLoginText, mcEasySettings.LogonSubText(MonitoringType))
        Call JsAdd(My.Resources.LoginLinkText, mcEasySettings.LogonLinkText(MonitoringType))
        Call JsAdd(My.Resources.LoginLink, mcEasySettings.LogonLink(MonitoringType))
        Call JsAdd(My.Resources.ChangePasswordAllowed, mcEasySettings.UserPasswordChange.ToString)
        Call JsAdd(My.Resources.SendPasswordAllowed, mcEasySettings.UserPasswordRequest.ToString)

        Call JsAdd(My.Resources.ChangePasswordUrl, GetPasswordUrl(PasswordURLs.PasswordChange))
        Call JsAdd(My.Resources.ResetPasswordUrl, GetPasswordUrl(PasswordURLs.PasswordSend))

        ' The edition hint is added only for an unlicensed IAM setup running the Com edition.
        If mcEasySettings.IsIAM AndAlso Not License.IsLicense AndAlso mcEasySettings.IsComedition Then
            Call JsAdd(My.Resources.ClientEditionLoadInfoText, My.Resources.ClientComEditionText)
        End If

    End Sub

    Private Function GetPasswordUrl(ByVal Type As PasswordURLs) As String


        Dim sUri As String = mcEasySettings.ClientWebAccessUrl
        If String.IsNullOrEmpty(sUri) Then
            sUri = mcEasySettings.ClientAccessUrl
            Dim MyUri As System.Uri = New System.Uri(sUri)
            sUri = MyUri.Scheme & "://" & MyUri.Authority & "/"
        End If

        ' Guarantees exactly one separator before the page name is appended.
        If Not sUri.EndsWith("/") Then
            sUri = sUri & "/"
        End If

        ' Any other PasswordURLs value returns just the base address.
        Select Case Type

            Case PasswordURLs.PasswordSend
                sUri = sUri & "pwdsend.aspx"

            Case PasswordURLs.PasswordChange
                sUri = sUri & "pwdchange.aspx"

        End Select

        Return sUri

    End Function

    Friend Shared Sub WriteToEventLog(ByVal UserId As Integer, ByVal EventMessage As String)
        Try

            If Not String.IsNullOrEmpty(EventMessage) Then

                If Not IsNumeric(UserId) Then Exit Sub

                ' The inner and outer handlers swallow every failure, so logging never raises an
                ' error into the caller.
                Try
                    Call (New TerminalLog() With { _
                    .EventID = TerminalLog.EventIDs.None, _
                    .EventType = TerminalLog.EventTypes.Error, _
                    .UserID = UserId, _
                    .SaaSServer = SaaSServer, _
                    .Message = EventMessage}).Save()
                Catch
                End Try
            End If

        Catch
        End Try
    End Sub
#End Region

End Class
