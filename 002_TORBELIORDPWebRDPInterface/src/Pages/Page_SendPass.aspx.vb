Imports System.Text
Imports System.Web.UI
Imports TORBELIO.RDPWeb.RessourceData
Imports TORBELIO.Terminal.TerminalData
Imports System.IO
Imports TORBELIO.MailTemplate

Namespace Pages
''' <summary>
''' Page where a user who is not logged on requests their password by e-mail. On a postback the
''' click handler checks the captcha, the user name and the e-mail address, matches them against the
''' stored user, and refuses accounts that may not change their password or that are disabled or
''' locked. Only then does it mail the password through a template. Every failure shows the shared
''' message panel and stops there.
''' </summary>
Public Class Page_SendPass
    Inherits IXRORIOPage

    Protected TxtLogonDesc As Global.TORBELIO.RDPWeb.RDPInterface.TxtCtrl
    Protected WithEvents passpanel As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents TxtCtrlDesc As Global.TORBELIO.RDPWeb.RDPInterface.TxtCtrl
    Protected WithEvents TxtUserName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtEmailAddress As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents IXRORIOCaptchaControl1 As Global.TORBELIO.RDPWeb.RDPInterface.IXRORIOCaptchaControl
    Protected WithEvents SaveButton As Global.System.Web.UI.WebControls.Button
    Protected WithEvents ErrorText As Global.TORBELIO.RDPWeb.RDPInterface.RDPPanel
    Protected WithEvents ErrorTextTitle As Global.TORBELIO.RDPWeb.RDPInterface.TxtCtrl
    Protected WithEvents ErrorTextDesc As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents ErrorImg As Global.System.Web.UI.WebControls.Image

    ''' <summary>
    ''' The titles are only set when the page runs inside a master page. The application name fills
    ''' the placeholder argument of the logon description text.
    ''' </summary>
    Public Overrides Sub LanguageChanged(ByVal LCID As Integer)
        If Me.IsMasterPage Then
            Me.MasterPage.PageTitle = TORBELIO.RDPWeb.RessourceData.SR.GetString("PasswordRequest") & " - " & Me.TermSettings.AppName
            Me.MasterPage.Title = Me.TermSettings.AppName
        End If

        Me.TxtLogonDesc.AddArgument(Me.TermSettings.AppName)

        SaveButton.Text = TORBELIO.RDPWeb.RessourceData.SR.GetString("Send")

    End Sub

    ''' <summary>
    ''' Runs on every request, postbacks included. It applies the texts, redirects away when the
    ''' page does not apply, and then registers the client-side check script.
    ''' </summary>
    Private Sub Page_Load1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.LanguageChanged()

        LoadData()

        Dim cs As ClientScriptManager = Me.Page.ClientScript

        ' The type and key pair guards against registering the same script block twice for this
        ' page.
        If (Not cs.IsClientScriptBlockRegistered(Me.GetType(), "PCSDEFAULT")) Then
            Dim sb As New StringBuilder()
            sb.AppendLine("<script type=""text/javascript"">")
            sb.AppendLine("function checkvalue(){")

            ' ClientID is inserted so the script finds the controls under the ids they are given
            ' when rendered.
            sb.AppendLine("var value = document.getElementById(""" & Me.TxtUserName.ClientID & """);")
            sb.AppendLine("if(value == null || value.value.trim().length == 0){")
            sb.AppendLine("    alert('" & TORBELIO.RDPWeb.RessourceData.SR.GetString("InsertUsername") & "');")
            sb.AppendLine("    return false;")
            sb.AppendLine("}")

            sb.AppendLine("var email = document.getElementById(""" & Me.TxtEmailAddress.ClientID & """);")
            sb.AppendLine("if(email == null || email.value.trim().length == 0){")
            sb.AppendLine("    alert('" & TORBELIO.RDPWeb.RessourceData.SR.GetString("InsertMailAddress") & "');")
            sb.AppendLine("    return false;")
            sb.AppendLine("}")

            ' The captcha input is checked only for being non-empty here. Whether the code is
            ' correct is decided on the server in the click handler.
            sb.AppendLine("var pcscaptchavalue = document.getElementById(""" & Me.IXRORIOCaptchaControl1.ClientID & """);")
            sb.AppendLine("if(pcscaptchavalue == null || pcscaptchavalue.value.trim().length == 0){")
            sb.AppendLine("    alert('" & TORBELIO.RDPWeb.RessourceData.SR.GetString("InsertCode") & "');")
            sb.AppendLine("    return false;")
            sb.AppendLine("}")

            sb.AppendLine("return true;")
            sb.AppendLine("}")
            ' On a failed check, cl queues the button's re-enabling with a zero-delay timeout and
            ' throws an empty string to abort the calling handler. On success it disables the
            ' button so it cannot be clicked twice.
            sb.AppendLine("function cl(){ ")

            sb.AppendLine("if(!checkvalue()){")
            sb.AppendLine(" setTimeout(""document.getElementById('" & Me.SaveButton.ClientID & "').disabled = false;"", 0);")
            sb.AppendLine("throw """"; ")
            sb.AppendLine("} ")

            sb.AppendLine("document.getElementById('" & Me.SaveButton.ClientID & "').disabled = true; ")

            sb.AppendLine("} ")
            sb.AppendLine("</script>")
            cs.RegisterClientScriptBlock(Me.GetType(), "PCSDEFAULT", sb.ToString())

        End If

    End Sub


    Private Sub LoadData()

        ' Logged-on users, and any request while password requests are switched off in the
        ' settings, go to default.aspx. Passing True ends the response, so nothing after this
        ' runs.
        If (MasterPage.UserAuth.IsLogOn OrElse Not Me.TermSettings.UserPasswordRequest) Then
            Response.Redirect("./default.aspx", True)
        End If

    End Sub

    Private Sub Page_LoadNotPostBack(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadNotPostBack

    End Sub

    ''' <summary>
    ''' Reset to error styling first, because an earlier successful send switches the panel to the
    ''' info icon and title class.
    ''' </summary>
    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveButton.Click
        Me.ErrorText.Visible = False
        Me.ErrorTextTitle.CssClass = ""
        Me.ErrorImg.ImageUrl = "Images/icon_error.gif"

        If Me.IXRORIOCaptchaControl1.IsValid Then

            ' The Then branch is empty and the Else does the rejecting. An empty trimmed name and
            ' a name flagged by the GlobalFunc check both get the same generic logon error.
            If Not String.IsNullOrEmpty(Me.TxtUserName.Text.Trim) AndAlso Not GlobalFunc.CheckForSQLInjection(Me.TxtUserName.Text.Trim) Then
            Else
                Me.ErrorText.Visible = True
                Me.ErrorTextTitle.Key = "Error"
                Me.ErrorTextDesc.Text = TORBELIO.RDPWeb.RessourceData.SR.GetString("ErrorGeneralLogon")
                Exit Sub
            End If


            ' Same pattern for the e-mail address, using the mail-specific check.
            If Not String.IsNullOrEmpty(Me.TxtEmailAddress.Text.Trim) AndAlso Not GlobalFunc.CheckForMailSQLInjection(Me.TxtEmailAddress.Text.Trim) Then
            Else
                Me.ErrorText.Visible = True
                Me.ErrorTextTitle.Key = "Error"
                Me.ErrorTextDesc.Text = TORBELIO.RDPWeb.RessourceData.SR.GetString("ErrorGeneralLogon")
                Exit Sub
            End If


            Dim myuser As TerminalUser = TerminalUser.GetByName(Me.TxtUserName.Text.Trim)

            If Not myuser Is Nothing AndAlso myuser.Email.Equals(Me.TxtEmailAddress.Text.Trim, StringComparison.InvariantCultureIgnoreCase) Then
            Else
                Me.ErrorText.Visible = True
                Me.ErrorTextTitle.Key = "Error"
                Me.ErrorTextDesc.Text = TORBELIO.RDPWeb.RessourceData.SR.GetString("ErrorSendPassEmailNotMatched")
                Exit Sub
            End If

            ' Bitwise test: the account is refused when the DisallowPasswordChange bit is set,
            ' whatever other flags it has.
            If (myuser.UserFlag And TerminalUser.UserFlags.DisallowPasswordChange) = TerminalUser.UserFlags.DisallowPasswordChange Then
                Me.ErrorText.Visible = True
                Me.ErrorTextTitle.Key = "Error"
                Me.ErrorTextDesc.Text = TORBELIO.RDPWeb.RessourceData.SR.GetString("SessionCreationChangePasswordNotAllowed")
                Exit Sub
            End If

            ' A disabled account and a locked account both get the AccountLocked message.
            If Not myuser.Enabled OrElse myuser.UserIsLocked Then
                Me.ErrorText.Visible = True
                Me.ErrorTextTitle.Key = "Error"
                Me.ErrorTextDesc.Text = TORBELIO.RDPWeb.RessourceData.SR.GetString("AccountLocked")
                Exit Sub
            End If

            Try


                ' Any exception from building or sending the mail is logged through CentralError.
                ' The user then sees the same send error as for a False result.
                If Me.SendInternalPasswordMail(myuser) Then

                    ' The inputs are cleared and the panel switches to info styling, which is why
                    ' the handler resets that styling at its start.
                    Me.TxtUserName.Text = ""
                    Me.TxtEmailAddress.Text = ""

                    Me.ErrorImg.ImageUrl = "Images/icon_info.gif"
                    Me.ErrorTextTitle.CssClass = "ixrorio-messagebox-title"
                    Me.ErrorText.Visible = True
                    Me.ErrorTextTitle.Key = "MailHasSend"
                    Me.ErrorTextDesc.Text = TORBELIO.RDPWeb.RessourceData.SR.GetString("MailHasSendDesc")
                Else

                    Me.ErrorText.Visible = True
                    Me.ErrorTextTitle.Key = "Error"
                    Me.ErrorTextDesc.Text = TORBELIO.RDPWeb.RessourceData.SR.GetString("ErrorSendPassMail")
                End If
            Catch ex As Exception
                GlobalFunc.CentralError(ex)
                Me.ErrorText.Visible = True
                Me.ErrorTextTitle.Key = "Error"
                Me.ErrorTextDesc.Text = TORBELIO.RDPWeb.RessourceData.SR.GetString("ErrorSendPassMail")
            End Try

        Else
            ' The captcha control supplies its own error text.
            Me.ErrorText.Visible = True
            Me.ErrorTextTitle.Key = "ErrorCaptcha"
            Me.ErrorTextDesc.Text = Me.IXRORIOCaptchaControl1.ErrorMessage

        End If
    End Sub

    ''' <summary>
    ''' Sends the user's data, password included, to their stored address. It returns True after
    ''' sending; missing paths or server settings, and mail failures, surface as exceptions for the
    ''' caller to catch.
    ''' </summary>
    Private Function SendInternalPasswordMail(ByVal user As TerminalUser) As Boolean
        Dim tpath As String = VELDATECMasterPage.TermSettings.TemplatePath
        Dim mailto As String = user.Email
        Dim smtp As String = VELDATECMasterPage.TermSettings.SmtpServer

        Dim templatefile As String = VELDATECMasterPage.TermSettings.PasswordTemplate

        ' A language subfolder is used only when it holds the template file. For example, with a
        ' base path of C:\T, LCID 1031 and the file pass.htm, C:\T\1031\pass.htm is tried; if it
        ' is absent, C:\T is kept.
        If File.Exists(System.IO.Path.Combine(System.IO.Path.Combine(tpath, Me.LCID.ToString), templatefile)) Then
            tpath = System.IO.Path.Combine(tpath, Me.LCID.ToString)
        End If


        ' Requires an existing template directory, a configured SMTP server and a non-empty
        ' recipient. Otherwise it throws, and the click handler reports the send error.
        If System.IO.Directory.Exists(tpath) AndAlso Not String.IsNullOrEmpty(smtp) AndAlso Not String.IsNullOrEmpty(mailto) Then
        Else
            Throw New Exception("Directory not exists or no Mailserver " & tpath & " not exists")
        End If


        ' The keys are the placeholder names the template fills in LoadData. Note that "User Name"
        ' is filled from NumberUser. Dictionary.Add would throw on a duplicate key, so the keys
        ' must stay distinct.
        Dim Parameter As New Dictionary(Of String, Object)

        Parameter.Add("Title", user.Title)
        Parameter.Add("Name", user.Name)
        Parameter.Add("First Name", user.FirstName)
        Parameter.Add("Company", user.Company)
        Parameter.Add("Phone", user.Phone)
        Parameter.Add("User Email", user.Email)
        Parameter.Add("Password", user.Password)
        Parameter.Add("User Name", user.NumberUser)
        Parameter.Add("USER_ANREDE_LINK", "<A href=mailto:" & user.Email & ">" & user.Email & "</A>")
        ' Trimming at each step keeps empty parts from leaving stray spaces. Title "", first name
        ' "A" and name "B" give "A B"; title "Dr", first name "" and name "B" give "Dr B".
        Parameter.Add("UserFullName", ((user.Title.Trim & " " & user.FirstName).Trim & " " & user.Name).Trim)

        Dim et As New EmailTemplate(tpath, templatefile)
        et.LoadData(Parameter)
        et.ToSingleAddress = mailto

        ' The sender is replaced only when a default sender is configured; otherwise From is left
        ' as the template sets it.
        If Not String.IsNullOrEmpty(VELDATECMasterPage.TermSettings.DefaultMailSender) Then
            et.From = VELDATECMasterPage.TermSettings.DefaultMailSender
        End If

        ' Uses the server and port from the settings. Send errors are not caught here and
        ' propagate to the click handler.
        Dim ep As New EmailProcessor(smtp, VELDATECMasterPage.TermSettings.SmtpServerPort)
        ep.SendEmail(et)
        et = Nothing

        Return True

    End Function

End Class
End Namespace
