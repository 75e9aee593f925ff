' Serves a browser-based remote desktop client over HTTP. Each request body is a JSON object
' holding a service GUID and a list of commands, and the handler answers with one JSON object
' whose array collects the replies. ProcessRequest checks the logged-on web session and sets the
' thread culture. It then sends each allowed command to a Process* function and, after most
' commands, appends screen and state data from ProcessMsgQueue. Every Process* function needs the
' SessionItem in SessionServer and a ServiceItem under the posted GUID, which only init creates.
' Any request that collects no reply gets a 404 and loses its server session.
#Region " Imports "
Imports System.Web
Imports System.Web.SessionState
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
#End Region 'Imports 

''' <summary>
''' Works as a reusable IHttpHandler with ASP.NET session access, so the session-backed lookups in
''' CurrentSession and the session key handling in init are available during ProcessRequest.
''' </summary>
Public Class RDPWebService
    Implements IHttpHandler, IRequiresSessionState

#Region " Private Member "
    ''' <summary>
    ''' Shared by every handler instance and built once, by the first request that finds it Nothing,
    ''' from a path joined under the application's physical directory.
    ''' </summary>
    Friend Shared Key_Mapper As KeyMapper
    Private _currentSession As IWebSessionItem
    ''' <summary>
    ''' Fetched lazily and cached for one request. ProcessRequest and the commands that replace or
    ''' remove the session set the field back to Nothing, so the next read fetches it again.
    ''' </summary>
    Friend ReadOnly Property CurrentSession() As IWebSessionItem
        Get
            If _currentSession Is Nothing Then
                _currentSession = WebGlobalASA.GetSessionObj()
            End If
            Return _currentSession
        End Get
    End Property

    Shared CCounter As Integer = 0


    ''' <summary>
    ''' Returning True lets ASP.NET reuse one instance for many requests. That is why per-request
    ''' state such as _currentSession is cleared at the start of ProcessRequest and _BrowserData is
    ''' overwritten before it is read.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property
#End Region 'Private Member 

#Region " Common Interface Functions "

#Region " XML Functions "


    Private _Imagcount As Integer

    Private Function CheckXMLContent(ByVal inxml As String)
        Return inxml
    End Function

#End Region 'XML Functions


    ''' <summary>
    ''' Filled in ProcessInit by GlobalFunc.GetBrowser just before its values are copied onto the
    ''' ServiceItem; the other methods here don't read it.
    ''' </summary>
    Private _BrowserData As GlobalFunc.Browser_Data

#End Region 'Common Interface Functions

