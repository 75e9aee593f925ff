Imports TORBELIO.Terminal.IdentyInterface
Imports TORBELIO.Terminal.TerminalData
Imports ss = TORBELIO.IAM.ServicePlugin.Interfaces.SessionStates
Imports rs = TORBELIO.IAM.ServicePlugin.Interfaces.RDPSharingRoles
Imports ac = TORBELIO.Terminal.IdentyInterface.ITerminalIdenty.AllowedClientDevice
Imports TORBELIO.Terminal.TerminalData.TerminalNetworkApplication

Partial Public Class WebMapper
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Holds the plug-in worker that last reported success in ValidateUserMust or
    ''' ChangeUserPassword. GetAuthUserID reads its current user ID, and UserLogoff clears it once a
    ''' known user has been processed.
    ''' </summary>
    Private _ValidatedIdenty As TORBELIO.Terminal.IdentyInterface.ITerminalIdenty
    ''' <summary>
    ''' IsExternalValidate fills this on its first call, in settings order. Until then it stays
    ''' Nothing, and ValidateUserMust and ChangeUserPassword then fail inside their loops and return
    ''' ResultError from their Catch blocks.
    ''' </summary>
    Private _ExternalValidateList As System.Collections.Generic.List(Of ExternalValidateEntry)
    ''' <summary>
    ''' IsExternalToken fills this on its first call. It is keyed by the ID each token worker
    ''' reports after Init, not by the settings index, so HasExternalToken and GetExternalToken must
    ''' be given that worker ID.
    ''' </summary>
    Private _ExternalTokenList As System.Collections.Generic.Dictionary(Of System.Guid, ExternalTokenEntry)

#Region "External Validation"

#Region "Configuration"
#Region "Properteies"
    ''' <summary>
    ''' Is true if WebClient must validate by ExternalValidation 
    ''' </summary>
    Public ReadOnly Property MustExternalValidate() As Boolean
        Get
            ' An empty configuration means no provider can be mandatory.
            If _Settings.ExternalValidateItems.Count = 0 Then
                Return False
            End If
            ' Returns True as soon as any one configured provider is flagged mandatory. It reads
            ' settings only, so it does not depend on any plug-in assembly having been loaded.
            For Each c As TermSettings.ExternalValidate In _Settings.ExternalValidateItems
                If c.MustExternalValidate Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

#End Region
#End Region

