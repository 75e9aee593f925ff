' Serves the account page for a logged-on user: it shows the user's name, company, email and user
' number, and lets the user set a new password once. On each load, Page_Load1 refreshes the
' localized texts through LanguageChanged. LoadData then redirects to default.aspx unless the user
' qualifies, and finally a client script block keyed "SetPasswordField" is registered.
' SaveButton_Click rechecks the user's state, validates length, complexity and the retry field,
' and then writes the trimmed password through LogonUserData.Save. Every path of a save ends with
' the ErrorText panel visible, with its title, icon and description showing the outcome.
Imports System.Text
Imports TORBELIO.Terminal

Namespace Pages
Public Class Page_Account
    Inherits IXRORIOPage

#Region "Language Changed"
    Public Overrides Sub LanguageChanged(ByVal LCID As Integer)
        If Me.IsMasterPage Then
            ' The title and caption are set only when the page runs inside a master page;
            ' PageTitle joins the localized "My_Account" text and AppName with " - ".
            Me.MasterPage.PageTitle = RessourceData.SR.GetString("My_Account") & " - " & Me.TermSettings.AppName
            Me.MasterPage.Title = Me.TermSettings.AppName
        End If

        Me.TxtLogonDesc.AddArgument(Me.TermSettings.AppName)


        Me.SaveButton.Text = RessourceData.SR.GetString("Save")
    End Sub
#End Region

#Region "Page Load"
    Private Sub Page_Load1(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' Texts are set before LoadData, because LoadData may end the request with a redirect.
        Me.LanguageChanged()

        Me.LoadData()

        ' Keying the check on the page type and "SetPasswordField" keeps the block from being
        ' registered twice in one request.
        If Not Page.ClientScript.IsClientScriptBlockRegistered(Me.GetType(), "SetPasswordField") Then
            Dim sb As New StringBuilder
            sb.AppendLine("<script language=""javascript"">")
            ' The script text is built from UserPasswordMinLength, localized strings and the
            ' generated client IDs of TxtPassword, TxtPasswordRetry and SaveButton, so it stays
            ' tied to those controls' rendered IDs.
            sb.AppendLine("  if (newpass.value.length < " & Me.TermSettings.UserPasswordMinLength & ") {")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("var newpass = document.getElementById('" & Me.TxtPassword.ClientID & "');")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("" & RessourceData.SR.GetString("", Me.TermSettings.UserPasswordMinLength) & "")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("" & RessourceData.SR.GetString("") & "")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("" & RessourceData.SR.GetString("") & "")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("" & RessourceData.SR.GetString("") & "")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("" & Me.TxtPasswordRetry.ClientID & "');")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("" & RessourceData.SR.GetString("") & "")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("" & Me.SaveButton.ClientID & "")
            sb.AppendLine("")
            sb.AppendLine("" & Me.SaveButton.ClientID & "")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("</script>")
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "SetPasswordField", sb.ToString)
        End If
    End Sub
#End Region