#Region " Handler Function "
    ''' <summary>
    ''' Returns 200 with JSON only when at least one command produced a reply. Every other path ends
    ''' in a 404 and DeleteCurrentSession: no valid session, failed logon check, another HTTP
    ''' method, an empty body, a missing command list, or commands that produced nothing. Exceptions
    ''' inside the body handling are logged through GlobalFunc.CentralError rather than rethrown.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim jresultobjekt As JObject = Nothing
        ' Drops a session cached by an earlier request on this reused instance, so CurrentSession
        ' fetches the one belonging to this request.
        _currentSession = Nothing
        If Not context Is Nothing Then
            If Not context.Request Is Nothing Then

                ' Key_Mapper is shared, so only a request that finds it unset builds it; later
                ' requests skip this block.
                If Key_Mapper Is Nothing Then
                    Dim INIPath As String = Path.GetFullPath(context.Request.PhysicalApplicationPath)
                    INIPath = Path.Combine(INIPath, ProtectedStrings.GetText(35157))
                    Key_Mapper = New KeyMapper(INIPath, False)
                End If


                ' All three must hold: a session object, a non-empty logon setup GUID and a
                ' non-empty internal session ID. Otherwise no command runs and the response is a
                ' 404.
                If Not CurrentSession Is Nothing AndAlso _
                   Not CurrentSession.LogonSetupID.Equals(Guid.Empty) AndAlso _
                   Not String.IsNullOrEmpty(CurrentSession.InternalSessionID) Then
                    Dim l As Integer = CurrentSession.LCID
                    ' The culture is switched only when the session's LCID differs from the
                    ' thread's. The resource class culture is set along with the thread cultures
                    ' so localized strings match the session's language.
                    If l <> System.Threading.Thread.CurrentThread.CurrentCulture.LCID Then
                        Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo(l)
                        System.Threading.Thread.CurrentThread.CurrentCulture = culture
                        System.Threading.Thread.CurrentThread.CurrentUICulture = culture
                        TORBELIO.RDPWeb.RessourceData.SR.Culture = culture
                    End If


                    Try
                        ' UserAuth is rebuilt on every request from the session's setup ID and
                        ' wait token, and DisallowPasswordChange is set before IsLogOn is asked.
                        Dim CurrentUserAuth As New UserAuth
                        CurrentUserAuth.UserSetupID = CurrentSession.LogonSetupID
                        CurrentUserAuth.DisallowPasswordChange = True
                        CurrentUserAuth.Waittoken = CurrentSession.WaitForToken

                        If CurrentUserAuth.IsLogOn() Then
                            ' Only one HTTP method with a non-empty body is handled; anything else
                            ' leaves jresultobjekt Nothing and so gives a 404.
                            If context.Request.HttpMethod = ProtectedStrings.GetText(128542) Then
                                If Not context.Request.InputStream Is Nothing Then
                                    If context.Request.InputStream.Length > 0 Then
                                        Try

                                            Dim rvalpost As String = ""
                                            Dim jsonpost As JObject
                                            ' Disposing the StreamReader also closes the request
                                            ' stream, so the body can be read only this once.
                                            Using reader As New StreamReader(context.Request.InputStream)
                                                rvalpost = reader.ReadToEnd()
                                            End Using

                                            ' The untyped overload returns a JToken. A body whose
                                            ' root is not a JSON object cannot be assigned to a
                                            ' JObject, and it lands in the Catch below just as
                                            ' malformed JSON does, which deletes the session.
                                            jsonpost = JsonConvert.DeserializeObject(rvalpost)
                                            If Not jsonpost Is Nothing AndAlso _
                                               jsonpost.HasValues Then

                                                ' Guid.Empty stays when the key is missing or empty,
                                                ' and the service-level handlers then return only
                                                ' their default reply. Text that is not a GUID
                                                ' throws in the conversion below and reaches the
                                                ' Catch.
                                                Dim SessID As Guid = Guid.Empty

                                                If jsonpost.ContainsKey(ProtectedStrings.GetText(128551)) Then
                                                    If Not String.IsNullOrEmpty(jsonpost.Item(ProtectedStrings.GetText(128551))) Then
                                                        SessID = jsonpost.Item(ProtectedStrings.GetText(128551))
                                                    End If
                                                End If

                                                ' isdeinit is set once an init or deinit command
                                                ' runs and is never cleared inside the loop. Every
                                                ' later command in the same body therefore also
                                                ' skips the message-queue step.
                                                If jsonpost.ContainsKey(ProtectedStrings.GetText(128558)) Then
                                                    Dim isdeinit As Boolean = False
                                                    Dim isallowedcommand As Boolean = False
                                                    Dim rval As Integer = 0

                                                    Dim jsonres As New List(Of JObject)

                                                    ' Each element must be an object, or the cast throws
                                                    ' into the Catch. rval is reset to -1 for every
                                                    ' command, and the caller treats that as "keep the
                                                    ' session".
                                                    For Each jcobj As JObject In jsonpost.Item(ProtectedStrings.GetText(128558))
                                                        isallowedcommand = False
                                                        rval = -1

                                                        Dim jres() As JObject = Nothing

                                                        If jcobj.ContainsKey(ProtectedStrings.GetText(128575)) Then
                                                            If Not String.IsNullOrEmpty(jcobj.Item(ProtectedStrings.GetText(128575))) Then
                                                                ' The name is lower-cased before the lookup, so it
                                                                ' must equal an allowedcommands entry exactly;
                                                                ' unknown names are skipped without a reply.
                                                                Dim cd As String = jcobj.Value(Of String)(ProtectedStrings.GetText(128575)).ToLower

                                                                ' An allowed name that no Case matches leaves jres
                                                                ' Nothing and rval -1, so only the message-queue
                                                                ' output is added for it.
                                                                If Array.IndexOf(allowedcommands, cd) >= 0 Then
                                                                    isallowedcommand = True
                                                                    Select Case cd.ToLower
                                                                        ' Init replaces any server session under the same
                                                                        ' internal ID with a fresh one. Clearing
                                                                        ' _currentSession makes the CurrentSession reads
                                                                        ' below fetch the session object again before its ID
                                                                        ' is passed to CreateNewSession and ProcessInit.
                                                                        Case ProtectedStrings.GetText(128590)

                                                                            If SessionServer.Contains(CurrentSession.InternalSessionID) Then
                                                                                SessionServer.DeleteSession(CurrentSession.InternalSessionID)
                                                                                _currentSession = Nothing
                                                                            End If

                                                                            Dim nsesitem As SessionItem = SessionServer.CreateNewSession(CurrentSession.InternalSessionID)

                                                                            Try
                                                                                ' If the ASP.NET session still points at a different
                                                                                ' server session, that one is deleted before the key
                                                                                ' is overwritten. Failures here are ignored so init
                                                                                ' still proceeds.
                                                                                If Not context.Session(ProtectedStrings.GetText(106110)) Is Nothing AndAlso context.Session(ProtectedStrings.GetText(106110)) <> CurrentSession.InternalSessionID Then
                                                                                    SessionServer.DeleteSession(context.Session(ProtectedStrings.GetText(106110)))
                                                                                End If

                                                                                context.Session(ProtectedStrings.GetText(106110)) = CurrentSession.InternalSessionID
                                                                            Catch
                                                                            End Try


                                                                            ' ProcessInit writes its status code into rval, so
                                                                            ' the Select below deletes the session for any
                                                                            ' status of zero or more.
                                                                            jres = ProcessInit(CurrentSession.InternalSessionID, context, CurrentUserAuth, jcobj, rval)
                                                                            isdeinit = True
                                                                        Case ProtectedStrings.GetText(12920)
                                                                            jres = ProcessDeinit(context, CurrentUserAuth, CurrentSession.InternalSessionID, SessID, jcobj)
                                                                            isdeinit = True
                                                                        Case ProtectedStrings.GetText(128613)
                                                                            jres = ProcessDrawMode(context, CurrentUserAuth, CurrentSession.InternalSessionID, SessID, jcobj, rval)
                                                                        Case ProtectedStrings.GetText(128630)
                                                                            jres = ProcessFirstRequest(context, CurrentUserAuth, CurrentSession.InternalSessionID, SessID, jcobj, rval)
                                                                        Case ProtectedStrings.GetText(128653)
                                                                            jres = ProcessMouse(context, CurrentUserAuth, CurrentSession.InternalSessionID, SessID, jcobj, rval)
                                                                        Case ProtectedStrings.GetText(91418)
                                                                            jres = ProcessKeyBoard(context, CurrentUserAuth, CurrentSession.InternalSessionID, SessID, jcobj, rval)
                                                                        Case ProtectedStrings.GetText(128664)
                                                                            jres = ProcessScreenResize(context, CurrentUserAuth, CurrentSession.InternalSessionID, SessID, jcobj, rval)
                                                                    End Select

                                                                    ' A value of zero or more ends the session. For
                                                                    ' init, status 0 from a failed access check or 3
                                                                    ' from an unknown access ID deletes it, while -1 and
                                                                    ' -2 keep it. Among the shown handlers only
                                                                    ' ProcessInit can leave a non-negative value.
                                                                    Select Case rval
                                                                        Case Is >= 0
                                                                            DeleteCurrentSession()
                                                                        Case Else
                                                                            If isallowedcommand Then
                                                                                If Not isdeinit Then
                                                                                    ' The queue runs after the command, so mouse,
                                                                                    ' keyboard, resize and similar commands carry
                                                                                    ' pending screen data back in the same reply.
                                                                                    Dim jres2() As JObject = ProcessMsgQueue(context, CurrentUserAuth, CurrentSession.InternalSessionID, SessID, jcobj, rval)
                                                                                    Select Case rval
                                                                                        Case Is >= 0
                                                                                            DeleteCurrentSession()
                                                                                        Case Else
                                                                                            If Not jres2 Is Nothing Then
                                                                                                jsonres.AddRange(jres2)
                                                                                            End If
                                                                                    End Select
                                                                                End If
                                                                            End If
                                                                    End Select
                                                                    ' The command's own reply is appended after the
                                                                    ' queue output, so in the response array a command's
                                                                    ' frames come before its reply.
                                                                    If Not jres Is Nothing Then
                                                                        jsonres.AddRange(jres)
                                                                    End If
                                                                End If
                                                            End If
                                                        End If

                                                    Next
                                                    ' With no collected replies the result stays
                                                    ' Nothing, which becomes a 404 below and deletes the
                                                    ' session.
                                                    If jsonres.Count > 0 Then
                                                        jresultobjekt = New JObject
                                                        jresultobjekt.Add(ProtectedStrings.GetText(128689), New JArray(jsonres.ToArray))
                                                    Else
                                                        jresultobjekt = Nothing
                                                    End If
                                                End If
                                            End If
                                        Catch ex As Exception
                                            ' Parse and dispatch failures are logged and the
                                            ' server session removed; jresultobjekt is normally
                                            ' still Nothing here, so a 404 follows.
                                            GlobalFunc.CentralError(ex)
                                            DeleteCurrentSession()
                                        End Try
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        GlobalFunc.CentralError(ex)
                    End Try
                End If
            End If
        End If

        ' Content type and charset come from ProtectedStrings, and the body is the indented JSON
        ' text.
        If Not jresultobjekt Is Nothing Then
            context.Response.Clear()
            context.Response.StatusCode = 200
            context.Response.ContentType = ProtectedStrings.GetText(128714)
            context.Response.Charset = ProtectedStrings.GetText(128747)

            context.Response.Write(jresultobjekt.ToString(Formatting.Indented))
        Else
            ' The server session is dropped as well, so later commands find no SessionItem and
            ' return only default replies until an init creates a new one.
            context.Response.StatusCode = 404
            DeleteCurrentSession()
        End If
    End Sub

    ''' <summary>
    ''' This acts only when there is a session whose internal ID is set and still known to
    ''' SessionServer. The ASP.NET key is removed before the server session. Errors are swallowed so
    ''' the response can still be written.
    ''' </summary>
    Private Sub DeleteCurrentSession()
        ' Uses HttpContext.Current instead of a passed context, so it has to run on the thread
        ' serving the request.
        If CurrentSession IsNot Nothing AndAlso Not String.IsNullOrEmpty(CurrentSession.InternalSessionID) AndAlso SessionServer.Contains(CurrentSession.InternalSessionID) Then
            Try
                System.Web.HttpContext.Current.Session.Remove(ProtectedStrings.GetText(106110))
                SessionServer.DeleteSession(CurrentSession.InternalSessionID)
            Catch

            End Try
        End If
    End Sub

