' Handles a client logon request for the WebMapper HTTP handler. It reads a credential command
' from the request body or from Encrypt, checks the licence limits, then splits and decrypts the
' user name, password and optional token. The user is authenticated through external identity
' validators, token plugins or the built-in password and token store. Once the per-user policy
' rules pass, it builds server and application tables in the shared ds_server data set and
' rewrites their rows: VNC credentials, argument substitution, plugin start data, icons, MSI text
' and local-detection settings. It also adds starter pages, message text and update hints.
' Outcomes go out as Logger key/value pairs, where Code1001 carries Denied, Token or Accepted and
' Code1094 carries the reason, and TerminalLog records plus DbErrorLog codes capture audit and
' failure details.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports TORBELIO.Terminal.IdentyInterface
Imports TORBELIO.Terminal.TerminalData
Imports System.Text
Imports System.IO
Imports TORBELIO.Licensing.Runtime
Imports TORBELIO.IAM.ServicePlugin.Interfaces


Partial Public Class WebMapper
    Implements System.Web.IHttpHandler


    ''' <summary>
    ''' Runs the whole logon as one long chain of guards, each denying and leaving with Exit Sub, so
    ''' the success tail at the end is reached only after every check has passed. SessionID is
    ''' forwarded to token plugins and server-data lookup, lcid selects plugin texts and MSI/plugin
    ''' localisation, and LocalIP goes to validators, token workers and app-data lookup.
    ''' ClientVersion feeds the LogonUser description and the client-update comparison. The method
    ''' writes into the ds_server field, so it expects that data set to exist and to have no
    ''' conflicting table names before the call.
    ''' </summary>
    Private Sub CommitUserLogon(ByVal SessionID As Guid, ByVal context As HttpContext, ByVal ClientVersion As Version, ByVal lcid As Integer, ByVal LocalIP As String)
        ' Writes the <context> key first, so it comes before any Code1001 outcome key on every
        ' path, including the empty-body denial.
        Logger("<context>", "")

        ' An empty or missing body (ContentLength 0) skips all processing and is denied with code
        ' 1095 in the outer Else, even in access mode 1, which does not read the body itself.
        Dim ContentLength As Integer = context.Request.ContentLength
        Dim BytesRead As Integer = 0
        If ContentLength > BytesRead Then
            ' Any exception escaping the steps below lands in the final Catch, which records -1000
            ' through DbErrorLog and reports Denied with the exception text and no ResultUserLogon
            ' call.
            Try
                ' Domain starts empty; it is handed to GetMatchUserName and the identity
                ' validators, copied into VNC rows and finally stored on the user as
                ' OrginLastLogonDomain.
                Dim Domain As String = ""
                Dim Command As String = ""
                ' _AccessMode chooses where the command text comes from. Mode 0 reads the raw
                ' body, mode 1 takes the value returned by Encrypt for "Parameters", and any other
                ' value is denied with code 1094.
                Select Case _AccessMode
                    Case 0
                        ' Reads exactly ContentLength bytes and decodes them as ASCII, so any byte
                        ' outside the ASCII range does not survive into the command string.
                        Dim binRead() As Byte = context.Request.BinaryRead(context.Request.ContentLength)
                        If binRead.Length > 0 Then
                            Command = System.Text.ASCIIEncoding.ASCII.GetString(binRead)
                        Else
                            Logger("Code1001", "Denied")
                            Logger("Code1094", DeniedText_Code1094)
                            ResultUserLogon("", 0, 1094)
                            Exit Sub
                        End If

                    Case 1
                        ' The object returned by Encrypt is turned into a string with CStr; an
                        ' empty or null result falls through to the code 1093 denial below.
                        Command = CStr(Encrypt("Parameters", ""))

                    Case Else
                        Logger("Code1001", "Denied")
                        Logger("Code1094", DeniedText_Code1094)
                        ResultUserLogon("", 0, 1094)
                        Exit Sub
                End Select

                ' An empty command is denied with code 1093 at the bottom of this If, after the
                ' licence section is skipped.
                If Not String.IsNullOrEmpty(Command) Then
                    ' Licence gating depends on the edition. With IAM, the current user count is
                    ' compared against a limit. When IsOwnSys is not set, a stored licence record
                    ' is checked instead. With IsOwnSys set and IAM off, no licence check runs at
                    ' all.
                    If SysConfig.IsIAM Then
                        ' Default limit when neither a community edition count nor a licence count
                        ' applies.
                        Dim MaxUserCount As Integer = 5
                        Dim CountUser As Integer = TerminalData.TerminalUser.GetListUser()
                        ' An unlicensed installation is refused only once IsTimeOut is reported.
                        ' Before that it continues with the default or community limit.
                        If Not License.IsLicense Then
                            If License.IsTimeOut Then
                                Logger("Code1001", "Denied")
                                Logger("Code1094", DeniedText_NovalidateLicense)
                                ' Licence denials only emit the Logger pair and return; no
                                ' ResultUserLogon code is produced on this path.
                                Exit Sub

                            End If
                        End If
                        ' The order matters because later assignments win. A valid licence count
                        ' overrides the community count, which in turn overrides the default of 5.
                        If SysConfig.IsComedition Then MaxUserCount = SysConfig.ComUser
                        If License.IsLicense Then MaxUserCount = License.CountLicense
                        ' The check uses a strict greater-than. For example, with the default
                        ' limit of 5, a count of 5 passes and a count of 6 is denied.
                        If CountUser > MaxUserCount Then
                            Logger("Code1001", "Denied")
                            Logger("Code1094", DeniedText_NovalidateLicense)
                            Exit Sub

                        End If

                    ElseIf Not SysConfig.IsOwnSys Then
                        Trace.WriteLine("License state false")
                        ' Loads the stored "UserLogonWithDomain" record for this system. Its Data
                        ' payload is parsed as TerminalLicenseData, and the three failure stages
                        ' are reported as ACC05 (no record), ACC06 (payload not parseable) and
                        ' ACC07 (wrong system or not running).
                        Dim LogonText As TerminalData.TerminalCom = TerminalData.TerminalCom.Create("UserLogonWithDomain", SysConfig.SystemID)
                        If Not LogonText Is Nothing Then
                            Trace.WriteLine("License get user number")

                            Dim ComUserData As New TerminalLicenseData
                            If ComUserData.SetStreamData(LogonText.Data) Then
                                Trace.WriteLine("License set stream ok->" & ComUserData.ToString)

                                ' More than 38 user numbers switches the record off and writes it
                                ' back. For example, 39 entries sets IsRunning False, saves it,
                                ' and the check just below then denies with ACC07, as will later
                                ' logons that read the saved record.
                                If ComUserData.UserNumbers.Count > 38 Then
                                    ComUserData.IsRunning = False
                                    LogonText.Data = ComUserData.GetStreamData
                                    LogonText.Save()
                                End If
                                ' Denies when the record belongs to another SystemID, or when it
                                ' is marked as not running, whether it was stored that way or
                                ' switched off just above.
                                If ComUserData.SystemID <> SysConfig.SystemID OrElse Not ComUserData.IsRunning Then
                                    Logger("Code1001", "Denied")
                                    Logger("Code1094", DeniedText_NovalidateLicense & "(Code:ACC07)")
                                    Exit Sub
                                End If

                            Else
                                Trace.WriteLine("License set stream fault")
                                Logger("Code1001", "Denied")
                                Logger("Code1094", DeniedText_NovalidateLicense & "(Code:ACC06)")
                                Exit Sub

                            End If
                        Else
                            Trace.WriteLine("License control process fault")
                            Logger("Code1001", "Denied")
                            Logger("Code1094", DeniedText_NovalidateLicense & "(Code:ACC05)")
                            Exit Sub

                        End If

                    End If

                    ' The command is split on carriage return (Chr(13)) only. The first part is
                    ' the user name, the second the password and an optional third the token. For
                    ' example, "UserName:a<CR>UserName:b" yields two parts; any other count is
                    ' denied with code 1092.
                    Dim StringSeperator() As String = Command.Split(Chr(13))

                    If StringSeperator.Length = 2 Or StringSeperator.Length = 3 Then

                        ' An empty user-name field is denied with code 1091 in the matching Else.
                        If Not String.IsNullOrEmpty(StringSeperator(0)) Then
                            ' Strips the "UserName:" label and then decrypts with IAM.Decrypt. The
                            ' decrypted name is used for logging, validators and ResultUserLogon,
                            ' while GetMatchUserName derives the name used for local lookups.
                            Dim User As String = (StringSeperator(0).Replace("UserName:", ""))
                            User = IAM.Decrypt(User)

                            ' Records a UserLogonFaild warning for every well-formed attempt,
                            ' before any credential is checked. A failure to save it is recorded
                            ' as -1001 and does not stop the logon.
                            Try
                                With New TerminalLog
                                    .EventID = TerminalLog.EventIDs.UserLogonFaild
                                    .EventType = TerminalLog.EventTypes.Warning
                                    .SaaSServer = c_SaasServerName
                                    .UserID = 0
                                    .Message = "Wrong logon from " & context.Request.ServerVariables("REMOTE_ADDR") & " for " & User
                                    .Save()
                                End With
                            Catch ex As Exception
                                DbErrorLog(-1001, ex.ToString)

                            End Try
                            ' UserName, the result of GetMatchUserName, is what
                            ' TerminalUser.GetByName looks up and what goes into the VNC title.
                            ' The raw decrypted User is what external validators receive.
                            Dim UserName As String = GetMatchUserName(User, Domain)

                            Dim tmpUser As TerminalUser = Nothing
                            ' NewUser marks a user that was just created from a successful
                            ' mandatory external validation. Such a user skips the password checks
                            ' below.
                            Dim NewUser As Boolean = False
                            ' The password field has the same "UserName:" label removed before it
                            ' is decrypted.
                            Dim PassWord As String = (StringSeperator(1).Replace("UserName:", ""))
                            PassWord = IAM.Decrypt(PassWord)

                            ' When mandatory external validation is active, an empty raw password
                            ' field leaves tmpUser as Nothing, which ends in the code 20 denial.
                            If MustExternalValidate AndAlso IsExternalValidate() Then

                                If Not String.IsNullOrEmpty(StringSeperator(1)) Then

                                    ' On success, a positive id from GetAuthUserID creates the
                                    ' local user with TerminalUser.Create. If the id is 0 or
                                    ' negative, tmpUser stays Nothing and the attempt is denied
                                    ' with code 20. Any other validator result falls back to a
                                    ' lookup by the matched name, and that user's password is then
                                    ' checked below.
                                    Select Case ValidateUserMust(User, PassWord, LocalIP, Domain)
                                        Case ITerminalIdenty.IdentyRetrunvals.ResultSuccessful
                                            Dim AuthUserID As Integer = GetAuthUserID()
                                            If AuthUserID > 0 Then
                                                tmpUser = TerminalUser.Create(AuthUserID)
                                                NewUser = True
                                            End If
                                        Case Else
                                            tmpUser = TerminalUser.GetByName(UserName)
                                    End Select

                                End If

                            Else
                                ' Without mandatory external validation, the user must already
                                ' exist locally under the matched name; an unknown name gives code
                                ' 20.
                                tmpUser = TerminalUser.GetByName(UserName)

                            End If

                            If Not tmpUser Is Nothing Then

                                ' Existing users must prove the password. An empty raw password
                                ' field is denied with code 2.
                                If Not NewUser Then
                                    If Not String.IsNullOrEmpty(StringSeperator(1)) Then
                                        ' A user bound to a direct-auth template is checked only
                                        ' by ValidateUser against that template. A failure reports
                                        ' code 1 with user id 0, and LogonUser is not consulted.
                                        If Not String.IsNullOrEmpty(tmpUser.UseDirectAuthTemplate) AndAlso IsExternalValidate() Then
                                            Select Case ValidateUser(User, PassWord, tmpUser.UseDirectAuthTemplate, LocalIP, Domain)
                                                Case ITerminalIdenty.IdentyRetrunvals.ResultSuccessful
                                                Case Else
                                                    Logger("Code1001", "Denied")
                                                    Logger("Code1094", DeniedText_WrongPass)
                                                    ResultUserLogon(User, 0, 1)
                                                    Exit Sub
                                            End Select
                                        Else
                                            ' The client address passed to LogonUser falls back to
                                            ' "unknown" when the request has none. It goes along
                                            ' with the retry and lock settings so that LogonUser
                                            ' can count wrong attempts and lock the account.
                                            Dim ClientAddress As String = context.Request.UserHostAddress
                                            If String.IsNullOrEmpty(ClientAddress) Then
                                                ClientAddress = "unknown"
                                            End If
                                            ' Maps LogonUser results to denial codes: wrong
                                            ' password 2, disabled 3, locked 11, error 10. Any
                                            ' other return value falls through and the logon
                                            ' continues.
                                            Select Case TerminalUser.LogonUser(tmpUser, PassWord, SysConfig.UserPasswordWrongRetry, SysConfig.UserPasswordWrongLockMinutes, ClientAddress,
                                                                               "WebHandler " & ClientVersion.ToString)
                                                Case TerminalUser.LogonReturns.WrongUserOrPassword
                                                    Logger("Code1001", "Denied")
                                                    Logger("Code1094", DeniedText_WrongPass)
                                                    ResultUserLogon(User, tmpUser.ID, 2)
                                                    Exit Sub
                                                Case TerminalUser.LogonReturns.UserDisabled
                                                    Logger("Code1001", "Denied")
                                                    Logger("Code1094", DeniedText_Deactive)
                                                    ResultUserLogon(User, tmpUser.ID, 3)
                                                    Exit Sub
                                                Case TerminalUser.LogonReturns.UserLocked
                                                    Logger("Code1001", "Denied")
                                                    Logger("Code1094", DeniedText_locked)
                                                    ResultUserLogon(User, tmpUser.ID, 11)
                                                    Exit Sub
                                                Case TerminalUser.LogonReturns.Error
                                                    Logger("Code1001", "Denied")
                                                    Logger("Code1094", DeniedText_Code1096)
                                                    ResultUserLogon(User, tmpUser.ID, 10)
                                                    Exit Sub
                                            End Select
                                        End If
                                    Else
                                        Logger("Code1001", "Denied")
                                        Logger("Code1094", DeniedText_WrongPass)
                                        ResultUserLogon(User, tmpUser.ID, 2)
                                        Exit Sub
                                    End If
                                End If
                                ' Policy rules form one ElseIf chain, so only the first failing
                                ' rule is reported. The test is True when the AllowClientLogon bit
                                ' is absent from UserFlag, and that case is denied with code 3.
                                If Not (tmpUser.UserFlag And TerminalUser.UserFlags.AllowClientLogon) = TerminalUser.UserFlags.AllowClientLogon Then
                                    'Not allowed to Work
                                    Logger("Code1001", "Denied")
                                    Logger("Code1094", DeniedText_LogonNotAllowed)
                                    ResultUserLogon(User, tmpUser.ID, 3)
                                    Exit Sub
                                ElseIf tmpUser.Enabled = False Then
                                    'Disable for Logon
                                    Logger("Code1001", "Denied")
                                    Logger("Code1094", DeniedText_Deactive)
                                    ResultUserLogon(User, tmpUser.ID, 3)
                                    Exit Sub
                                ElseIf tmpUser.MaxLogonCount > -1 AndAlso tmpUser.LogonCounter >= tmpUser.MaxLogonCount Then
                                    Logger("Code1001", "Denied")
                                    Logger("Code1094", String.Format(DeniedText_max_logon, tmpUser.MaxLogonCount.ToString))
                                    ResultUserLogon(User, tmpUser.ID, 4)
                                    tmpUser.Enabled = False : tmpUser.Save()
                                    Exit Sub

                                ElseIf tmpUser.StartAtDate >= Date.Now Then
                                    'user Time
                                    Logger("Code1001", "Denied")
                                    Logger("Code1094", String.Format(DeniedText_timestart, tmpUser.StartAtDate.ToShortDateString))
                                    ResultUserLogon(User, tmpUser.ID, 5)
                                    Exit Sub

                                ElseIf Date.Now >= tmpUser.EndAtDate Then
                                    'user Time
                                    Logger("Code1001", "Denied")
                                    Logger("Code1094", String.Format(DeniedText_timeout, tmpUser.EndAtDate.ToShortDateString))
                                    ResultUserLogon(User, tmpUser.ID, 6)
                                    tmpUser.Enabled = False : tmpUser.Save()
                                    Exit Sub

                                ElseIf New TimeSpan(tmpUser.DayStartHour, tmpUser.DayStartMinute, 0) >= Date.Now.TimeOfDay Then
                                    Logger("Code1001", "Denied")
                                    ' The " 00" format gives two digits with a leading space, for
                                    ' example " 08" and " 05", and both are passed into the
                                    ' DeniedText_timestart_hour template.
                                    Logger("Code1094", String.Format(DeniedText_timestart_hour, tmpUser.DayStartHour.ToString(" 00"), tmpUser.DayStartMinute.ToString(" 00")))
                                    ResultUserLogon(User, tmpUser.ID, 7)
                                    Exit Sub

                                ElseIf New TimeSpan(tmpUser.DayEndHour, tmpUser.DayEndMinute, 59) <= Date.Now.TimeOfDay Then
                                    Logger("Code1001", "Denied")
                                    Logger("Code1094", String.Format(DeniedText_timeout_hour, tmpUser.DayEndHour.ToString(" 00"), tmpUser.DayEndMinute.ToString(" 00")))
                                    ResultUserLogon(User, tmpUser.ID, 8)
                                    Exit Sub

                                ElseIf tmpUser.NoWeekEnd AndAlso (Date.Now.DayOfWeek = DayOfWeek.Saturday Or Date.Now.DayOfWeek = DayOfWeek.Sunday) Then
                                    'No Weekend
                                    Logger("Code1001", "Denied")
                                    Logger("Code1094", DeniedText_Weekend)
                                    ResultUserLogon(User, tmpUser.ID, 9)
                                    Exit Sub

                                ElseIf tmpUser.NeedToken Then

                                    If TokenEnabled(tmpUser.TokenSystem) Then
                                        Dim activeToken As TokenValidationItem = GetToken(tmpUser.TokenSystem)

                                        ' The third command part carries the token, decrypted the
                                        ' same way as the other fields.
                                        If StringSeperator.Length = 3 Then
                                            Dim Token As String = (StringSeperator(2).Replace("UserName:", ""))
                                            Token = IAM.Decrypt(Token)
                                            ' TokenState starts as True, meaning denied, and only
                                            ' an explicit ResultSuccessful clears it. A missing
                                            ' activeToken, an exception or an unlisted return
                                            ' value therefore all end in the TokenSystemError
                                            ' denial below.
                                            Dim TokenState As Boolean = True
                                            Try
                                                If Not activeToken Is Nothing Then
                                                    Dim UserPro As New TercomToTerminalUserProperty(tmpUser)
                                                    ' The plugin receives the session, a property
                                                    ' wrapper around the user, the user's WebID, the
                                                    ' decrypted credentials, the submitted token and the
                                                    ' local IP, and returns a success, fail or error
                                                    ' result.
                                                    Dim TokenResult As ITerminalTokenValidation.TokenRetrunvals = activeToken.Worker.ValidateToken(SessionID, UserPro, tmpUser.WebID, User, PassWord, Token, LocalIP)
                                                    UserPro = Nothing
                                                    Select Case TokenResult

                                                        Case ITerminalTokenValidation.TokenRetrunvals.ResultSuccessful
                                                            TokenState = False
                                                        ' A rejected token reports code 51 and records which
                                                        ' token system rejected it. A failure to save that
                                                        ' log entry is recorded as -1003.
                                                        Case ITerminalTokenValidation.TokenRetrunvals.ResultFail
                                                            Logger("Code1001", "Denied")
                                                            Logger("Code1094", DeniedText_WrongToken2)
                                                            ResultUserLogon(User, tmpUser.ID, 51)
                                                            Try

                                                                With New TerminalLog
                                                                    .UserID = tmpUser.ID
                                                                    .Message = "Client wrong Token from " & context.Request.ServerVariables("REMOTE_ADDR") & " for " & User & " with " & activeToken.Name
                                                                    .Save()
                                                                End With
                                                            Catch ex As Exception
                                                                DbErrorLog(-1003, ex.ToString)

                                                            End Try
                                                            Exit Sub
                                                        ' A token-system error logs the fault and leaves
                                                        ' with the TokenSystemError reason only, without
                                                        ' calling ResultUserLogon.
                                                        Case ITerminalTokenValidation.TokenRetrunvals.ResultError
                                                            Logger("Code1001", "Denied")
                                                            Logger("Code1094", DeniedText_TokenSystemError)
                                                            Try

                                                                With New TerminalLog
                                                                    .UserID = tmpUser.ID
                                                                    .Message = "Client Token fault from " & context.Request.ServerVariables("REMOTE_ADDR") & " for " & User & " with " & activeToken.Name
                                                                    .Save()
                                                                End With
                                                            Catch ex As Exception
                                                                DbErrorLog(-1003, ex.ToString)

                                                            End Try
                                                            Exit Sub
                                                    End Select
                                                End If
                                            Catch Ex As Exception
                                                ' Any exception from the plugin call, including from
                                                ' the property wrapper, is recorded as -2001 and
                                                ' forces the denial below.
                                                DbErrorLog(-2001, Ex.ToString)
                                                TokenState = True
                                            End Try
                                            If TokenState Then
                                                Logger("Code1001", "Denied")
                                                Logger("Code1094", DeniedText_TokenSystemError)
                                                Exit Sub
                                            End If
                                        Else
                                            ' With only two parts, the plugin is asked to generate
                                            ' a token for this session instead of validating one.
                                            Dim TokenState As Boolean = True
                                            Try
                                                If Not activeToken Is Nothing Then
                                                    Dim UserPro As New TercomToTerminalUserProperty(tmpUser)
                                                    ' After a successful generation, the Logger keys
                                                    ' send the client everything it needs to prompt for
                                                    ' the token: localised texts for lcid, the QR image
                                                    ' as Base64, minimum and maximum lengths, and
                                                    ' captions.
                                                    If activeToken.Worker.GenerateToken(SessionID, UserPro, tmpUser.WebID, User, PassWord, LocalIP) Then
                                                        Logger("Code1001", "Token")
                                                        Logger("Code1091_Token", activeToken.Worker.TokenText(SessionID, ITerminalTokenValidation.TokenTexts.OkScreenToken, lcid))
                                                        Logger("Code1091_PrompTokenMobile", activeToken.Worker.TokenText(SessionID, ITerminalTokenValidation.TokenTexts.OkMobileToken, lcid))
                                                        Logger("Code1091_PromptAddMobile", activeToken.Worker.TokenText(SessionID, ITerminalTokenValidation.TokenTexts.PromptMobileaddres, lcid))
                                                        Logger("Code1091_PromptContinue", activeToken.Worker.TokenText(SessionID, ITerminalTokenValidation.TokenTexts.PromptMobileContinue, lcid))
                                                        Logger("Code1091_TokenGIF", Convert.ToBase64String(activeToken.Worker.TokenQRPng(SessionID)))
                                                        Logger("Code1091_TokenMinLength", activeToken.Worker.TokenMinLength(SessionID))
                                                        Logger("Code1091_TokenMaxLength", activeToken.Worker.TokenMaxLength(SessionID))
                                                        Logger("Code1091_TokenCaptionGeneric", activeToken.Worker.TokenText(SessionID, ITerminalTokenValidation.TokenTexts.CaptionGeneric, lcid))

                                                        Logger("Code1091_TokenCaptionMobile", activeToken.Worker.TokenText(SessionID, ITerminalTokenValidation.TokenTexts.CaptionMobile, lcid))
                                                        Logger("Code1091_TokenCaptionScreen", activeToken.Worker.TokenText(SessionID, ITerminalTokenValidation.TokenTexts.CaptionScreen, lcid))
                                                        Try
                                                            With New TerminalLog
                                                                .UserID = tmpUser.ID
                                                                .Message = "Client Token generate from " & context.Request.ServerVariables("REMOTE_ADDR") & " for " & User & " with " & activeToken.Name
                                                                .Save()
                                                            End With
                                                        Catch ex As Exception
                                                            DbErrorLog(-1005, ex.ToString)
                                                        End Try
                                                        ' Successful generation clears TokenState, so this
                                                        ' block does not deny and execution continues after
                                                        ' the token checks. A failed generation keeps it
                                                        ' True and ends in the TokenSystemError denial.
                                                        TokenState = False
                                                    Else
                                                        Try
                                                            With New TerminalLog
                                                                .UserID = tmpUser.ID
                                                                .Message = "Client Token generate fault from " & context.Request.ServerVariables("REMOTE_ADDR") & " for " & User & " with " & activeToken.Name
                                                                .Save()
                                                            End With
                                                        Catch ex As Exception
                                                            DbErrorLog(-1006, ex.ToString)
                                                        End Try
                                                    End If
                                                    UserPro = Nothing
                                                End If
                                            Catch Ex As Exception
                                                DbErrorLog(-2001, Ex.ToString)
                                                TokenState = True
                                            End Try
                                            If TokenState Then
                                                Logger("Code1001", "Denied")
                                                Logger("Code1094", DeniedText_TokenSystemError)
                                                Exit Sub
                                            End If
                                        End If

                                    Else
                                        ' Built-in token check for three parts. An empty decrypted
                                        ' token gives code 50, a token that does not match
                                        ' LastToken gives 51, and an expired token gives 52; each
                                        ' writes a TerminalLog entry.
                                        If StringSeperator.Length = 3 Then
                                            Dim Token As String = (StringSeperator(2).Replace("UserName:", ""))
                                            Token = IAM.Decrypt(Token)
                                            If String.IsNullOrEmpty(Token) Then
                                                Logger("Code1001", "Denied")
                                                Logger("Code1094", DeniedText_WrongToken)
                                                ResultUserLogon(User, tmpUser.ID, 50)
                                                Try

                                                    With New TerminalLog
                                                        .UserID = tmpUser.ID
                                                        .Message = "Client no Token from " & context.Request.ServerVariables("REMOTE_ADDR") & " for " & User
                                                        .Save()
                                                    End With
                                                Catch ex As Exception
                                                    DbErrorLog(-1002, ex.ToString)

                                                End Try

                                                Exit Sub
                                            End If

                                            'Check the old token
                                            If Token.Equals(tmpUser.LastToken) Then
                                            Else
                                                Logger("Code1001", "Denied")
                                                Logger("Code1094", DeniedText_WrongToken2)
                                                ResultUserLogon(User, tmpUser.ID, 51)
                                                Try

                                                    With New TerminalLog
                                                        .UserID = tmpUser.ID
                                                        .Message = "Client wrong Token from " & context.Request.ServerVariables("REMOTE_ADDR") & " for " & User
                                                        .Save()
                                                    End With
                                                Catch ex As Exception
                                                    DbErrorLog(-1003, ex.ToString)

                                                End Try
                                                Exit Sub
                                            End If
                                            ' A token stays valid for TokenUseTimeMinutes after
                                            ' DateToken. For example, with a token saved at 10:00
                                            ' and a 5-minute setting, it is refused from 10:05
                                            ' onward.
                                            If Date.Now >= tmpUser.DateToken.AddMinutes(SysConfig.TokenUseTimeMinutes) Then
                                                Logger("Code1001", "Denied")
                                                Logger("Code1094", String.Format(DeniedText_TokenFail, SysConfig.TokenUseTimeMinutes.ToString))
                                                ResultUserLogon(User, tmpUser.ID, 52)
                                                Try

                                                    With New TerminalLog
                                                        .UserID = tmpUser.ID
                                                        .Message = "Client Token invalid from " & context.Request.ServerVariables("REMOTE_ADDR") & " for " & User
                                                        .Save()
                                                    End With
                                                Catch ex As Exception
                                                    DbErrorLog(-1004, ex.ToString)

                                                End Try
                                                Exit Sub
                                            End If

                                        Else
                                            ' Builds a new token from a GUID in "N" format (32 hex
                                            ' digits, upper-cased) and keeps the first TokenLength
                                            ' characters. A TokenLength above 32 makes Substring
                                            ' throw, which ends in the outer -1000 handler.
                                            Dim strToken As String
                                            Dim T As Guid = Guid.NewGuid()
                                            strToken = (T.ToString("N")).ToUpper()
                                            strToken = strToken.Substring(0, SysConfig.TokenLength)
                                            ' The token is stored on the user and then passed to
                                            ' SaveToken2Files together with lcid. The client is
                                            ' told "Token" so that it sends a second request with
                                            ' three parts.
                                            If tmpUser.SaveToken(strToken) Then
                                                SaveToken2Files(tmpUser, strToken, lcid)
                                                Logger("Code1001", "Token")
                                                Try
                                                    With New TerminalLog
                                                        .UserID = tmpUser.ID
                                                        .Message = "Client Token generate from " & context.Request.ServerVariables("REMOTE_ADDR") & " for " & User
                                                        .Save()
                                                    End With
                                                Catch ex As Exception
                                                    DbErrorLog(-1005, ex.ToString)

                                                End Try

                                            Else
                                                Try

                                                    With New TerminalLog
                                                        .UserID = tmpUser.ID
                                                        .Message = "Client Token datafault from " & context.Request.ServerVariables("REMOTE_ADDR") & " for " & User
                                                        .Save()
                                                    End With
                                                Catch ex As Exception
                                                    DbErrorLog(-1006, ex.ToString)

                                                End Try
                                                Logger("Code1001", "Denied")
                                                Logger("Code1094", DeniedText_TokenWrongData)
                                                ResultUserLogon(User, tmpUser.ID, 53)
                                            End If
                                            ' Both the success and the failure of token generation
                                            ' end the request here, so a two-part request with a
                                            ' built-in token never reaches the server-list step.
                                            Exit Sub
                                        End If
                                    End If
                                End If
                                ' Persists changes made so far, such as LogonUser bookkeeping,
                                ' before the server data is built.
                                tmpUser.Save()

                                Logger("setup", tmpUser.SetupID.ToString("N"))
                                Logger("user", tmpUser.ID)
                                ' vpnactive is True when the VPNLogout flag is not set, and
                                ' VPNAssistent is True when the UseAssistent flag is not set; the
                                ' bits are sent inverted.
                                Logger("vpnactive", Not (tmpUser.UserFlag And TerminalUser.UserFlags.VPNLogout) = TerminalUser.UserFlags.VPNLogout)
                                Logger("VPNAssistent", Not (tmpUser.UserFlag And TerminalUser.UserFlags.UseAssistent) = TerminalUser.UserFlags.UseAssistent)

                                ' Fetches the per-user server rows for a client logon. Each row is
                                ' then adjusted in place before the table is attached to
                                ' ds_server.
                                Dim ServerDt As DataTable = tmpUser.GetServerLogonData(SessionID, LocalIP, ClientVersion, TerminalUser.LogonDataModes.ClientLogon)


                                For Each r As DataRow In ServerDt.Rows
                                    ' Rows with uservnc 2 and hostvnc 0 get hostvnc -1 and receive
                                    ' the matched user name, password and domain, each encrypted
                                    ' with IAM.Encrypt, so the client can pass the logon
                                    ' credentials through.
                                    If r("uservnc") = 2 AndAlso r("hostvnc") = 0 Then
                                        r.BeginEdit()
                                        r.Item("hostvnc") = -1
                                        r.Item("vnctitle") = IAM.Encrypt(UserName)
                                        r.Item("vncPW") = IAM.Encrypt(PassWord)
                                        r.Item("vncDomain") = IAM.Encrypt(Domain)
                                        r.EndEdit()
                                    End If
                                    ' ClientAliveInterval is overwritten from configuration only
                                    ' when the column exists in the returned table.
                                    If ServerDt.Columns.Contains("ClientAliveInterval") Then
                                        r.BeginEdit()
                                        r.Item("ClientAliveInterval") = SysConfig.ClientAliveInterval
                                        r.EndEdit()
                                    End If
                                    ' Rows without a pcsrvanswer column, or with it False, have
                                    ' title, local path and arguments run through SetArgsData with
                                    ' the user. Rows with it True are instead handled with the
                                    ' server_app table below.
                                    If ServerDt.Columns.Contains("pcsrvanswer") = False OrElse r.Item("pcsrvanswer") = False Then
                                        r.BeginEdit()
                                        'Only set overwrite ID 20070427
                                        r.Item("pcsrvtitle") = SetArgsData(r.Item("pcsrvtitle"), tmpUser)
                                        r.Item("srvlocalpath") = SetArgsData(r.Item("srvlocalpath"), tmpUser)
                                        r.Item("pararguments") = SetArgsData(r.Item("pararguments"), tmpUser)
                                        r.EndEdit()
                                    End If


                                    ' Plugin rows: the state column holds a plugin GUID. A
                                    ' registered plugin rewrites the row as ServerType 3 with its
                                    ' execute code, script and flag. An unknown GUID, an
                                    ' unparsable state or a processing failure downgrades the row
                                    ' to uservnc 1, and a processing failure also resets hostvnc
                                    ' to 0.
                                    If ServerDt.Columns.Contains("PlugInClientUID") Then
                                        If ServerDt.Columns.Contains("state") Then
                                            If Not String.IsNullOrEmpty(r.Item("state")) Then

                                                Try
                                                    Dim plugIN As Guid = New Guid(r.Item("state").ToString)
                                                    If _PlugInControll.PlugIns.Count > 0 AndAlso _PlugInControll.PlugIns.ContainsKey(plugIN) Then
                                                        ' Call Plugin

                                                        Dim mainFunction As PlugInClientProcessor = _PlugInControll.PlugIns(plugIN).CreatePlugInClient
                                                        Try
                                                            ' The processor needs the row ID, the language and
                                                            ' the plugin controller as its data source before
                                                            ' Process is called.
                                                            mainFunction.AccessID = CInt(r.Item("ID"))
                                                            mainFunction.LCID = lcid
                                                            mainFunction.DB = _PlugInControll
                                                            If mainFunction.Process Then
                                                                '20201014 append starttype

                                                                r.BeginEdit()
                                                                r.Item("ServerType") = 3
                                                                r.Item("PlugInClientUID") = mainFunction.ExecuteCode
                                                                r.Item("srvlocalpath") = mainFunction.ExecuteScriptCode

                                                                r.Item("pararguments") = CInt(mainFunction.PlugInClientFlag)
                                                                r.EndEdit()
                                                            Else
                                                                Trace.WriteLine("PlugIn " & plugIN.ToString & " with error " & mainFunction.ErrorText & ControlChars.CrLf)
                                                                r.BeginEdit()

                                                                r.Item("uservnc") = 1
                                                                r.Item("hostvnc") = 0

                                                                r.EndEdit()

                                                            End If
                                                        Finally
                                                            ' The processor is disposed whether Process
                                                            ' succeeds, fails or throws; an exception then
                                                            ' reaches the surrounding Catch, which sets uservnc
                                                            ' to 1.
                                                            If Not mainFunction Is Nothing Then mainFunction.Dispose()

                                                        End Try
                                                    Else
                                                        r.BeginEdit()
                                                        r.Item("uservnc") = 1
                                                        r.EndEdit()
                                                    End If
                                                Catch ex As Exception
                                                    r.BeginEdit()
                                                    r.Item("uservnc") = 1
                                                    r.EndEdit()

                                                End Try
                                            End If
                                        End If

                                    End If

                                Next

                                ' ServerDt becomes part of the shared ds_server data set. Adding a
                                ' table whose name is already present there throws, which the
                                ' outer handler reports as -1000.
                                ds_server.Tables.Add(ServerDt)
                                ' The application table is added only when ServerDt carries
                                ' pcsrvanswer, and it is then reached by the name server_app.
                                ' Without the column, the check below finds server_app only if a
                                ' table with that name is already in ds_server.
                                If ServerDt.Columns.Contains("pcsrvanswer") = True Then
                                    ds_server.Tables.Add(tmpUser.GetServerAppData(SysConfig.AppIconPath, LocalIP))

                                    ' Each application row gets its arguments substituted, and
                                    ' then its display text is rebuilt. For example, a title "Open
                                    ' %1" with path "C:\app.exe" becomes "Open C:\app.exe", is
                                    ' passed through SetArgsData once more and stored back in
                                    ' srvlocalpath.
                                    For Each r As DataRow In ds_server.Tables("server_app").Rows
                                        r.BeginEdit()
                                        r.Item("srvlocalpath") = SetArgsData(r.Item("srvlocalpath"), tmpUser)
                                        r.Item("pararguments") = SetArgsData(r.Item("pararguments"), tmpUser)
                                        Dim sAppTitle As String = ""
                                        If Not String.IsNullOrEmpty(r.Item("pcsrvtitle")) Then
                                            sAppTitle = r.Item("pcsrvtitle")
                                            sAppTitle = sAppTitle.Replace("%1", r.Item("srvlocalpath"))
                                        Else
                                            sAppTitle = r.Item("srvlocalpath")
                                        End If
                                        r.Item("srvlocalpath") = SetArgsData(sAppTitle, tmpUser)
                                        r.EndEdit()

                                    Next
                                End If

                                ' Having no application table, or an empty one, means nothing can
                                ' be started, so the attempt is denied with code 60 even though
                                ' the credentials were valid.
                                If ds_server.Tables("server_app") Is Nothing OrElse ds_server.Tables("server_app").Rows.Count = 0 Then
                                    Logger("Code1001", "Denied")
                                    Logger("Code1094", DeniedText_NoServerFound)
                                    ResultUserLogon(User, tmpUser.ID, 60)
                                    Exit Sub
                                End If

                                Logger("Get Client Flag", CInt(tmpUser.UserFlag))
                                ' Template paths beginning "~/" are resolved under
                                ' ClientHtmlTemplatePath; other values are used as given. The file
                                ' content is sent as starturl, and a missing file only writes a
                                ' HtmlFileNotFound system log entry, without denying.
                                If Not String.IsNullOrEmpty(tmpUser.HtmlStarterPage) Then
                                    Dim tmppath As String = tmpUser.HtmlStarterPage
                                    If tmppath.StartsWith("~/") Then
                                        tmppath = Path.Combine(SysConfig.ClientHtmlTemplatePath, tmppath.Substring(2))
                                    End If

                                    Dim finfo As New FileInfo(tmppath)
                                    If finfo.Exists Then
                                        'send file here
                                        Logger("starturl", File.ReadAllText(tmppath))
                                    Else
                                        With New TerminalLog
                                            .EventID = TerminalLog.EventIDs.HtmlFileNotFound
                                            .EventType = TerminalLog.EventTypes.System
                                            .SaaSServer = c_SaasServerName
                                            .UserID = tmpUser.ID
                                            .Message = "File not found! Client UserName " & tmpUser.NumberUserName & " use the logon template " & tmppath & " set user logon not deinited"
                                            .Save()
                                        End With


                                    End If
                                End If


                                ' A non-zero MsgBoxTemplateCounter shows the message. Positive
                                ' counters count down, for example 2 shows the message and leaves
                                ' 1, and reaching 0 stops it. Negative counters never change, so
                                ' the message shows on every logon. The decrement is persisted by
                                ' the final tmpUser.Save.
                                If Not String.IsNullOrEmpty(tmpUser.MsgBoxTemplate) AndAlso tmpUser.MsgBoxTemplateCounter <> 0 Then


                                    Dim tmppath As String = tmpUser.MsgBoxTemplate
                                    If tmppath.StartsWith("~/") Then
                                        tmppath = Path.Combine(SysConfig.MsgTemplatePath, tmppath.Substring(2))
                                    End If

                                    Dim finfo As New FileInfo(tmppath)
                                    If finfo.Exists Then
                                        'send file here
                                        Logger("MsgBoxtext", FormatMsgBoxText(tmpUser, File.ReadAllText(tmppath)))
                                        If tmpUser.MsgBoxTemplateCounter > 0 Then
                                            tmpUser.MsgBoxTemplateCounter -= 1
                                        End If
                                    Else
                                        With New TerminalLog
                                            .EventID = TerminalLog.EventIDs.HtmlFileNotFound
                                            .EventType = TerminalLog.EventTypes.System
                                            .SaaSServer = c_SaasServerName
                                            .UserID = tmpUser.ID
                                            .Message = "Message file not found! Client UserName " & tmpUser.NumberUserName & " use the logon template " & tmppath & " set user logon not deinited"
                                            .Save()
                                        End With

                                    End If
                                End If

                                ' The update check runs unless the user is marked NoUpdatable. The
                                ' default setup path is ClientSetupPath combined with the setup
                                ' file constant, and it is replaced by the user's template folder
                                ' when that directory exists.
                                If Not tmpUser.ClientUpdateFlags = TerminalUser.ClientUpdatesFlags.NoUpdatable Then


                                    Dim ClientSetupPath As String = Path.Combine(SysConfig.ClientSetupPath, c_ClientSetupFile)
                                    Dim UserClientSetupPath As String = ""
                                    If Not String.IsNullOrEmpty(tmpUser.ClientTemplateFolder) Then
                                        UserClientSetupPath = Path.Combine(SysConfig.ClientSetupPath, tmpUser.ClientTemplateFolder)
                                        If Directory.Exists(UserClientSetupPath) Then
                                            ClientSetupPath = UserClientSetupPath
                                        Else
                                            UserClientSetupPath = ""
                                        End If
                                    End If
                                    Dim InfoFile As String = Path.Combine(ClientSetupPath, c_ClientInfoFile)

                                    ' The required version is read from the client info INI file,
                                    ' with a fallback value. If the text cannot be parsed, the
                                    ' version stays 0.0.0.0.
                                    If File.Exists(InfoFile) Then
                                        Dim inIData As TORBELIO.INI.IniData = TORBELIO.INI.IniData.Load(InfoFile)
                                        Dim VersionText As String = inIData.Sections(c_ClientSection_Version)(c_ClientInfoFile_Value1, c_ClientInfoFile_Fallback)

                                        Dim Version As New Version(0, 0, 0, 0)

                                        Try
                                            Version = New Version(VersionText)
                                        Catch ex As Exception
                                        End Try

                                        ' Update hints are sent only when the client is older than
                                        ' the published version. The updater URL gets a trailing
                                        ' slash if it has none, then "setup/" and the SetupID in
                                        ' "N" format.
                                        If ClientVersion.CompareTo(Version) < 0 Then
                                            Logger("UpdateFlag", CInt(tmpUser.ClientUpdateFlags))
                                            Logger("updater", (IIf(SysConfig.ClientAccessUrl.EndsWith("/"), SysConfig.ClientAccessUrl, SysConfig.ClientAccessUrl & "/")) & "setup/" & tmpUser.SetupID.ToString("N"))
                                        End If
                                    End If

                                End If

                                ' The script starter page follows the same "~/" resolution and
                                ' missing-file logging as the HTML starter page, and it is sent as
                                ' scripturl.
                                If Not String.IsNullOrEmpty(tmpUser.ScriptStarterPage) Then
                                    Dim tmppath As String = tmpUser.ScriptStarterPage
                                    If tmppath.StartsWith("~/") Then
                                        tmppath = Path.Combine(SysConfig.ClientHtmlTemplatePath, tmppath.Substring(2))
                                    End If

                                    Dim finfo As New FileInfo(tmppath)
                                    If finfo.Exists Then
                                        'send file here
                                        Logger("scripturl", File.ReadAllText(tmppath))
                                    Else
                                        With New TerminalLog
                                            .EventID = TerminalLog.EventIDs.HtmlFileNotFound
                                            .EventType = TerminalLog.EventTypes.System
                                            .SaaSServer = c_SaasServerName
                                            .UserID = tmpUser.ID
                                            .Message = "Script file not found! Client UserName " & tmpUser.NumberUserName & " use the logon template " & tmppath & " set user logon not deinited"
                                            .Save()
                                        End With


                                    End If
                                End If
                                ' Adds client-side columns to server_app. "local" numbers the rows
                                ' 1, 2, 3 in table order, and "msis" is set to an empty byte array
                                ' on every row.
                                Dim OwnTable As DataTable = ds_server.Tables("server_app")
                                OwnTable.Columns.Add("local", GetType(Integer))
                                Dim Icocolum As DataColumn = OwnTable.Columns.Add("appicon", GetType(Byte()))
                                Dim Contentcolum As DataColumn = OwnTable.Columns.Add("msis", GetType(Byte()))
                                OwnTable.Columns.Add("msitext", GetType(String))
                                Dim Local As Integer = 0
                                For Each r As DataRow In OwnTable.Rows
                                    Local += 1
                                    r.BeginEdit()
                                    r.Item("local") = Local
                                    ' Here state holds an MSI text path. "~/" resolves under the
                                    ' msi subfolder of ClientHtmlTemplatePath, and the file text
                                    ' goes into msitext, or a HtmlFileNotFound entry is logged.
                                    If Not String.IsNullOrEmpty(r.Item("state")) Then
                                        Dim msi As String = r.Item("state")


                                        If msi.StartsWith("~/") Then
                                            msi = Path.Combine(Path.Combine(SysConfig.ClientHtmlTemplatePath, "msi"), msi.Substring(2))
                                        End If

                                        Dim finfo As New FileInfo(msi)
                                        If finfo.Exists Then
                                            'send file here
                                            r.Item("msitext") = File.ReadAllText(msi)
                                        Else
                                            With New TerminalLog
                                                .EventID = TerminalLog.EventIDs.HtmlFileNotFound
                                                .EventType = TerminalLog.EventTypes.System
                                                .SaaSServer = c_SaasServerName
                                                .UserID = tmpUser.ID
                                                .Message = "MSI file not found! Client UserName " & tmpUser.NumberUserName & " use the install MSI " & msi & " set user logon not deinited"
                                                .Save()
                                            End With

                                        End If
                                    End If
                                    ' The icon comes from pcsrvanswer when it holds data. A DBNull
                                    ' or zero-length value, or a failed assignment, falls back to
                                    ' the built-in pcstudioico resource.
                                    If IsDBNull(r.Item("pcsrvanswer")) OrElse r.Item("pcsrvanswer").Length = 0 Then
                                        r.Item("appicon") = My.Resources.pcstudioico
                                    Else
                                        Try
                                            r.Item("appicon") = r.Item("pcsrvanswer")
                                        Catch ex As Exception
                                            r.Item("appicon") = My.Resources.pcstudioico
                                        End Try

                                    End If
                                    r.Item("msis") = New Byte() {}

                                    ' Local detection stays enabled only when a test URL (system
                                    ' or user) and a result key are both available; otherwise the
                                    ' row's flag is cleared. User-specific URL and result values
                                    ' override the system ones, and a timeout of 0 or less becomes
                                    ' 1000.
                                    If r.Item("SetAlternateLocalDetectUrl") = True Then
                                        If (String.IsNullOrEmpty(SysConfig.LocalTestUrl) AndAlso String.IsNullOrEmpty(tmpUser.AlternateLocalDetectUrl)) OrElse String.IsNullOrEmpty(SysConfig.LocalResultKey) Then
                                            'Ignore Local Test
                                            r.Item("SetAlternateLocalDetectUrl") = False
                                        Else
                                            If String.IsNullOrEmpty(tmpUser.AlternateLocalDetectUrl) Then
                                                r.Item("LocalTestUrl") = SysConfig.LocalTestUrl
                                            Else
                                                r.Item("LocalTestUrl") = tmpUser.AlternateLocalDetectUrl
                                            End If
                                            If String.IsNullOrEmpty(tmpUser.AlternateLocalTestResult) Then
                                                r.Item("Listner") = SysConfig.LocalResultKey
                                            Else
                                                r.Item("Listner") = tmpUser.AlternateLocalTestResult
                                            End If
                                            If SysConfig.LocalTestTimeOut > 0 Then
                                                r.Item("LocalTestTimeOut") = SysConfig.LocalTestTimeOut
                                            Else
                                                r.Item("LocalTestTimeOut") = 1000
                                            End If
                                        End If
                                    End If
                                    r.EndEdit()
                                Next
                                OwnTable = Nothing
                                ' The original logon name and domain are stored and saved together
                                ' with earlier changes such as the MsgBox counter, just before the
                                ' client is told "Accepted".
                                tmpUser.OrginLastLogonUser = User
                                tmpUser.OrginLastLogonDomain = Domain
                                tmpUser.Save()
                                Logger("Code1001", "Accepted")
                                Try
                                    With New TerminalLog
                                        ' Writes the audit record of the successful logon. The
                                        ' exception handler around it and the connector calls
                                        ' records failures as -1008 without changing the Accepted
                                        ' result already reported.
                                        .EventID = TerminalLog.EventIDs.UserLogon
                                        .EventType = TerminalLog.EventTypes.Audit
                                        .SaaSServer = c_SaasServerName
                                        .UserID = tmpUser.ID
                                        .Message = "Client Logon from " & context.Request.ServerVariables("REMOTE_ADDR") & " for " & User
                                        .Save()
                                    End With
                                    ' For non-pool users with external validation active, every
                                    ' identity connector whose worker implements ITerminalIdenty
                                    ' is told of the logon with a user property wrapper, the user
                                    ' ID and the local IP.
                                    If tmpUser.UsePoolUser = False AndAlso IsExternalValidate() Then
                                        For Each usrm In _IdentyConnectivity
                                            If Not usrm Is Nothing Then
                                                Dim ItemIden As ITerminalIdenty = TryCast(usrm.Worker, ITerminalIdenty)
                                                If Not ItemIden Is Nothing Then
                                                    Dim UserPro As New TercomToTerminalUserProperty(tmpUser)
                                                    usrm.Worker.UserLogon(UserPro, tmpUser.ID, LocalIP)
                                                    UserPro = Nothing
                                                End If
                                            End If
                                        Next
                                    End If
                                Catch ex As Exception
                                    DbErrorLog(-1008, ex.ToString)

                                End Try
                            Else
                                ' tmpUser is Nothing here when the name was unknown, the external
                                ' validation gave no positive id, or the password field was empty
                                ' under mandatory validation; all of these report code 20 with
                                ' user id 0.
                                Logger("Code1001", "Denied")
                                Logger("Code1094", DeniedText_WrongPass)
                                ResultUserLogon(User, 0, 20)
                            End If
                        Else
                            Logger("Code1001", "Denied")
                            Logger("Code1094", DeniedText_Code1091)
                            ResultUserLogon("", 0, 1091)
                        End If
                    Else
                        Logger("Code1001", "Denied")
                        Logger("Code1094", DeniedText_Code1092)
                        ResultUserLogon("", 0, 1092)
                    End If
                Else
                    Logger("Code1001", "Denied")
                    Logger("Code1094", DeniedText_Code1093)
                    ResultUserLogon("", 0, 1093)
                End If
            Catch ex As Exception
                ' Records the full exception as -1000 and includes its text in the
                ' DeniedText_Code1096 reason. No ResultUserLogon code is produced for this path.
                DbErrorLog(-1000, ex.ToString)

                Logger("Code1001", "Denied")
                Logger("Code1094", String.Format(DeniedText_Code1096, ex.ToString))

            End Try

        Else
            ' Reached when the request body is empty (ContentLength 0), denying with code 1095
            ' before any command parsing.
            Logger("Code1001", "Denied")
            Logger("Code1094", DeniedText_Code1095)
            ResultUserLogon("", 0, 1095)
        End If

    End Sub

End Class