#Region "Load Data"
    ''' <summary>
    ''' Fills the read-only account fields from LogonUserData and chooses the description key and
    ''' password panel visibility. Page_Load1 calls it on every request, postbacks included, and
    ''' ASP.NET raises Load before button click events. A user who fails these checks is therefore
    ''' redirected before SaveButton_Click can run.
    ''' </summary>
    Private Sub LoadData()
        If Me.MasterPage.UserAuth.IsLogOn Then
            If Not Me.MasterPage.UserAuth.LogonUserData Is Nothing Then
                ' The flag test masks UserFlag with PasswordAlreadyChanged, so other bits set in
                ' UserFlag do not affect it. Redirect with True ends the response, so the field
                ' filling below never runs for these users.
                If Me.MasterPage.UserAuth.IsPasswordChangeAllowed = False OrElse (CType(Me.MasterPage.UserAuth.LogonUserData.UserFlag, TerminalData.TerminalUser.UserFlags) And TerminalData.TerminalUser.UserFlags.PasswordAlreadyChanged) = TerminalData.TerminalUser.UserFlags.PasswordAlreadyChanged Then
                    'Das Kennwort wurde bereits einmal geändert. Und oder es ist nicht erlaubt das Benutzer ein Password ändern kann
                    Response.Redirect("default.aspx", True)
                End If
                ' The inner Trim removes the gap when FirstName or Name is empty, and the outer
                ' Trim does the same for Title. For example, Title "Dr", FirstName "" and Name "X"
                ' gives " X", then "X", then "Dr X". All three empty gives "".
                Me.TxtValueName.Text = (Me.MasterPage.UserAuth.LogonUserData.Title & " " & (Me.MasterPage.UserAuth.LogonUserData.FirstName & " " & Me.MasterPage.UserAuth.LogonUserData.Name).Trim()).Trim
                Me.TxtValueCompany.Text = Me.MasterPage.UserAuth.LogonUserData.Company
                Me.TxtValueEmail.Text = Me.MasterPage.UserAuth.LogonUserData.Email
                Me.TxtValueUser.Text = Me.MasterPage.UserAuth.LogonUserData.NumberUser
                ' Numbers starting with UserPrefix get no password panel and the NoLocal text. The
                ' comparison is culture-invariant, so the prefix must match exactly as configured.
                ' An empty prefix matches no number.
                If Not String.IsNullOrEmpty(Me.TermSettings.UserPrefix) AndAlso Me.MasterPage.UserAuth.LogonUserData.NumberUser.StartsWith(Me.TermSettings.UserPrefix, StringComparison.InvariantCulture) Then
                    Me.passpanel.Visible = False
                    Me.TxtCtrlDesc.Key = "Account_Desc_NoLocal"
                Else
                    Me.passpanel.Visible = True
                    Me.TxtCtrlDesc.Key = "Account_Desc"
                End If
                ' Returning here skips the fallback redirect below.
                Return
            End If
        End If
        ' Reached when no user is logged on or LogonUserData is Nothing.
        Response.Redirect("default.aspx", True)
    End Sub
#End Region

#Region "NotPostBack"
    Private Sub Page_LoadNotPostBack(sender As Object, e As EventArgs) Handles Me.LoadNotPostBack

    End Sub
#End Region