#End Region 'Handler Function

#Region " Commands Interpreter "
    ''' <summary>
    ''' Per-reply budget compared against the running total of the sizes GlobalFunc.ImageToPngBase64
    ''' reports. Buffered images beyond it are removed instead of sent.
    ''' </summary>
    Private _MaxPaketSize As Integer = 204800
    ''' <summary>
    ''' Eight names: the seven handled in ProcessRequest's Select Case plus one that no Case
    ''' matches, which therefore only triggers the message queue.
    ''' </summary>
    Private allowedcommands As String() = New String() {ProtectedStrings.GetText(128630), ProtectedStrings.GetText(128664), ProtectedStrings.GetText(128613), ProtectedStrings.GetText(128653), ProtectedStrings.GetText(91418), ProtectedStrings.GetText(12920), ProtectedStrings.GetText(128590), ProtectedStrings.GetText(129829)}

#Region " Command Proc Init "
    ''' <summary>
    ''' Opens or reattaches the remote connection for one access ID of the logged-on user. Status
    ''' codes: -1 for a connected RDP service, -2 for a ready plugin item, 0 when a precondition
    ''' fails, 1 on an exception, 2 for an error or missing server, and 3 to 7 for the mapped
    ''' StartSession failures. returnresult always ends equal to the status, so the caller deletes
    ''' the session for every non-negative one.
    ''' </summary>
    Private Function ProcessInit(ByVal SessionID As String, _
                                    ByVal context As System.Web.HttpContext, _
                                    ByVal CurrentUserAuth As UserAuth, _
                                    ByVal jsondata As JObject, _
                                    ByRef returnresult As Integer) As JObject()

        Dim jRes As New JObject
        jRes.Add(ProtectedStrings.GetText(128575), New JValue(ProtectedStrings.GetText(128758)))
        Dim statuscode As Integer = 0

        returnresult = 1
        Dim ServiceIDstring As String = ""
        Try
            If SessionServer.Contains(SessionID) Then
                If jsondata.ContainsKey(ProtectedStrings.GetText(12737)) Then
                    ' Only a positive access ID goes on; a missing or non-positive one leaves
                    ' status 0, and the caller then deletes the session.
                    If jsondata.Value(Of Integer)(ProtectedStrings.GetText(12737)) > 0 Then 'TS Access ID
                        Dim TSAccessID As Integer = jsondata.Value(Of Integer)(ProtectedStrings.GetText(12737))
                        ' Defaults to 1033 unless the command gives a positive value. It is passed
                        ' to a new ServiceItem and also written to an existing one whose layout
                        ' differs.
                        Dim KeyboardLayout As Integer = 1033
                        If jsondata.ContainsKey(ProtectedStrings.GetText(128775)) Then
                            If jsondata.Value(Of Integer)(ProtectedStrings.GetText(128775)) > 0 Then
                                KeyboardLayout = jsondata.Value(Of Integer)(ProtectedStrings.GetText(128775))
                            End If
                        End If

                        Dim tsa As TORBELIO.Terminal.TerminalData.TerminalAllowServerUser = TORBELIO.Terminal.TerminalData.TerminalAllowServerUser.Create(TSAccessID)
                        ' The access record must exist and belong to the authenticated user;
                        ' otherwise nothing is created and status stays 0.
                        If Not tsa Is Nothing AndAlso _
                           tsa.UserID = CurrentUserAuth.UserID Then

                            Dim sitem As SessionItem = SessionServer.GetItem(SessionID)
                            ' A non-empty PlugInClass routes to a plugin item instead of an RDP
                            ' connection. The class text must parse as a GUID, or the Catch sets
                            ' status 1.
                            If Not String.IsNullOrEmpty(tsa.PlugInClass) Then
                                Dim plitem As PluginItem = CType(sitem.GetByAccessID(TSAccessID), PluginItem)
                                If plitem Is Nothing Then
                                    plitem = CType(sitem.CreatePlugInItem(TSAccessID), PluginItem)
                                End If
                                plitem.PlugInID = New Guid(tsa.PlugInClass)
                                ' The service GUID is formatted with the same ProtectedStrings
                                ' format in all three success paths.
                                ServiceIDstring = plitem.ServiceID.ToString(ProtectedStrings.GetText(1550))
                                statuscode = -2
                            Else
                                Dim tser As TORBELIO.Terminal.TerminalData.TerminalServer = TORBELIO.Terminal.TerminalData.TerminalServer.Create(tsa.ServerID)
                                If Not tser Is Nothing Then
                                    Dim serv As ServiceItem = CType(sitem.GetByAccessID(TSAccessID), ServiceItem)
                                    Dim IsNewItem As Boolean = False

                                    ' An existing item for the access ID is reused, so a repeated
                                    ' init reattaches to it. Only a new item gets the name, screen
                                    ' and credential setup below, and bit 0 of the server's Flags
                                    ' is passed to it as a Boolean.
                                    If serv Is Nothing Then
                                        serv = CType(sitem.CreateServiceItem(TSAccessID, KeyboardLayout, ((tser.Flags And 1) = 1), WebGlobalASA.SettingsTerm.ClientAliveInterval), ServiceItem)
                                        IsNewItem = True
                                    Else
                                        If serv.KeyBoardLayout <> KeyboardLayout Then
                                            serv.KeyBoardLayout = KeyboardLayout
                                        End If
                                    End If

                                    Dim BrowserType As String = ""
                                    ' StartSession gets the user data of UserAuth, not this request
                                    ' value. serv.BrowserType below comes from GetBrowser.
                                    If Not context.Request(ProtectedStrings.GetText(128790)) Is Nothing Then
                                        BrowserType = context.Request(ProtectedStrings.GetText(128790))
                                    End If

                                    _BrowserData = GlobalFunc.GetBrowser(context)

                                    serv.BrowserType = _BrowserData.BrowserType
                                    serv.MobileKeybaord = _BrowserData.IsMobile
                                    serv.UpdateInterval = _BrowserData.IntervalTime


                                    If IsNewItem Then

                                        ' New items take the configured double-click time and a
                                        ' display name and description. These come trimmed from
                                        ' the access record when its source is Custom, and from
                                        ' the server record otherwise.
                                        serv.DoubleClickTime = WebGlobalASA.SettingsTerm.WebDoubleClickTime

                                        Select Case tsa.DescriptionSource
                                            Case TORBELIO.Terminal.TerminalData.TerminalAllowServerUser.TerminalDescriptSource.Custom
                                                serv.ServerName = tsa.DescriptionShort.Trim
                                                serv.ServerDesc = tsa.Description.Trim
                                            Case Else
                                                serv.ServerName = tser.DescriptionShort
                                                serv.ServerDesc = tser.Description
                                        End Select

                                        Dim width As Integer = 800
                                        Dim height As Integer = 600
                                        Dim deep As Integer = tsa.CollorDepth

                                        ' Zero passes this check and is raised to the minimum
                                        ' further down.
                                        If Not jsondata.ContainsKey(ProtectedStrings.GetText(128807)) OrElse jsondata.Value(Of Integer)(ProtectedStrings.GetText(128807)) < 0 Then
                                            width = 800
                                        Else
                                            width = jsondata.Value(Of Integer)(ProtectedStrings.GetText(128807))
                                        End If
                                        If Not jsondata.ContainsKey(ProtectedStrings.GetText(128812)) OrElse jsondata.Value(Of Integer)(ProtectedStrings.GetText(128812)) < 0 Then
                                            height = 600
                                        Else
                                            height = jsondata.Value(Of Integer)(ProtectedStrings.GetText(128812))
                                        End If

                                        ' When configured, a portrait size is turned landscape by
                                        ' swapping, so 768x1024 becomes 1024x768.
                                        If WebGlobalASA.SettingsTerm.WebHoricontIsLarge AndAlso _
                                           width < height Then
                                            Dim tmp As Integer = width
                                            width = height
                                            height = tmp
                                        End If

                                        ' Both amounts are subtracted once either setting is
                                        ' positive: 1024x768 with a width amount of 20 and a
                                        ' height amount of 40 gives 1004x728.
                                        If WebGlobalASA.SettingsTerm.WebHeightSubstract > 0 OrElse WebGlobalASA.SettingsTerm.WebWidthSubstract > 0 Then
                                            width -= WebGlobalASA.SettingsTerm.WebWidthSubstract
                                            height -= WebGlobalASA.SettingsTerm.WebHeightSubstract
                                        End If

                                        ' Mod 2 is 1 for an odd width, and VB reads any non-zero
                                        ' value as True, so 1023 becomes 1022. A negative odd
                                        ' width gives -1, also True, and is then raised to the
                                        ' minimum below.
                                        If width Mod 2 Then width -= 1

                                        ' The lower bounds come after the other steps, so large
                                        ' subtractions or a zero size still give at least 100x50.
                                        If width < 100 Then width = 100
                                        If height < 50 Then height = 50

                                        serv.ScreenWidth = width
                                        serv.ScreenHeight = height
                                        serv.ScreenColorDeep = deep
                                        ' Credentials come from the web session, not from the
                                        ' request, and are copied only when the item is new.
                                        serv.LoginDomain = CurrentSession.LogonDomain
                                        serv.LoginUser = CurrentSession.LogonUser
                                        serv.LoginPass = CurrentSession.LogonPassword

                                        ' Uses the client address from the request, or a fixed
                                        ' fallback text from ProtectedStrings when it is empty.
                                        If Not String.IsNullOrEmpty(context.Request.UserHostAddress) Then
                                            serv.UserLocalHostAdress = context.Request.UserHostAddress
                                        Else
                                            serv.UserLocalHostAdress = ProtectedStrings.GetText(128817)
                                        End If
                                    End If

                                    ' An already connected item is reused and a new first screen
                                    ' is flagged. Otherwise StartSession runs, and any result
                                    ' other than Connected removes the item, so a failed start
                                    ' leaves no ServiceItem behind. A result not listed in the
                                    ' Select keeps status 0.
                                    If Not serv.IsConnected Then
                                        Dim startresult As ServiceItem.StartSessionReturnVals = serv.StartSession(CurrentUserAuth._UserData)
                                        If startresult = ServiceItem.StartSessionReturnVals.Connected Then
                                            ServiceIDstring = serv.ServiceID.ToString(ProtectedStrings.GetText(1550))
                                            statuscode = -1
                                        Else
                                            Select Case startresult
                                                Case ServiceItem.StartSessionReturnVals.None
                                                    statuscode = 0
                                                Case ServiceItem.StartSessionReturnVals.Error
                                                    statuscode = 2
                                                Case ServiceItem.StartSessionReturnVals.AccessIDNotFound
                                                    statuscode = 3
                                                Case ServiceItem.StartSessionReturnVals.AccessIDNotEnabled
                                                    statuscode = 4
                                                Case ServiceItem.StartSessionReturnVals.ServerIDNotFound
                                                    statuscode = 5
                                                Case ServiceItem.StartSessionReturnVals.ServerIDNotEnabled
                                                    statuscode = 6
                                                Case ServiceItem.StartSessionReturnVals.ServerIDNoUserPool
                                                    statuscode = 7
                                            End Select
                                            sitem.RemoveByServiceID(serv.ServiceID)
                                        End If
                                    Else
                                        serv.ScreenNewScreenFirst = True
                                        ServiceIDstring = serv.ServiceID.ToString(ProtectedStrings.GetText(1550))
                                        statuscode = -1
                                    End If
                                Else
                                    statuscode = 2
                                End If
                            End If
                            sitem = Nothing
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception, such as a PlugInClass that is not a GUID, reports status 1, which the
            ' caller treats as a reason to delete the session.
            GlobalFunc.CentralError(ex)
            statuscode = 1
        End Try

        ' The status goes under one key and the service GUID under another. The GUID is filled
        ' only for -1 and -2 and is an empty string otherwise; the pair is wrapped in an array
        ' under a third key.
        Dim jres1 As New JObject
        jres1.Add(ProtectedStrings.GetText(128838), New JValue(statuscode))
        If statuscode = -1 Or statuscode = -2 Then
            jres1.Add(ProtectedStrings.GetText(12737), New JValue(ServiceIDstring))
        Else
            jres1.Add(ProtectedStrings.GetText(12737), New JValue(""))
        End If


        jRes.Add(ProtectedStrings.GetText(128851), New JArray(jres1))
        returnresult = statuscode

        Return New JObject() {jRes}
    End Function
#End Region 'Command Proc Init

#Region " Command Proc Draw Mode Change "
    ''' <summary>
    ''' Switches the service item between canvas and table output. The mode string is matched
    ''' case-insensitively against two fixed values, and any other string leaves the item unchanged.
    ''' A recognised mode also turns multi-layer drawing on when that key carries 1; the flag is
    ''' never turned off here. returnresult becomes -1 only for a recognised mode. The reply is
    ''' wrapped in an array under the key the other command replies share.
    ''' </summary>
    Private Function ProcessDrawMode(ByVal context As System.Web.HttpContext, _
                                    ByVal CurrentUserAuth As UserAuth, _
                                    ByVal SessionID As String, _
                                    ByVal ServiceID As Guid, _
                                    ByVal jsondata As JObject, _
                                    ByRef returnresult As Integer) As JObject()
        Dim jRes As New JObject
        jRes.Add(ProtectedStrings.GetText(128575), New JValue(ProtectedStrings.GetText(128866)))


        If Not SessionID.Equals(Guid.Empty) Then
            If SessionServer.Contains(SessionID) Then
                Dim SItem As SessionItem = SessionServer.GetItem(SessionID)
                If Not ServiceID.Equals(Guid.Empty) Then
                    If SItem.Contains(ServiceID) Then
                        Dim bitem = SItem.GetByServiceID(ServiceID)
                        Dim newmode As ServiceItem.ScreenModes = ServiceItem.ScreenModes.None

                        If jsondata.ContainsKey(ProtectedStrings.GetText(128891)) Then
                            If Not String.IsNullOrEmpty(jsondata.Value(Of String)(ProtectedStrings.GetText(128891))) Then
                                If jsondata.Value(Of String)(ProtectedStrings.GetText(128891)).Equals(ProtectedStrings.GetText(12307), StringComparison.InvariantCultureIgnoreCase) Then
                                    newmode = ServiceItem.ScreenModes.Canvas
                                End If
                                If jsondata.Value(Of String)(ProtectedStrings.GetText(128891)).Equals(ProtectedStrings.GetText(128912), StringComparison.InvariantCultureIgnoreCase) Then
                                    newmode = ServiceItem.ScreenModes.Table
                                End If

                                If newmode <> ServiceItem.ScreenModes.None Then

                                    If newmode <> bitem.ScreenMode Then
                                        bitem.ScreenMode = newmode
                                    End If

                                    Dim ml As Integer = bitem.ScreenMultiLayer
                                    Dim tww As Integer = bitem.TableWidth
                                    Dim thh As Integer = bitem.TableHeight
                                    Dim twQ As Integer = bitem.TableWidthQuality
                                    Dim thQ As Integer = bitem.TableHeightQuality


                                    If jsondata.ContainsKey(ProtectedStrings.GetText(129034)) Then
                                        If jsondata.Value(Of Integer)(ProtectedStrings.GetText(129034)) = 1 Then
                                            bitem.ScreenMultiLayer = True
                                        End If
                                    End If


                                    If jsondata.ContainsKey(ProtectedStrings.GetText(129084)) Then
                                        Dim thfq As Integer = jsondata.Value(Of Integer)(ProtectedStrings.GetText(129084))
                                    End If
                                    If jsondata.ContainsKey(ProtectedStrings.GetText(129087)) Then
                                        Dim thfh As Integer = jsondata.Value(Of Integer)(ProtectedStrings.GetText(129087))
                                    End If
                                    Select Case newmode
                                        Case ServiceItem.ScreenModes.Table
                                            If jsondata.ContainsKey(ProtectedStrings.GetText(129090)) Then
                                                Dim tmlq As Integer = jsondata.Value(Of Integer)(ProtectedStrings.GetText(129090))
                                            End If
                                            If jsondata.ContainsKey(ProtectedStrings.GetText(129093)) Then
                                                Dim merge As Integer = jsondata.Value(Of Integer)(ProtectedStrings.GetText(129093))
                                            End If
                                    End Select
                                    returnresult = -1
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Dim jresout As New JObject
        jresout.Add(ProtectedStrings.GetText(129096), New JArray(jRes))
        Return New JObject() {jresout}
    End Function