#Region "Did the login right"

    ''' <summary>
    ''' Is true if user can use the RdpToken extern Control 
    ''' </summary>
    Private Function HasExternalToken(ByVal tokenID As String) As Boolean
        ' A null or empty ID returns False. A string that is not a valid GUID makes the Guid
        ' constructor throw, and the empty Catch turns that into False as well.
        If Not String.IsNullOrEmpty(tokenID) Then
            Try
                Dim cidentitiy As New System.Guid(tokenID)
                ' IsExternalToken loads the token plug-ins the first time it is called, so the
                ' dictionary exists before the lookup below.
                If IsExternalToken() Then
                    If Not _ExternalTokenList Is Nothing Then
                        If _ExternalTokenList.ContainsKey(cidentitiy) Then
                            Return True
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
        Return False
    End Function
    ''' <summary>
    ''' Follows the same steps as HasExternalToken but returns the matching entry. It returns
    ''' Nothing for an empty ID, a malformed GUID or an unknown ID.
    ''' </summary>
    Private Function GetExternalToken(ByVal tokenID As String) As ExternalTokenEntry
        If String.IsNullOrEmpty(tokenID) = False Then
            Try
                Dim cidentitiy As New System.Guid(tokenID)
                If IsExternalToken() Then
                    If Not _ExternalTokenList Is Nothing Then
                        If _ExternalTokenList.ContainsKey(cidentitiy) Then
                            Return _ExternalTokenList(cidentitiy)
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Is true if user can use the RdpToken extern Control 
    ''' </summary>
    Public Function IsExternalToken() As Boolean
        Dim c As Boolean = False
        Dim w As ITerminalTokenValidation = Nothing
        Try
            ' Loading happens only once per instance. Afterwards any non-Nothing dictionary makes
            ' the method return True, even an empty one. The dictionary is created before the
            ' loop, so a failure part-way leaves only the entries added so far, and later calls do
            ' not retry.
            If _ExternalTokenList Is Nothing Then
                _ExternalTokenList = New System.Collections.Generic.Dictionary(Of System.Guid, ExternalTokenEntry)
                For Each ee As TermSettings.ExternalToken In _Settings.ExternalTokenItems
                    ' The assembly is loaded from the bytes of the configured DLL file rather than
                    ' by its path.
                    Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.Load(System.IO.File.ReadAllBytes(ee.ExternalTokenDll))
                    If Not asm Is Nothing Then
                        For Each ty As Type In asm.GetTypes
                            ' The interface name is matched ignoring case. Every type in the
                            ' assembly that implements it gets its own instance, so one DLL can
                            ' add several entries.
                            If Not ty.GetInterface("TORBELIO.Terminal.IdentyInterface.ITerminalTokenValidation", True) Is Nothing Then
                                w = asm.CreateInstance(ty.FullName)
                                If Not w Is Nothing Then
                                    c = True
                                    Dim s As ExternalTokenEntry = New ExternalTokenEntry
                                    s.Index = ee.Index
                                    s.Worker = w
                                    s.Name = ee.ExternalTokenName
                                    s.DB = New TerminalDBHandler
                                    ' Init is given the entry itself and a fresh database handler.
                                    ' The entry is added whatever Init returns.
                                    Dim ii As Boolean = s.Worker.Init(s, s.DB)
                                    ' The key is read from the worker after Init, so the worker
                                    ' must have its ID by then. Dictionary.Add throws on a
                                    ' duplicate ID, which ends the whole load in the Catch below.
                                    s.ID = s.Worker.ID
                                    _ExternalTokenList.Add(s.ID, s)
                                End If
                            End If
                        Next
                    End If
                Next
            Else
                c = True
            End If
        Catch exf As Exception
            ' Errors are only traced. c keeps its value at the moment of failure, so it is True if
            ' at least one worker was created before the error.
            System.Diagnostics.Trace.WriteLine("core_exception" & exf.ToString)
        End Try
        Return c
    End Function
    ''' <summary>
    ''' Is true if WebClient must validate by ExternalValidation 
    ''' </summary>
    Public Function IsExternalValidate() As Boolean
        Dim c As Boolean = False
        Dim w As ITerminalIdenty = Nothing
        Try
            ' Loads the providers once per instance, the same way IsExternalToken does. Here
            ' entries go into a list in load order instead of a keyed dictionary.
            If _ExternalValidateList Is Nothing Then
                _ExternalValidateList = New List(Of ExternalValidateEntry)
                For Each ee As TermSettings.ExternalValidate In _Settings.ExternalValidateItems
                    Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.Load(System.IO.File.ReadAllBytes(ee.ExternalValidationDll))
                    If Not asm Is Nothing Then
                        For Each ty As Type In asm.GetTypes
                            If Not ty.GetInterface("TORBELIO.Terminal.IdentyInterface.ITerminalIdenty", True) Is Nothing Then
                                w = asm.CreateInstance(ty.FullName)
                                If Not w Is Nothing Then
                                    c = True
                                    Dim s As ExternalValidateEntry = New ExternalValidateEntry
                                    s.Index = ee.Index
                                    s.Worker = w
                                    ' The mandatory flag is copied so that ValidateUserMust can
                                    ' choose only the providers that must validate.
                                    s.Must = ee.MustExternalValidate
                                    s.Name = ee.ExternalValidationName
                                    s.DB = New TerminalDBHandler
                                    Dim ii As Boolean = s.Worker.Init(s, s.DB)
                                    ' Append order decides the order in which ValidateUserMust and
                                    ' ChangeUserPassword try the providers.
                                    _ExternalValidateList.Add(s)
                                End If
                            End If
                        Next
                    End If
                Next
            Else
                c = True
            End If
        Catch exf As Exception
            System.Diagnostics.Trace.WriteLine("core_exception" & exf.ToString)
        End Try
        Return c
    End Function

    Public Function GetMatchUserName(ByVal Username As String, ByRef Domain As String) As String
        Dim cOrg As String = Username
        Try
            Dim cUser As String = Username
            Domain = ""
            If Username.IndexOf("\") > -1 Then
                Dim s() As String = Username.Split(New Char() {"\"c}, 2)
                If s.Length = 2 Then
                    cUser = s(1)
                    Domain = s(0)
                End If
            End If
            Return cUser
        Catch ex As Exception
            Return cOrg
        End Try
    End Function

    ''' <summary>
    ''' -1 means no provider has validated a user yet in this instance, or UserLogoff has cleared
    ''' it.
    ''' </summary>
    Public Function GetAuthUserID() As Integer
        Try
            If Not _ValidatedIdenty Is Nothing Then
                Return _ValidatedIdenty.CurrentUserID
            End If
            Return -1
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Tries only the mandatory providers, in list order, and stops at the first success. That
    ''' provider then supplies Domain and becomes _ValidatedIdenty. If none succeeds, the result of
    ''' the last mandatory provider tried is returned, or ResultError when there were none. Domain
    ''' is left untouched unless a provider succeeds.
    ''' </summary>
    Public Function ValidateUserMust(ByVal UserName As String, ByVal Password As String, ByVal UserData As String, ByRef Domain As String) As ITerminalIdenty.IdentyRetrunvals
        Try
            Dim ret As ITerminalIdenty.IdentyRetrunvals = ITerminalIdenty.IdentyRetrunvals.ResultError
            For Each c As ExternalValidateEntry In _ExternalValidateList
                If Not c.Worker Is Nothing Then
                    If c.Must Then
                        Dim cIdentyUser As New IdentyUserProperty()
                        ret = c.Worker.ValidateUser(cIdentyUser, UserName, Password, UserData)
                        cIdentyUser = Nothing
                        If ret = ITerminalIdenty.IdentyRetrunvals.ResultSuccessful Then
                            Domain = c.Worker.UsedDomainName
                            _ValidatedIdenty = c.Worker
                            Exit For
                        End If
                    End If
                End If
            Next
            Return ret
        Catch ex As Exception
            Return ITerminalIdenty.IdentyRetrunvals.ResultError
        End Try
    End Function

    ''' <summary>
    ''' Considers only providers whose Name equals AuthProvider. If the first matching provider
    ''' cannot change passwords, NotSupported is returned at once, without trying later providers of
    ''' that name. If nothing matches, the result is ResultError. A successful provider sets Domain
    ''' and becomes the validated worker.
    ''' </summary>
    Public Function ChangeUserPassword(ByVal UserProperty As ITerminalUserProperty, ByVal UserName As String, ByVal OldPassword As String, ByVal Password As String, ByVal AuthProvider As String, ByVal UserData As String, ByRef Domain As String) As ITerminalIdenty.IdentyRetrunvals
        Try
            Dim ret As ITerminalIdenty.IdentyRetrunvals = ITerminalIdenty.IdentyRetrunvals.ResultError
            For Each c As ExternalValidateEntry In _ExternalValidateList
                If Not c.Worker Is Nothing Then
                    If c.Name = AuthProvider Then
                        If c.Worker.SupportsPasswordChanged Then
                            ret = c.Worker.ChangeUserPassword(UserProperty, UserName, OldPassword, Password, UserData)
                            If ret = ITerminalIdenty.IdentyRetrunvals.ResultSuccessful Then
                                Domain = c.Worker.UsedDomainName
                                _ValidatedIdenty = c.Worker
                                Exit For
                            End If
                        Else
                            Return ITerminalIdenty.IdentyRetrunvals.NotSupported
                        End If
                    End If
                End If
            Next
            Return ret
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
            Return ITerminalIdenty.IdentyRetrunvals.ResultError
        End Try
    End Function
#End Region
#End Region

#Region "Sessions"

#Region "Session Functions"
    ''' <summary>
    ''' Takes a number from the request and uses it to look up the allowed server user. It then
    ''' writes a SessionEnd audit, switches the user's logged-on sessions on that server to Logoff,
    ''' and tells each validation plug-in that the session ended. Every error is swallowed by the
    ''' outer Catch.
    ''' </summary>
    Private Sub CloseSession(ByVal sessionID As System.Guid, ByVal softwareID As Integer, ByVal context As System.Web.HttpContext, ByVal clientVersion As System.Version, ByVal clientMode As Integer, ByVal clientInfo As String)
        WriteLogString("Start: " & "WebMapper.CloseSession", "Message")
        ' An empty body stops everything, even in query mode, where the value comes from the
        ' "sessionInfo" request value rather than the body.
        If context.Request.ContentLength > 0 Then
            Dim ds As String = ""
            Try
                ' Mode 0 reads the whole body as ASCII and mode 1 reads "sessionInfo". Any other
                ' mode leaves ds empty, so TryParse fails and nothing else happens.
                Select Case _cryptoType
                    Case 0 'none
                        Dim bt As Byte() = context.Request.BinaryRead(context.Request.ContentLength)
                        If bt.Length > 0 Then
                            ds = System.Text.Encoding.ASCII.GetString(bt)
                        End If
                    Case 1 'query
                        ds = CStr(GetRequestValue("sessionInfo", ""))
                End Select


                Dim cbk As Integer = 0
                ' The same number is used to look up the allowed server user and as the log's
                ' SoftwareID. It is also passed to the plug-ins in UserSessionEnds.
                If Integer.TryParse(ds, cbk) Then
                    Dim usr As TerminalAllowServerUser = TerminalAllowServerUser.Create(cbk)
                    If Not usr Is Nothing Then

                        Dim ce As TerminalUser = TerminalUser.Create(usr.UserID)
                        If Not ce Is Nothing Then


                            Call (New TerminalLog With {.EventID = TerminalLog.EventIDs.SessionEnd, .EventType = TerminalLog.EventTypes.Audit, .SaaSServer = _ServerName, .UserID = usr.UserID, .SoftwareID = cbk, .ServerID = usr.ServerID, .Message = "WebMapper.CloseSession"}).Save()
                            ' Session records are switched to Logoff only when the caller's host
                            ' address is known and the server user has a last logon user recorded.
                            If Not String.IsNullOrEmpty(context.Request.UserHostAddress) AndAlso Not String.IsNullOrEmpty(usr.LastLogonUser) Then
                                Dim ls As TerminalSessionCollection = TerminalSession.GetListByUserServer(usr.UserID, usr.ServerID, TerminalSession.SessionStates.Logon)
                                For Each ss As TerminalSession In ls

                                    ss.CurrentState = TerminalSession.SessionStates.Logoff
                                    ss.Save()
                                Next
                            End If
                            ' Plug-ins are notified when the user works through a pool user or
                            ' when any provider is mandatory. IsExternalValidate loads them first
                            ' if needed.
                            If ce.UsePoolUser OrElse MustExternalValidate Then
                                If IsExternalValidate() Then
                                    For Each c As ExternalValidateEntry In _ExternalValidateList
                                        If Not c Is Nothing Then
                                            Dim ei As ITerminalIdenty = TryCast(c.Worker, ITerminalIdenty)
                                            If Not ei Is Nothing Then
                                                Dim cIdentyUser As New IdentyUserProperty(ce)
                                                ' Every loaded provider is notified, not only the
                                                ' one that validated this user.
                                                c.Worker.UserSessionEnds(cIdentyUser, ce.ID, cbk, clientInfo)
                                                cIdentyUser = Nothing
                                            End If
                                        End If

                                    Next
                                End If
                            End If

                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region
#End Region

#Region "User Logoff"
    ''' <summary>
    ''' Resolves a user number and an optional session GUID. For a known user it writes a UserLogoff
    ''' audit, notifies the validation plug-ins and clears _ValidatedIdenty. It then releases any
    ''' pool user locked by that session. All errors are swallowed.
    ''' </summary>
    Private Sub UserLogoff(ByVal sessionID As System.Guid, ByVal userID As Integer, ByVal context As System.Web.HttpContext, ByVal clientVersion As System.Version, ByVal clientMode As Integer, ByVal clientInfo As String)
        WriteLogString("Start: " & "WebMapper.UserLogoff", "Message")
        If context.Request.ContentLength > 0 Then
            Try
                Dim ds As String = ""
                Dim ts As String = ""

                Select Case _cryptoType
                    Case 0 'none
                        Dim bt As Byte() = context.Request.BinaryRead(context.Request.ContentLength)
                        If bt.Length > 0 Then
                            Dim ss As String = System.Text.Encoding.ASCII.GetString(bt)
                            ' Exactly two parts are expected, and any other count treats the whole
                            ' body as the user number. The "userID=" prefix is removed from both
                            ' parts, so a body of "userID=42", a line break and a GUID gives ds
                            ' "42".
                            Dim s() As String = ss.Split(vbCrLf)
                            If s.Length = 2 Then
                                ds = s(0).Replace("userID=", "")
                                ts = s(1).Replace("userID=", "")
                            Else
                                ds = ss
                            End If
                        End If
                    ' In query mode the user number and session come from the method arguments,
                    ' with the GUID formatted in "D" form.
                    Case 1 'query
                        ds = userID.ToString()
                        ts = sessionID.ToString("D")

                End Select

                Dim cbk As Integer = 0
                ' If the user number cannot be parsed, both the user step and the pool unlock are
                ' skipped.
                If Integer.TryParse(ds, cbk) Then
                    Dim ce As TerminalUser = TerminalUser.Create(cbk)
                    If Not ce Is Nothing Then
                        Call (New TerminalLog With {.EventID = TerminalLog.EventIDs.UserLogoff, .EventType = TerminalLog.EventTypes.Audit, .SaaSServer = _ServerName, .UserID = ce.ID, .Message = "WebMapper.UserLogoff"}).Save()
                        If ce.UsePoolUser OrElse MustExternalValidate Then
                            If IsExternalValidate() Then
                                For Each c As ExternalValidateEntry In _ExternalValidateList
                                    If Not c Is Nothing Then
                                        Dim ei As ITerminalIdenty = TryCast(c.Worker, ITerminalIdenty)
                                        If Not ei Is Nothing Then
                                            Dim cIdentyUser As New IdentyUserProperty(ce)
                                            c.Worker.UserLogoff(cIdentyUser, ce.ID, clientInfo)
                                            cIdentyUser = Nothing
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        ' After this, GetAuthUserID returns -1 until the next successful
                        ' validation.
                        _ValidatedIdenty = Nothing
                    End If

                    ' The unlock runs even when no TerminalUser exists for the number, as long as
                    ' a session string was given. An invalid GUID is swallowed by the inner Catch.
                    If Not String.IsNullOrEmpty(ts) Then
                        Dim t1 As Guid = Guid.Empty

                        Try
                            Call TerminalUserPool.UnlockBySessionID(New System.Guid(ts))

                        Catch
                        End Try
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region