#Region "Save"
    ''' <summary>
    ''' Validates and stores a new password. Each failed check sets an error key and description and
    ''' returns at once, so only the first failing rule is reported.
    ''' </summary>
    Private Sub SaveButton_Click(sender As Object, e As System.EventArgs) Handles SaveButton.Click
        ' Resets the panel to its hidden error look, so a success icon or style from an earlier
        ' save does not carry over.
        Me.ErrorText.Visible = False
        Me.ErrorTextTitle.CssClass = ""
        Me.ErrorImg.ImageUrl = "~/Images/Icons/Error.png"

        ' This gate uses TermSettings.UserPasswordChange, while LoadData uses
        ' UserAuth.IsPasswordChangeAllowed. The PasswordAlreadyChanged flag is checked again
        ' because the user's state may have changed since the page loaded.
        If Me.TermSettings.UserPasswordChange AndAlso Me.MasterPage.UserAuth.IsLogOn AndAlso Not Me.MasterPage.UserAuth.LogonUserData Is Nothing AndAlso Not ((CType(Me.MasterPage.UserAuth.LogonUserData.UserFlag, TerminalData.TerminalUser.UserFlags) And TerminalData.TerminalUser.UserFlags.PasswordAlreadyChanged) = TerminalData.TerminalUser.UserFlags.PasswordAlreadyChanged) Then
            'Password Change

            'Check if Password Length Still OK
            If Me.TxtPassword.Text.Trim.Length >= Me.TermSettings.UserPasswordMinLength Then
                'Check on Passowrd Complancy
                Dim CorretPassword As Boolean = False
                Dim CorrectNumeric As Boolean = False
                ' Mode None, and any mode not listed here, skips the complexity test and goes
                ' straight to the match check.
                Select Case Me.TermSettings.UserPasswordKomplexMode
                    Case TermSettings.PasswordKomplexModes.None
                        'No Test
                    Case TermSettings.PasswordKomplexModes.Mode1UpperLetter
                        'At least one UpperLetter
                        Dim pass() As Char = Me.TxtPassword.Text.Trim.ToCharArray
                        ' A single uppercase character is enough, so the loop stops at the first
                        ' one.
                        For i As Integer = 0 To pass.Length - 1
                            If Char.IsUpper(pass(i)) Then
                                CorretPassword = True : Exit For 'Direct exit of for ENOUGH
                            End If
                        Next
                        If CorretPassword = False Then
                            'No correct Password found
                            Me.ErrorText.Visible = True
                            Me.ErrorTextTitle.Key = "Error"
                            Me.ErrorTextDesc.Text = RessourceData.SR.GetString("PWErr_NoUpperLetter")
                            Return
                        End If
                    Case TermSettings.PasswordKomplexModes.Mode2Number
                        'At least one Number
                        Dim pass() As Char = Me.TxtPassword.Text.Trim.ToCharArray
                        For i As Integer = 0 To pass.Length - 1
                            ' Char.IsNumber also accepts Unicode numeric characters beyond 0-9,
                            ' such as superscript digits.
                            If Char.IsNumber(pass(i)) Then
                                CorretPassword = True : Exit For
                            End If
                        Next
                        If CorretPassword = False Then
                            'No correct Password found
                            Me.ErrorText.Visible = True
                            Me.ErrorTextTitle.Key = "Error"
                            Me.ErrorTextDesc.Text = RessourceData.SR.GetString("PWErr_NoNumberLetter")
                            Return
                        End If
                    Case TermSettings.PasswordKomplexModes.Mode3UpperLetterNumber
                        'At least one Number and one UpperLetter
                        Dim pass() As Char = Me.TxtPassword.Text.Trim.ToCharArray
                        ' There is no early exit because both flags must be found. "Passw0rd" sets
                        ' CorretPassword at "P" and CorrectNumeric at "0" and passes. "password1"
                        ' sets only CorrectNumeric and fails.
                        For i As Integer = 0 To pass.Length - 1
                            If Char.IsNumber(pass(i)) Then
                                CorrectNumeric = True
                            End If
                            If Char.IsUpper(pass(i)) Then
                                CorretPassword = True
                            End If
                        Next
                        If CorrectNumeric AndAlso CorretPassword Then
                            'Correct
                        Else
                            Me.ErrorText.Visible = True
                            Me.ErrorTextTitle.Key = "Error"
                            Me.ErrorTextDesc.Text = RessourceData.SR.GetString("PWErr_No3UnmberLetter")
                            Return
                        End If
                End Select
                'Check on Passowrd Complancy END

                'Check on both Password Complancy
                If Me.TxtPassword.Text.Trim = Me.TxtPasswordRetry.Text.Trim AndAlso GlobalFunc.CheckForSQLInjection(Me.TxtPassword.Text.Trim) = False Then
                    ' The trimmed text is assigned to the in-memory user data and persisted
                    ' through Save.
                    Me.MasterPage.UserAuth.LogonUserData.Password = Me.TxtPassword.Text.Trim
                    Me.MasterPage.UserAuth.LogonUserData.Save()
                    Me.ErrorText.Visible = True
                    Me.ErrorImg.ImageUrl = "~/Images/Icons/Ok.png"
                    ' Success reuses the error panel, switching the icon to Ok.png and the title
                    ' to the FontXLDark class and the PasswordChanged key.
                    Me.ErrorTextTitle.CssClass = "FontXLDark"
                    Me.ErrorTextTitle.Key = "PasswordChanged"
                    Me.ErrorTextDesc.Text = RessourceData.SR.GetString("PasswordChangedDesc")
                    Return
                Else
                    'First and Second Password differ
                    Me.ErrorText.Visible = True
                    Me.ErrorTextTitle.Key = "Error"
                    Me.ErrorTextDesc.Text = RessourceData.SR.GetString("PWErr_PwAreDiffer")
                    Return
                End If
            Else
                'Password to short
                Me.ErrorText.Visible = True
                Me.ErrorTextTitle.Key = "Error"
                Me.ErrorTextDesc.Text = RessourceData.SR.GetString("PWErr_TooShort")
                Return
            End If

        Else
            'Error in SettingP
            Me.ErrorText.Visible = True
            ' Reached when UserPasswordChange is off, no user is logged on, LogonUserData is
            ' Nothing, or the password was already changed.
            Me.ErrorTextTitle.Key = "Error"
            Me.ErrorTextDesc.Text = RessourceData.SR.GetString("ErrWrongSettings")
            Return
        End If

    End Sub
#End Region

End Class
End Namespace