#End Region 'Command Proc Draw Mode Change

#Region " Command Proc First Data "
    ''' <summary>
    ''' Decides whether the service produces screen data for this client. ProcessMsgQueue returns
    ''' Nothing while RepeatDraw is False, so this flag controls whether later commands carry
    ''' frames. When first data is needed the reply's command name is replaced by a second value the
    ''' client can tell apart.
    ''' </summary>
    Private Function ProcessFirstRequest(ByVal context As System.Web.HttpContext, _
                                   ByVal CurrentUserAuth As UserAuth, _
                                   ByVal SessionID As String, _
                                   ByVal ServiceID As Guid, _
                                   ByVal jsondata As JObject, _
                                   ByRef returnresult As Integer) As JObject()
        Dim jRes As New JObject
        jRes.Add(ProtectedStrings.GetText(128575), New JValue(ProtectedStrings.GetText(129113)))

        If Not SessionID.Equals(Guid.Empty) AndAlso SessionServer.Contains(SessionID) Then
            Dim SItem As SessionItem = SessionServer.GetItem(SessionID)
            If Not ServiceID.Equals(Guid.Empty) Then
                If SItem.Contains(ServiceID) Then
                    Dim bitem = SItem.GetByServiceID(ServiceID)
                    If bitem.NeedFirstData Then
                        ' JObject.Add throws on a key that is already present, so the old value is
                        ' removed before the new one is added.
                        jRes.Remove(ProtectedStrings.GetText(128575))
                        jRes.Add(ProtectedStrings.GetText(128575), New JValue(ProtectedStrings.GetText(129165)))
                        bitem.RepeatDraw = True
                    Else
                        bitem.RepeatDraw = False
                    End If
                End If
            End If
        End If
        Dim jresout As New JObject
        jresout.Add(ProtectedStrings.GetText(129096), New JArray(jRes))
        Return New JObject() {jresout}
    End Function