#Region "Client Log"
    ''' <summary>
    ''' Stores the raw request body as an audit log message for one user. The user number comes from
    ''' the "userID" request value in mode 0 and from the userID argument in mode 1. The body is
    ''' read in both modes.
    ''' </summary>
    Private Sub SaveClientLog(ByVal sessionID As System.Guid, ByVal userID As Integer, ByVal context As System.Web.HttpContext, ByVal clientVersion As System.Version, ByVal clientMode As Integer, ByVal clientInfo As String)
        WriteLogString("Start: " & "WebMapper.ClientLog", "Message")
        If context.Request.ContentLength > 0 Then
            Try
                Dim ds As String = ""
                Select Case _cryptoType
                    Case 0 'none
                        ds = context.Request("userID")
                    Case 1 'query
                        ds = userID.ToString()
                End Select
                ' A value that passes IsNumeric but is not an integer string, such as "1.5", makes
                ' Convert.ToInt32 throw. The inner Catch then drops that log entry.
                If Not String.IsNullOrEmpty(ds) AndAlso IsNumeric(ds) Then
                    Dim bt As Byte() = context.Request.BinaryRead(context.Request.ContentLength)
                    If bt.Length > 0 Then
                        ' The whole body becomes the log message, decoded as ASCII.
                        Dim msg As String = System.Text.Encoding.ASCII.GetString(bt)
                        Try
                            Call (New TerminalLog With {.EventID = TerminalLog.EventIDs.None, .EventType = TerminalLog.EventTypes.Audit, .SaaSServer = _ServerName, .UserID = System.Convert.ToInt32(ds), .Message = msg}).Save()
                        Catch exLog As Exception
                        End Try
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region


End Class
