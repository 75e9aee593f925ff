Imports TORBELIO.RDPWeb.RessourceData
Namespace Pages
Public Class Page_Login
    Inherits IXRORIOPage
    Implements Terminal.IdentyInterface.IIdentyBase

    Protected TxtLogonDesc As TORBELIO.RDPWeb.RDPInterface.TxtCtrl
    Protected TxtCtrlTitle As TORBELIO.RDPWeb.RDPInterface.TxtCtrl
    Protected TxtCtrlDesc As TORBELIO.RDPWeb.RDPInterface.TxtCtrl
    Protected TxtCtrlPassword As TORBELIO.RDPWeb.RDPInterface.TxtCtrl
    Protected ErrorTextTitle As TORBELIO.RDPWeb.RDPInterface.TxtCtrl
    Protected ErrorTextDesc As System.Web.UI.WebControls.Literal
    Protected TxtCtrlErrorToken As TORBELIO.RDPWeb.RDPInterface.TxtCtrl
    Protected WithEvents TxtUserName As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents CheckStayLogon As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents LogonButton As System.Web.UI.WebControls.Button
    Protected TxtUserNameError As TORBELIO.RDPWeb.RDPInterface.TxtCtrl
    Protected TxtPasswordError As TORBELIO.RDPWeb.RDPInterface.TxtCtrl
    Protected PasswordLabel As System.Web.UI.WebControls.Label
    Protected ErrorText As TORBELIO.RDPWeb.RDPInterface.RDPPanel
    Protected PanelPasswordInput As TORBELIO.RDPWeb.RDPInterface.RDPPanel
    Protected RDPPanelToken As TORBELIO.RDPWeb.RDPInterface.RDPPanel
    Protected RDPPanelTockenControl As RDPPanel
    Protected WithEvents TxtToken As System.Web.UI.WebControls.TextBox
    Protected WithEvents TokenButton As Global.System.Web.UI.WebControls.Button
    Protected WithEvents TokenCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents TokenWebControl As Terminal.IdentyInterface.IdentyWebControl
    Protected WithEvents TxtCtrlTxtToken As TxtCtrl

    ''' <summary>
    ''' Resource prefix of the settings section used by Setting. It is read once per page instance,
    ''' and the token worker's Index is appended to it.
    ''' </summary>
    Private ReadOnly SectionName As String = SR.GetString("SD_ITokenValidation_TokenSetting_Prefix")
    Private _IsTokenSystem As Boolean = False
    ''' <summary>
    ''' Set only by TokenSwitch when a token worker exists and cleared when none exists. While it is
    ''' Nothing, Setting reads return "" and writes are ignored.
    ''' </summary>
    Private TokenWebData As TokenWeb = Nothing

    ''' <summary>
    ''' Set by TokenSwitch: True when the logged-on user has a non-empty TokenSystem, False
    ''' otherwise.
    ''' </summary>
    Public Property [IsTokenSystem]() As Boolean
        Get
            Return _IsTokenSystem
        End Get
        Set(ByVal Value As Boolean)
            _IsTokenSystem = Value
        End Set
    End Property


    ''' <summary>
    ''' Part of IIdentyBase, so the token web control can send the browser elsewhere. An empty or
    ''' null URL does nothing. Passing True ends the current response after the redirect.
    ''' </summary>
    Public Sub NavigateToUrl(ByVal Url As String) Implements Terminal.IdentyInterface.IIdentyBase.NavigateToUrl
        If Not String.IsNullOrEmpty(Url) Then
            Response.Redirect(Url, True)
        End If
    End Sub

    ''' <summary>
    ''' Setting from the System
    ''' </summary>
    Public Property Setting(ByVal Key As String, ByVal DefaultValue As String) As String Implements Terminal.IdentyInterface.IIdentyBase.Setting
        Get
            ' Reads from the section named by SectionName followed by the worker index, so index 2
            ' reads section SectionName & "2". A missing worker, an empty key or a Nothing default
            ' gives "" instead of DefaultValue.
            If Not IsNothing(TokenWebData) AndAlso Not String.IsNullOrEmpty(Key) AndAlso Not IsNothing(DefaultValue) Then
                Return TermSettings.IntSetting(SectionName & TokenWebData.Index, Key, DefaultValue)
            End If
            Return ""
        End Get
        Set(ByVal value As String)
            ' Each accepted write is saved at once. A failure in TermSettings.Save is rethrown to
            ' the caller after the in-memory value has already changed.
            If Not IsNothing(TokenWebData) AndAlso Not String.IsNullOrEmpty(Key) AndAlso Not IsNothing(value) Then
                TermSettings.IntSetting(SectionName & TokenWebData.Index, Key) = value
                Try
                    TermSettings.Save()
                Catch ex As Exception
                    Throw

                End Try
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fills the page and master titles, the logon description argument and the button captions
    ''' from the resource strings for the current language.
    ''' </summary>
    Public Overrides Sub LanguageChanged(ByVal LCID As Integer)

        If IsMasterPage Then
            MasterPage.PageTitle = SR.GetString("LoginTitle") & " " & TermSettings.AppName
            MasterPage.Title = TermSettings.AppName
        End If

        TxtLogonDesc.AddArgument(TermSettings.AppName)
        PasswordLabel.Text = SR.GetStringHtml("LoginPasswordDescriptionText")
        LogonButton.Text = SR.GetString("LoginButtonLogonText")
        TokenButton.Text = SR.GetString("LoginButtonTokenText")
        TokenCancel.Text = SR.GetString("LoginButtonCancelText")
    End Sub

    ''' <summary>
    ''' Runs on every request, postbacks included. When TerminalCom.Create returns an object for
    ''' this state and system, the terminal counts as locked: every input panel is hidden and the
    ''' lock message is shown. Otherwise the focus script is registered and TokenSwitch picks either
    ''' the password form or the token step.
    ''' </summary>
    Private Sub Page_Load1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LanguageChanged()

        Dim CS As System.Web.UI.ClientScriptManager = Me.Page.ClientScript
        Dim sb As New System.Text.StringBuilder

        Dim ter = Terminal.TerminalData.TerminalCom.Create(VELDATECMasterPage.StateID, TermSettings.SystemID_Guid)
        If Not IsNothing(ter) Then
            ' The lock object's Data bytes are read as UTF-8 and used as the description. Data
            ' that is empty or only whitespace falls back to the generic resource text.
            Dim Text As String = System.Text.Encoding.UTF8.GetString(ter.Data)
            If String.IsNullOrEmpty(Text.Trim) Then Text = SR.GetString("LoginTextSystemLocked")
            PanelPasswordInput.Visible = False
            RDPPanelToken.Visible = False
            RDPPanelTockenControl.Visible = False
            TxtCtrlDesc.DirectText = Text
            TxtCtrlTitle.DirectText = SR.GetString("LoginTextTitleSystemLocked")
            NoShowPasswordSend = True
            ErrorText.Visible = False
        Else


            ' The include is registered under the key "SetFocus.js" at most once per page type.
            ' The script text is passed through GlobalFunc.ToBase64JavaScript instead of being
            ' given a file URL.
            If Not CS.IsClientScriptIncludeRegistered(Me.GetType, "SetFocus.js") Then
                sb.AppendLine("document.getElementById('" & TxtPassword.ClientID & "').focus();")
                sb.AppendLine("document.getElementById('" & PasswordLabel.ClientID & "').focus();")

                ' UserPrefix.Length is used as a Boolean here, so any non-empty prefix adds a
                ' focus call for an element whose id is the upper-cased prefix.
                If TermSettings.UserPrefix.Length Then
                    sb.AppendLine("document.getElementById('" & TermSettings.UserPrefix.ToUpper & "').focus();")
                Else
                    sb.AppendLine("")
                End If

                CS.RegisterClientScriptInclude(Me.GetType, "SetFocus.js", GlobalFunc.ToBase64JavaScript(sb.ToString))
            End If

            TokenSwitch()
        End If
    End Sub

    ''' <summary>
    ''' Prepares the plugin's web control before TokenSwitch adds it to the page. It gets a unique
    ''' ID from the external token id, the current thread's LCID, this page as its IIdentyBase host
    ''' and a new data mapper shared with TokenWebData. It always returns True.
    ''' </summary>
    Private Function SetTokenControl(ByVal TokenData As UserAuth.TokenClass)
        TokenWebData.TokenWebControl.ID = "TokenCtrl" & TokenData.ExternalTokenID
        TokenWebData.TokenWebControl.LCID = System.Threading.Thread.CurrentThread.CurrentCulture.LCID
        TokenWebData.TokenWebControl.UserID = MasterPage.UserAuth.WaittokenUserID
        TokenWebData.TokenWebControl.TerminalBase = Me
        ' User properties are loaded only for a positive waiting-token user id. With zero,
        ' UserProperty keeps whatever the control already had.
        If TokenWebData.TokenWebControl.UserID > 0 Then
            TokenWebData.TokenWebControl.UserProperty = New UserAuth.UserPropertyMapper(Terminal.TerminalData.TerminalUser.Create(TokenWebData.TokenWebControl.UserID))
        End If
        TokenWebData.DB = New UserAuth.DataHandlerMapper
        TokenWebData.TokenWebControl.DB = TokenWebData.DB
        Return True
    End Function

    ''' <summary>
    ''' Switches between the two logon steps. With Waittoken 0 it shows the password form and
    ''' returns early, so no countdown script is registered. With Waittoken non-zero the password
    ''' form is hidden and the token step is set up from the current token worker, if one exists.
    ''' </summary>
    Private Sub TokenSwitch()
        If IsMasterPage Then

            If MasterPage.UserAuth.Waittoken = 0 Then
                PanelPasswordInput.Visible = True
                TxtCtrlDesc.Visible = True
                RDPPanelToken.Visible = False
                RDPPanelTockenControl.Visible = False
                TxtCtrlTitle.Key = "LoginTextTitle"
                TxtCtrlDesc.Key = "LoginTextDescription"
                Return
            Else
                ' Texts are cleared first so that nothing from the password step stays visible
                ' when the worker branch below sets no text.
                TxtCtrlTitle.DirectText = ""
                TxtCtrlDesc.DirectText = ""
                TxtCtrlTxtToken.DirectText = ""
                PanelPasswordInput.Visible = False
                TxtCtrlDesc.Visible = False
                RDPPanelToken.Visible = True
                If Not String.IsNullOrEmpty(MasterPage.UserAuth.LogonUserData.TokenSystem) Then
                    IsTokenSystem = True
                    If Not IsNothing(MasterPage.UserAuth.CurrentTokenWorker) Then
                        ' The worker's title, description and label texts are asked for per
                        ' session and per culture, so the plugin can localise them.
                        Dim SessionID As Guid = New Guid(MasterPage.UserAuth.CurrentSession.InternalSessionID)
                        Dim LCID As Integer = Globalization.CultureInfo.CurrentCulture.LCID
                        TxtCtrlTitle.DirectText = MasterPage.UserAuth.CurrentTokenWorker.Worker.TokenText(SessionID, Terminal.IdentyInterface.ITerminalTokenValidation.TokenTexts.TextTitle, LCID)
                        TxtCtrlDesc.DirectText = MasterPage.UserAuth.CurrentTokenWorker.Worker.TokenText(SessionID, Terminal.IdentyInterface.ITerminalTokenValidation.TokenTexts.TextDescription, LCID)
                        TxtCtrlTxtToken.DirectText = MasterPage.UserAuth.CurrentTokenWorker.Worker.TokenText(SessionID, Terminal.IdentyInterface.ITerminalTokenValidation.TokenTexts.TextLabel, LCID)
                        TokenWebData = New TokenWeb
                        TokenWebData.TokenPlugin = MasterPage.UserAuth.CurrentTokenWorker.Worker
                        TokenWebData.Index = MasterPage.UserAuth.CurrentTokenWorker.Index
                        TokenWebData.TokenWebControl = MasterPage.UserAuth.CurrentTokenWorker.Worker.GetWebControl

                        ' A plugin that supplies its own web control replaces the built-in token
                        ' text box panel: RDPPanelToken is hidden and the control is hosted in
                        ' RDPPanelTockenControl. Without a control, the plain TxtToken entry and
                        ' TokenButton remain.
                        If Not IsNothing(TokenWebData.TokenWebControl) Then
                            If SetTokenControl(MasterPage.UserAuth.CurrentTokenWorker) Then
                                RDPPanelTockenControl.Visible = True
                                ' The control reports a token through LogonToken. UserID set here
                                ' replaces the waiting-token id that SetTokenControl used.
                                TokenWebData.TokenWebControl.ProcessLogonTokenHandler = AddressOf LogonToken
                                TokenWebData.TokenWebControl.UserID = MasterPage.UserAuth.LogonUserData.ID
                                TokenWebData.TokenWebControl.SessionID = SessionID
                                TokenWebData.TokenWebControl.Username = MasterPage.UserAuth.UserName
                                TokenWebData.TokenWebControl.UserSetupID = MasterPage.UserAuth.LogonUserData.SetupID
                                ' Clearing first keeps exactly one token control in the panel when
                                ' TokenSwitch runs more than once in a request, for example from
                                ' Page_Load1 and again from Logon.
                                RDPPanelTockenControl.Controls.Clear()
                                RDPPanelTockenControl.Controls.Add(TokenWebData.TokenWebControl)
                                Dim Test As Boolean = TokenWebData.TokenWebControl.LoadData
                            End If
                            RDPPanelToken.Visible = False
                        End If
                    Else
                        TxtCtrlTitle.DirectText = ""
                        TxtCtrlDesc.DirectText = ""
                        TxtCtrlTxtToken.DirectText = ""
                        ' A token is required but no worker is loaded. Keys are set after the
                        ' direct texts are cleared so that the resource texts are shown.
                        TxtCtrlTitle.Key = "LoginTextNoTokenWorkerTitle"
                        TxtCtrlDesc.Key = "LoginTextNoTokenWorkerDesc"
                        TokenWebData = Nothing
                    End If
                Else
                    IsTokenSystem = False
                    TxtCtrlTitle.Key = "LoginTextNoTokenWorkerTitle"
                    TxtCtrlDesc.Key = "LoginTextNoTokenWorkerDesc"
                End If
            End If

            Dim CS As System.Web.UI.ClientScriptManager = Me.Page.ClientScript
            Dim sb As New System.Text.StringBuilder

            If Not CS.IsClientScriptIncludeRegistered(Me.GetType, "SetFocusToken.js") Then
                sb.AppendLine("<!--")
                sb.AppendLine("")
                ' Time left before the waiting token expires, added only as an HTML comment.
                ' Example: Datetoke 10:00, TokenUseTimeMinutes 5, now 10:02:30 gives 2 min 30 s,
                ' so "Minuten 2" and "Sekunden 30" are written. Minutes is the minutes component,
                ' so 30 seconds past expiry gives Minutes 0 and takes the else branch.
                Dim TokenExpired As TimeSpan = MasterPage.UserAuth.Datetoke.AddMinutes(TermSettings.TokenUseTimeMinutes).Subtract(Date.Now)

                If TokenExpired.Minutes < 0 Then
                    sb.AppendLine("// ")
                    sb.AppendLine("")
                Else
                    sb.AppendLine("// Minuten " & TokenExpired.Minutes & "</br>")
                    sb.AppendLine("// Sekunden " & TokenExpired.Seconds & "</br>")
                End If
                sb.AppendLine("-->")
                CS.RegisterClientScriptBlock(Me.GetType, "SetFocusToken.js", sb.ToString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only on the first, non-postback request. With URL login allowed, a "win" query value
    ''' logs on at once with it as user name and "pw" as password, defaulting to an empty password.
    ''' </summary>
    Private Sub Page_LoadNotPostBack(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadNotPostBack
        If TermSettings.WeAllowUrlLogin Then
            If Not String.IsNullOrEmpty(Request("win")) Then
                Dim usrname As String = Request("win")
                Dim pw As String = ""
                If Not String.IsNullOrEmpty(Request("pw")) Then pw = Request("pw")
                Logon(usrname, pw)
            End If
        End If
    End Sub

    Private Sub LogonButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LogonButton.Click
        Logon(TxtUserName.Text, TxtPassword.Text)
    End Sub


    ''' <summary>
    ''' Shared by the button and URL logon. The text boxes are synced first so that checks and
    ''' errors refer to the values actually used. Styles and error classes are reset so that earlier
    ''' failures do not persist.
    ''' </summary>
    Private Sub Logon(ByVal Username As String, ByVal Passwort As String)
        If TxtPassword.Text <> Passwort Then TxtPassword.Text = Passwort
        If TxtUserName.Text <> Username Then TxtUserName.Text = Username

        Dim Ok As Boolean = True
        PasswordLabel.Style.Clear()
        TxtPassword.Style.Clear()
        TxtUserNameError.CssClass = "TextDefault"
        TxtPasswordError.CssClass = "TextDefault"


        ' An empty or whitespace-only user name stops here, so the later checks and their messages
        ' are not reached.
        If String.IsNullOrEmpty(TxtUserName.Text) OrElse TxtUserName.Text.Trim.Length = 0 Then
            TxtUserNameError.CssClass = "TextError"
            TxtUserNameError.Key = "LoginErrorUserTooShort"
            Ok = False
        End If

        If Not Ok Then Exit Sub

        ' A user name that starts with UserPrefix, compared case-insensitively, hides the password
        ' label and box.
        If Not String.IsNullOrEmpty(TermSettings.UserPrefix) AndAlso TxtUserName.Text.StartsWith(TermSettings.UserPrefix, StringComparison.OrdinalIgnoreCase) Then
            PasswordLabel.Style.Add("display", "none")
            TxtPassword.Style.Add("display", "none")
        End If

        ' Both the user name and password checks run, so both fields can be marked in one attempt.
        If GlobalFunc.CheckForSQLInjection(TxtUserName.Text) Then
            TxtUserNameError.CssClass = "TextError"
            TxtUserNameError.Key = "LoginErrorCharacterError"
            Ok = False
        End If

        If GlobalFunc.CheckForSQLInjection(TxtPassword.Text) Then
            TxtPasswordError.CssClass = "TextError"
            TxtPasswordError.Key = "LoginErrorCharacterError"
            Ok = False
        End If


        If Ok Then
            If IsMasterPage Then
                ' The retry count and lock minutes from settings are passed on. On failure, the
                ' denial text and code decide the error display.
                If Not MasterPage.UserAuth.LogOn(Context, TxtUserName.Text, TxtPassword.Text, CheckStayLogon.Checked, TermSettings.UserPasswordWrongRetry, TermSettings.UserPasswordWrongLockMinutes) Then
                    Dim Ergebnis As Integer = MasterPage.UserAuth.LogonDeniedCode
                    ErrorLogon(MasterPage.UserAuth.LogonDeniedText, MasterPage.UserAuth.LogonDeniedCode)
                Else
                    ' Waittoken 0 means no second factor is needed, so the user is redirected by
                    ' permission: session details, the account page when only a password change is
                    ' allowed, or NotAllowed. Otherwise the page switches to the token step.
                    If MasterPage.UserAuth.Waittoken = 0 Then
                        If Not MasterPage.UserAuth.IsWebLoginAllowed Then
                            If MasterPage.UserAuth.IsPasswordChangeAllowed Then
                                Response.Redirect("./page_account.aspx")
                            Else
                                Response.Redirect("./NotAllowed.aspx")
                            End If
                        Else
                            Response.Redirect("./SessionDetail.aspx")
                        End If
                    Else
                        TokenSwitch()
                    End If
                End If
            Else
                CleanUp()
            End If
        Else
            CleanUp()
        End If
    End Sub

    ''' <summary>
    ''' Picks the error title from the code. With the password panel visible, 5 gives
    ''' LoginTitleErrorLogin. 25 gives LoginTitleLockedOut. 15, or 5 in the token step, gives
    ''' LoginTitleErrorLogon. An empty text hides the error panel.
    ''' </summary>
    Private Sub ErrorLogon(ByVal Text As String, ByVal ErrorID As Integer)
        If PanelPasswordInput.Visible AndAlso ErrorID < 12 Then
            ErrorTextTitle.Key = "LoginTitleErrorLogin"
        ElseIf ErrorID >= 20 Then
            ErrorTextTitle.Key = "LoginTitleLockedOut"
        Else
            ErrorTextTitle.Key = "LoginTitleErrorLogon"
        End If
        If String.IsNullOrEmpty(Text) Then
            ErrorText.Visible = False
        Else
            ErrorText.Visible = True
            ErrorTextDesc.Text = Text
        End If
    End Sub

    ''' <summary>
    ''' Empties both credential boxes after failed validation or when the page has no master page.
    ''' </summary>
    Private Sub CleanUp()
        TxtUserName.Text = ""
        TxtPassword.Text = ""
    End Sub

    Private Sub TokenCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TokenCancel.Click
        Response.Redirect("./NotAllowed.aspx")
    End Sub

    ''' <summary>
    ''' Holds the loaded token plugin, its web control, the worker index used by Setting and the
    ''' data mapper shared with the control.
    ''' </summary>
    Friend Class TokenWeb
        Public TokenPlugin As Terminal.IdentyInterface.ITerminalTokenValidation = Nothing
        Public TokenWebControl As Terminal.IdentyInterface.IdentyWebControl = Nothing
        Public Index As Integer
        Public DB As UserAuth.DataHandlerMapper
    End Class


    ''' <summary>
    ''' Handles token entry through the plain text box. An empty token marks only the token error. A
    ''' failed LogonToken shows the denial through ErrorLogon. A success redirects using the same
    ''' permission rules as the password logon.
    ''' </summary>
    Private Sub TokenButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TokenButton.Click
        TxtCtrlErrorToken.CssClass = "TextDefault"
        If String.IsNullOrEmpty(TxtToken.Text) Then
            TxtCtrlErrorToken.CssClass = "TextError"
            TxtCtrlErrorToken.Key = "LoginTxtCtrlErrorToken"
        Else
            If IsMasterPage Then
                If Not MasterPage.UserAuth.LogonToken(Context, TxtToken.Text) Then
                    ErrorLogon(MasterPage.UserAuth.LogonDeniedText, MasterPage.UserAuth.LogonDeniedCode)
                Else
                    If Not MasterPage.UserAuth.IsWebLoginAllowed Then
                        If MasterPage.UserAuth.IsPasswordChangeAllowed Then
                            Response.Redirect("./page_account.aspx")
                        Else
                            Response.Redirect("./NotAllowed.aspx")
                        End If
                    Else
                        Response.Redirect("./SessionDetail.aspx")
                    End If
                End If
            Else
                CleanUp()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Callback given to the plugin web control as ProcessLogonTokenHandler. It returns False when
    ''' the token is refused or when there is no master page, and it redirects as the token button
    ''' does on success.
    ''' </summary>
    Private Function LogonToken(ByVal Sender As Object, ByVal Token As String)
        If IsMasterPage Then
            If Not MasterPage.UserAuth.LogonToken(Context, Token) Then

                Return False
            Else
                If Not MasterPage.UserAuth.IsWebLoginAllowed Then
                    If MasterPage.UserAuth.IsPasswordChangeAllowed Then
                        Response.Redirect("./page_account.aspx")
                    Else
                        Response.Redirect("./NotAllowed.aspx")
                    End If
                Else
                    Response.Redirect("./SessionDetail.aspx")
                    Return True
                End If
            End If
        Else
            CleanUp()
        End If
        Return False
    End Function

    Private Sub Page_Login_LoadPostBack(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.LoadPostBack

    End Sub
End Class
End Namespace