#End Region 'Command Proc First Data

#Region " Command Proc Process Message "
    ''' <summary>
    ''' Collects what the service produced since the last poll. That is the connect state once per
    ''' change and, while connected, the buffered images as base64 PNG with position, size and order
    ''' ID. It returns Nothing unless RepeatDraw is set, and a FatalError state removes the service
    ''' item. returnresult is never assigned here.
    ''' </summary>
    Private Function ProcessMsgQueue(ByVal context As System.Web.HttpContext, _
                                    ByVal CurrentUserAuth As UserAuth, _
                                    ByVal SessionID As String, _
                                    ByVal ServiceID As Guid, _
                                    ByVal jsondata As JObject, _
                                    ByRef returnresult As Integer) As JObject()

        ' Stays False unless RepeatDraw is set, and then decides whether the function returns a
        ' reply or Nothing.
        Dim lastaction As Boolean

        Dim jRes As New JObject
        jRes.Add(ProtectedStrings.GetText(128575), New JValue(ProtectedStrings.GetText(129215)))

        If Not SessionID.Equals(Guid.Empty) Then

            If SessionServer.Contains(SessionID) Then
                Dim SItem As SessionItem = SessionServer.GetItem(SessionID)
                If Not ServiceID.Equals(Guid.Empty) Then
                    If SItem.Contains(ServiceID) Then
                        Dim ServItem = SItem.GetByServiceID(ServiceID)
                        Dim remserv As Boolean = False
                        If ServItem.RepeatDraw Then
                            lastaction = True
                            Try
                                Dim time As Date = ServItem.ClientAliveTime
                                Dim alvetime As Integer = ServItem.ClientAliveInterval

                                ' Keep-alive: the user-pool lock is renewed only when the item is
                                ' connected, the interval is non-zero and that interval has
                                ' passed. With 30000 ms and the last refresh 31 s ago it renews;
                                ' at 20 s it waits. A SessionID that is not a GUID throws in New
                                ' Guid and is swallowed.
                                If ServItem.IsConnected AndAlso ServItem.ClientAliveInterval AndAlso (time.AddMilliseconds(alvetime) <= Date.Now) Then
                                    TORBELIO.Terminal.TerminalData.TerminalUserPool.UpdateLockBySessionID(New Guid(SessionID))
                                    ServItem.ClientAliveTime = Date.Now
                                End If
                            Catch

                            End Try
                            ' BufferedConnectState holds the last reported state, so the state and
                            ' file stream ID are sent once per change instead of on every poll.
                            If ServItem.BufferedConnectState <> ServItem.ConnectState Then
                                ServItem.BufferedConnectState = ServItem.ConnectState
                                jRes.Add(ProtectedStrings.GetText(129373), New JValue(CInt(ServItem.ConnectState)))
                                jRes.Add(ProtectedStrings.GetText(129386), New JValue(CInt(ServItem.FileStreamID)))
                            End If

                            Select Case ServItem.ConnectState
                                Case ServiceItem.ConnectStates.Connected
                                    Dim imglist As SortedList(Of Long, ServiceItem.BufferImages) = ServItem.BufferedImages
                                    Dim bitmapsize As Integer = 0
                                    Dim imgsubsize As Integer = 0

                                    Dim jimglist As New List(Of JObject)
                                    ' Images are taken in ascending key order. The budget is
                                    ' checked before each image, so the last one sent can
                                    ' overshoot: sizes 150000 then 100000 give a total of 250000,
                                    ' and every later image is removed from the buffer unsent.
                                    For Each img As ServiceItem.BufferImages In imglist.Values
                                        If bitmapsize < _MaxPaketSize Then
                                            Dim jbitimg As New JObject
                                            imgsubsize = 0
                                            ' Only canvas mode fills the object. In table mode an
                                            ' empty object is added, imgsubsize stays 0 so the
                                            ' budget is never reached, and the image is still
                                            ' disposed.
                                            If ServItem.ScreenMode = ServiceItem.ScreenModes.Canvas Then
                                                jbitimg.Add(ProtectedStrings.GetText(7541), New JValue(img.Rect.Left))
                                                jbitimg.Add(ProtectedStrings.GetText(129469), New JValue(img.Rect.Top))
                                                jbitimg.Add(ProtectedStrings.GetText(129084), New JValue(img.Rect.Width))
                                                jbitimg.Add(ProtectedStrings.GetText(129087), New JValue(img.Rect.Height))
                                                jbitimg.Add(ProtectedStrings.GetText(12737), New JValue(img.OrderId))
                                                jbitimg.Add(ProtectedStrings.GetText(129472), New JValue(GlobalFunc.ImageToPngBase64(img.Image, imgsubsize)))
                                            End If
                                            ' Each image taken from the buffer is disposed and its
                                            ' reference cleared, so its bitmap memory is released
                                            ' once it has been used here.
                                            img.Image.Dispose()
                                            img.Image = Nothing
                                            bitmapsize += imgsubsize
                                            jimglist.Add(jbitimg)
                                        Else
                                            ServItem.RemoveBufferImage(img.OrderId, img)
                                        End If
                                    Next
                                    If jimglist.Count > 0 Then
                                        jRes.Add(ProtectedStrings.GetText(129514), New JArray(jimglist.ToArray))
                                    End If
                                ' A fatal connection error removes the service item, so later
                                ' commands with this GUID get only default replies.
                                Case ServiceItem.ConnectStates.FatalError
                                    remserv = True
                            End Select

                            If remserv Then
                                SItem.RemoveByServiceID(ServiceID)
                            End If
                        End If
                    End If
                End If
            End If
        End If


        If lastaction Then
            Dim jresMsg As New JObject
            jresMsg.Add(ProtectedStrings.GetText(129096), New JArray(jRes))
            Return New JObject() {jresMsg}

        Else
            Return Nothing
        End If
    End Function

#End Region 'Command Proc Process Message

#Region " Command Proc Send KeyData "
    ''' <summary>
    ''' Removes the service item named by the posted GUID, if present, and clears the cached session
    ''' so the next read fetches it again. It takes no returnresult, so rval stays -1 and the
    ''' session survives. The caller flags the command as deinit, which skips the message queue.
    ''' </summary>
    Private Function ProcessDeinit(ByVal context As System.Web.HttpContext, _
                                    ByVal CurrentUserAuth As UserAuth, _
                                    ByVal SessionID As String, _
                                    ByVal ServiceID As Guid, _
                                    ByVal jsondata As JObject) As JObject()

        Dim jRes As New JObject
        jRes.Add(ProtectedStrings.GetText(128575), New JValue(ProtectedStrings.GetText(129552)))

        If Not SessionID.Equals(Guid.Empty) Then
            If SessionServer.Contains(SessionID) Then
                Dim SItem As SessionItem = SessionServer.GetItem(SessionID)
                If Not ServiceID.Equals(Guid.Empty) Then
                    If SItem.Contains(ServiceID) Then
                        SItem.RemoveByServiceID(ServiceID)
                    End If
                End If
            End If
        End If

        _currentSession = Nothing

        Dim jresout As New JObject
        jresout.Add(ProtectedStrings.GetText(129096), New JArray(jRes))
        Return New JObject() {jresout}
    End Function
#End Region 'Command Proc Send KeyData

#Region " Command Proc Send MouseData "
    ''' <summary>
    ''' Forwards one mouse event to the service item. The event type must be a non-empty string.
    ''' Event ID, x, y, button and modifier flags are optional and default to 0, 0, 0, -1 and False.
    ''' x and y reuse the keys that ProcessMsgQueue uses for image left and top. The reply carries
    ''' only the command name.
    ''' </summary>
    Private Function ProcessMouse(ByVal context As System.Web.HttpContext, _
                                    ByVal CurrentUserAuth As UserAuth, _
                                    ByVal SessionID As String, _
                                    ByVal ServiceID As Guid, _
                                    ByVal jsondata As JObject, _
                                    ByRef returnresult As Integer) As JObject()

        Dim jRes As New JObject
        jRes.Add(ProtectedStrings.GetText(128575), New JValue(ProtectedStrings.GetText(129581)))

        If Not SessionID.Equals(Guid.Empty) Then

            If SessionServer.Contains(SessionID) Then

                Dim SItem As SessionItem = SessionServer.GetItem(SessionID)
                If Not ServiceID.Equals(Guid.Empty) Then
                    If SItem.Contains(ServiceID) Then
                        Dim BItem = SItem.GetByServiceID(ServiceID)
                        If jsondata.ContainsKey(ProtectedStrings.GetText(93651)) Then
                            If Not String.IsNullOrEmpty(jsondata.Value(Of String)(ProtectedStrings.GetText(93651))) Then
                                Dim type As String = ""
                                Dim evid As Integer = 0
                                Dim posx As Integer = 0
                                Dim posy As Integer = 0
                                Dim btncode As Integer = -1
                                Dim shift As Boolean = False
                                Dim ctrl As Boolean = False
                                Dim alt As Boolean = False
                                type = jsondata.Value(Of String)(ProtectedStrings.GetText(93651))
                                If jsondata.ContainsKey(ProtectedStrings.GetText(129600)) Then evid = jsondata.Value(Of Integer)(ProtectedStrings.GetText(129600))
                                If jsondata.ContainsKey(ProtectedStrings.GetText(7541)) Then posx = jsondata.Value(Of Integer)(ProtectedStrings.GetText(7541))
                                If jsondata.ContainsKey(ProtectedStrings.GetText(129469)) Then posy = jsondata.Value(Of Integer)(ProtectedStrings.GetText(129469))
                                If jsondata.ContainsKey(ProtectedStrings.GetText(129603)) Then btncode = jsondata.Value(Of Integer)(ProtectedStrings.GetText(129603))
                                If jsondata.ContainsKey(ProtectedStrings.GetText(129616)) Then shift = jsondata.Value(Of Boolean)(ProtectedStrings.GetText(129616))
                                If jsondata.ContainsKey(ProtectedStrings.GetText(129629)) Then ctrl = jsondata.Value(Of Boolean)(ProtectedStrings.GetText(129629))
                                If jsondata.ContainsKey(ProtectedStrings.GetText(129644)) Then alt = jsondata.Value(Of Boolean)(ProtectedStrings.GetText(129644))
                                If Not String.IsNullOrEmpty(type) Then
                                    BItem.SendMouseData(type, evid, posx, posy, btncode, shift, ctrl, alt)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Dim jresout As New JObject
        jresout.Add(ProtectedStrings.GetText(129096), New JArray(jRes))
        Return New JObject() {jresout}
    End Function
#End Region 'Command Proc Send MouseData

#Region " Command Proc Send KeyBoard "



    ''' <summary>
    ''' Holds one keyboard event as read from a command, so it can be placed in a SortedList keyed
    ''' by event ID and sent in key order.
    ''' </summary>
    Friend Structure KeyData
        Public eventid As Integer
        Public keytype As String
        Public keyt As Integer
        Public keyCode As Integer
        Public charcode As Integer
        Public altkey As Boolean
        Public ctrlkey As Boolean
        Public shiftkey As Boolean
    End Structure




    ''' <summary>
    ''' Forwards one keyboard event. Both the type key and the event-ID key must be present. The
    ''' event ID is read as a string and converted to Integer, so a non-numeric value throws into
    ''' ProcessRequest's Catch, which deletes the session. The key-type value is read from the key
    ''' ProcessMouse uses for its event ID.
    ''' </summary>
    Private Function ProcessKeyBoard(ByVal context As System.Web.HttpContext, _
                                    ByVal CurrentUserAuth As UserAuth, _
                                    ByVal SessionID As String, _
                                    ByVal ServiceID As Guid, _
                                    ByVal jsondata As JObject, _
                                    ByRef returnresult As Integer) As JObject()

        Dim jRes As New JObject
        jRes.Add(ProtectedStrings.GetText(128575), New JValue(ProtectedStrings.GetText(129682)))

        If Not SessionID.Equals(Guid.Empty) Then
            If SessionServer.Contains(SessionID) Then
                Dim SItem As SessionItem = SessionServer.GetItem(SessionID)
                If Not ServiceID.Equals(Guid.Empty) Then
                    If SItem.Contains(ServiceID) Then
                        Dim BItem = SItem.GetByServiceID(ServiceID)
                        If jsondata.ContainsKey(ProtectedStrings.GetText(93651)) Then
                            If Not String.IsNullOrEmpty(jsondata.Value(Of String)(ProtectedStrings.GetText(93651))) Then
                                If jsondata.ContainsKey(ProtectedStrings.GetText(129697)) Then
                                    ' kl gets at most one entry per command, so Add never meets a
                                    ' duplicate key, and the loop below sends that entry.
                                    Dim kl As New SortedList(Of Integer, KeyData)
                                    Dim evid As Integer = 0
                                    Dim type As String = ""
                                    Dim keyt As Integer = 0
                                    Dim keyc As Integer = 0
                                    Dim charc As Integer = 0
                                    Dim alt As Boolean = False
                                    Dim ctrl As Boolean = False
                                    Dim shift As Boolean = False

                                    type = jsondata.Value(Of String)(ProtectedStrings.GetText(93651))
                                    evid = jsondata.Value(Of String)(ProtectedStrings.GetText(129697))
                                    If jsondata.ContainsKey(ProtectedStrings.GetText(129600)) Then keyt = jsondata.Value(Of Integer)(ProtectedStrings.GetText(129600))
                                    If jsondata.ContainsKey(ProtectedStrings.GetText(129712)) Then keyc = jsondata.Value(Of Integer)(ProtectedStrings.GetText(129712))
                                    If jsondata.ContainsKey(ProtectedStrings.GetText(129727)) Then charc = jsondata.Value(Of Integer)(ProtectedStrings.GetText(129727))
                                    If jsondata.ContainsKey(ProtectedStrings.GetText(129616)) Then shift = jsondata.Value(Of Boolean)(ProtectedStrings.GetText(129616))
                                    If jsondata.ContainsKey(ProtectedStrings.GetText(129629)) Then ctrl = jsondata.Value(Of Boolean)(ProtectedStrings.GetText(129629))
                                    If jsondata.ContainsKey(ProtectedStrings.GetText(129644)) Then alt = jsondata.Value(Of Boolean)(ProtectedStrings.GetText(129644))
                                    If Not String.IsNullOrEmpty(type) Then
                                        kl.Add(evid, New KeyData With {.eventid = evid, .altkey = alt, .charcode = charc, .ctrlkey = ctrl, .keyCode = keyc, .keyt = keyt, .keytype = type, .shiftkey = shift})
                                    End If
                                    If kl.Count > 0 Then
                                        For Each mydata In kl.Values
                                            BItem.SendKeyBoardData(mydata.keytype, mydata.keyt, mydata.keyCode, mydata.charcode, mydata.shiftkey, mydata.ctrlkey, mydata.altkey)
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Dim jresout As New JObject
        jresout.Add(ProtectedStrings.GetText(129096), New JArray(jRes))
        Return New JObject() {jresout}
    End Function

#End Region 'Command Proc Send KeyBoard

#Region " Command Proc Screen Resize "
    ''' <summary>
    ''' Asks the service item to resize to a positive width and height. The size is echoed only when
    ''' ResizeScreen reports success, so the client can tell whether the change took. Unlike
    ''' ProcessInit, no swap, subtraction, even-width step or minimum is applied, so 1023x700 is
    ''' passed as is. A zero, negative or missing dimension leaves the reply with just the command
    ''' name.
    ''' </summary>
    Private Function ProcessScreenResize(ByVal context As System.Web.HttpContext, _
                                    ByVal CurrentUserAuth As UserAuth, _
                                    ByVal SessionID As String, _
                                    ByVal ServiceID As Guid, _
                                    ByVal jsondata As JObject, _
                                    ByRef returnresult As Integer) As JObject()

        Dim jRes As New JObject
        jRes.Add(ProtectedStrings.GetText(128575), New JValue(ProtectedStrings.GetText(129771)))

        If Not SessionID.Equals(Guid.Empty) Then
            If SessionServer.Contains(SessionID) Then
                Dim SItem As SessionItem = SessionServer.GetItem(SessionID)
                If Not ServiceID.Equals(Guid.Empty) Then
                    If SItem.Contains(ServiceID) Then
                        Dim BItem = SItem.GetByServiceID(ServiceID)
                        If jsondata.ContainsKey(ProtectedStrings.GetText(129084)) Then
                            If jsondata.Value(Of Integer)(ProtectedStrings.GetText(129084)) > 0 Then 'Width
                                If jsondata.ContainsKey(ProtectedStrings.GetText(129087)) Then ' height
                                    If jsondata.Value(Of Integer)(ProtectedStrings.GetText(129087)) > 0 Then 'height
                                        Dim width As Integer = jsondata.Value(Of Integer)(ProtectedStrings.GetText(129084))
                                        Dim Height As Integer = jsondata.Value(Of Integer)(ProtectedStrings.GetText(129087))

                                        If BItem.ResizeScreen(width, Height) Then
                                            jRes.Add(ProtectedStrings.GetText(129084), New JValue(width))
                                            jRes.Add(ProtectedStrings.GetText(129087), New JValue(Height))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Dim jresout As New JObject
        jresout.Add(ProtectedStrings.GetText(129096), New JArray(jRes))
        Return New JObject() {jresout}
    End Function
#End Region 'Command Proc Screen Resize

#End Region 'Commands Interpreter

End Class
