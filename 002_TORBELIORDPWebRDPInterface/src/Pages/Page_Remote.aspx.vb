' Hosts a remote desktop viewer control and its menu, and emits the client script that drives
' them. On Init the page switches the thread culture to the session's LCID, fills UserAuth from
' the logon settings and sends anyone not logged on to the login page. On the first load it reads
' the SeID query value into ServiceID, which is kept in ViewState. It then looks up the matching
' service item through SessionServer and configures the menu and the viewer from it, or redirects
' to the default page. At PreRenderComplete it registers one script block, wrapping any lines
' queued through AddJQueryStart in a document-ready handler.
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports TORBELIO.Terminal.TerminalData
Imports TORBELIO.RDPWeb.RessourceData

Namespace Pages
Public Class Page_Remote
    Inherits IXRORIOPage

    ''' <summary>
    ''' Created on first use by the UserAuth property, so read it through the property rather than
    ''' the field.
    ''' </summary>
    Private _UserAuth As UserAuth = Nothing
    ''' <summary>
    ''' GenerateScript reads this during PreRenderComplete, so lines added after that point never
    ''' reach the client.
    ''' </summary>
    Private _StartScript As New StringBuilder
    ''' <summary>
    ''' Copied from remoteviewer.IsTouch during Init and passed on to the menu there.
    ''' </summary>
    Private _IsTouchPanel As Boolean = False

    ''' <summary>
    ''' Null or empty text is ignored, and each accepted text becomes its own line inside the
    ''' document-ready function.
    ''' </summary>
    Friend Sub AddJQueryStart(ByVal Text As String)
        If Not String.IsNullOrEmpty(Text) Then
            _StartScript.AppendLine(Text)
        End If
    End Sub

    Public ReadOnly Property IsTouchPanel() As Boolean
        Get
            Return _IsTouchPanel
        End Get
    End Property

    Public ReadOnly Property JQueryStartUpScript() As String
        Get
            Return _StartScript.ToString
        End Get
    End Property

    Public ReadOnly Property UserAuth() As UserAuth
        Get
            If _UserAuth Is Nothing Then
                _UserAuth = New UserAuth
            End If
            Return _UserAuth
        End Get
    End Property

    Public Property ServiceID() As Guid
        Get
            ' A missing ViewState entry yields Guid.Empty, which is the same value stored when
            ' SeID cannot be parsed.
            If ViewState("ServiceID") Is Nothing Then
                Return Guid.Empty
            End If

            Return CType(ViewState("ServiceID"), Guid)
        End Get
        Set(ByVal value As Guid)
            ViewState("ServiceID") = value
        End Set
    End Property

    ''' <summary>
    ''' The error template comes from SR and has {0} and {1} replaced by the code and the text. The
    ''' JavaScript string replace only changes the first occurrence of each placeholder.
    ''' </summary>
    Friend Function GenerateScript() As String
        Dim Text As New StringBuilder
        Text.AppendLine("$(document).ready(function() { ")
        Text.AppendLine(JQueryStartUpScript)
        Text.AppendLine("});")
        Text.AppendLine("function ShowError(ErrorCode, ErrorText)")
        Text.AppendLine("{")
        Text.AppendLine("ShowErrorDefault(ErrorCode, ErrorText);")
        Text.AppendLine("}")
        Text.AppendLine("function ShowWait()")
        Text.AppendLine("{")
        Text.AppendLine("$('#waitImage').show();")
        Text.AppendLine("}")
        Text.AppendLine("function HideWait()")
        Text.AppendLine("{")
        Text.AppendLine("$('#waitImage').hide();")
        Text.AppendLine("}")
        Text.AppendLine("")
        Text.AppendLine("function ShowErrorDefault(ErrorCode, ErrorText)")
        Text.AppendLine("{")
        Text.AppendLine("HideWait();")
        Text.AppendLine("var textError='" & SR.GetStringJavaScript("Page_Login.ErrorOccured") & "';")
        Text.AppendLine("textError=textError.replace(""{0}"",ErrorCode)")
        Text.AppendLine("textError=textError.replace(""{1}"",ErrorText)")
        Text.AppendLine("alert(textError);")
        Text.AppendLine("}")
        Text.AppendLine("")
        Text.AppendLine("function CheckError()")
        Text.AppendLine("{")
        ' Element ids are built from remoteviewer.ClientID plus a suffix, so they must match the
        ' ids the viewer renders.
        Text.AppendLine("var clientState=$get('" & remoteviewer.ClientID & "_ClientState').value;")
        Text.AppendLine("if (clientState!='')")
        Text.AppendLine("{")
        Text.AppendLine("CheckErrorMessage(clientState);")
        Text.AppendLine("}")
        Text.AppendLine("}")
        Text.AppendLine("//$(document).ready(function () { ")
        Text.AppendLine("")
        Text.AppendLine("var RdpObject = $get('" & remoteviewer.ClientID & "_RDPObj');")
        Text.AppendLine("var rdpctl=$get('" & remoteviewer.ClientID & "_remoteDesktop');")
        ' These buttons mirror LoadData's menu setup: a new window keeps Close and hides Save, and
        ' an embedded view does the reverse.
        If (remoteviewer.IsNewWindow) Then
            Text.AppendLine("$('#RDPMenu_BtnSave').hide();")
        Else
            Text.AppendLine("$('#RDPMenu_BtnClose').hide();")
        End If

        ' This runs when the script block itself executes, not on document ready.
        Text.AppendLine("HideWait();")

        Return Text.ToString
    End Function


    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        ' The menu is given the viewer's ClientID and touch flag during Init, before any load
        ' handler uses them.
        RDPMenu.RDPScreenID = remoteviewer.ClientID
        _IsTouchPanel = remoteviewer.IsTouch
        RDPMenu.IsTouchScreen = _IsTouchPanel

        Dim con As HttpContext = Context
        If Not con Is Nothing Then
            Dim currentLCID As Integer
            currentLCID = CurrentSession.LCID
            ' The culture changes only when the session LCID differs. Setting both thread cultures
            ' and SR.Culture keeps formatting and localized strings in step.
            If currentLCID <> Threading.Thread.CurrentThread.CurrentCulture.LCID Then
                Dim NewCulture As System.Globalization.CultureInfo
                NewCulture = System.Globalization.CultureInfo.GetCultureInfo(currentLCID)
                Threading.Thread.CurrentThread.CurrentCulture = NewCulture
                Threading.Thread.CurrentThread.CurrentUICulture = NewCulture
                SR.Culture = NewCulture
            End If

            Try
                Me.UserAuth.UserSetupID = CurrentLogonSetupID
                If Not Me.TermSettings Is Nothing Then
                    ' This is a bit test, true only when the DoNotAllowPasswordChange bit is set
                    ' in WebFlag. A null TermSettings leaves password change allowed.
                    If ((Me.TermSettings.WebFlag And TermSettings.WebFlags.DoNotAllowPasswordChange) = TermSettings.WebFlags.DoNotAllowPasswordChange) Then
                        Me.UserAuth.DisallowPasswordChange = True
                    Else
                        Me.UserAuth.DisallowPasswordChange = False
                    End If
                Else
                    Me.UserAuth.DisallowPasswordChange = False
                End If

                Me.UserAuth.Waittoken = CurrentSession.WaitForToken
                If Not Me.UserAuth.IsLogOn() Then
                    ' Response.Redirect with True ends the request by aborting the thread. The
                    ' Catch below does not stop it, because ThreadAbortException is raised
                    ' again when the Catch block ends.
                    Me.Response.Redirect("~/login.aspx", True)
                End If
            Catch ex As Exception
                ' A bare Throw rethrows the same exception and keeps its original stack trace.
                Throw
            End Try
        Else
            ' Without a context there is no session or request to work from, so Init fails
            ' outright.
            Throw New Exception("No HTTP context available.")
        End If
    End Sub

    Private Sub Page_LoadNotPostBack(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadNotPostBack
        Dim LiD As String = Request("SeID")
        If Not LiD Is Nothing Then
            Try
                ' The Guid constructor throws on malformed text, and the Catch then resets
                ' ServiceID. For example, SeID=abc gives Guid.Empty and leaves IsNewWindow
                ' untouched, because the exception is raised before that branch.
                ServiceID = New Guid(Request("SeID"))
                ' Only the presence of isNewWindow counts, so ?isNewWindow=0 still sets
                ' IsNewWindow to True.
                If Not Request("isNewWindow") Is Nothing Then
                    remoteviewer.IsNewWindow = True
                Else
                    remoteviewer.IsNewWindow = False
                End If
            Catch ex As Exception
                ServiceID = Guid.Empty
            End Try
        End If
        ' LoadData runs even without SeID. In that case ServiceID stays Guid.Empty unless
        ' ViewState already held a value.
        LoadData()
    End Sub

    ''' <summary>
    ''' Every missing link falls through to the redirect at the end: not logged on, no user data, no
    ''' session, empty internal id, or no session item. A missing service item throws instead.
    ''' </summary>
    Private Sub LoadData()
        If Me.UserAuth.IsLogOn() Then
            Dim obj As TerminalUser = Me.UserAuth.LogonUserData
            If Not obj Is Nothing Then
                If Not Me.UserAuth.CurrentSession Is Nothing Then
                    If Not String.IsNullOrEmpty(Me.UserAuth.CurrentSession.InternalSessionID) Then
                        Dim SOB As SessionItem = SessionServer.GetItem(Me.UserAuth.CurrentSession.InternalSessionID)
                        If Not SOB Is Nothing Then

                            ' GetByServiceID is called on a second GetItem lookup rather than on
                            ' SOB. CType then requires the result to be a ServiceItem.
                            Dim SrvOb As ServiceItem = CType(SessionServer.GetItem(Me.UserAuth.CurrentSession.InternalSessionID).GetByServiceID(ServiceID), ServiceItem)
                            If Not SrvOb Is Nothing Then
                                Me.Title = SrvOb.ServerName & " - " & VELDATECMasterPage.TermSettings.AppName
                                RDPMenu.NameLabel = Me.UserAuth.UserFullName
                                RDPMenu.BrowserType = Browserdata.DefinitionName
                                RDPMenu.CurrentKeySelected = CurrentSession.LCID
                                RDPMenu.ServiceObj = SrvOb
                                RDPMenu.RemoteViewerName = remoteviewer.ClientID
                                ' After the If below, ShowFullScreen simply equals
                                ' remoteviewer.AllowFullScreen.
                                RDPMenu.ShowFullScreen = True
                                If remoteviewer.AllowFullScreen Then
                                    RDPMenu.ShowFullScreen = True
                                Else
                                    RDPMenu.ShowFullScreen = False
                                End If
                                If remoteviewer.IsNewWindow Then
                                    RDPMenu.ShowCloseWindow = True
                                    RDPMenu.ShowCloseSession = False

                                Else
                                    RDPMenu.ShowCloseWindow = False
                                    RDPMenu.ShowCloseSession = True

                                End If

                                ' The viewer is sized and initialized only for a connected
                                ' service. Otherwise the menu is set up but no screen is
                                ' initialized.
                                If SrvOb.IsConnected = True Then
                                    remoteviewer.IsFullSize = SrvOb.ScreenFullSize
                                    remoteviewer.Height = SrvOb.ScreenHeight
                                    remoteviewer.Width = SrvOb.ScreenWidth
                                    remoteviewer.UserID = Me.UserAuth.UserID
                                    remoteviewer.ServiceObject = SrvOb
                                    remoteviewer.InitScreen()
                                End If
                            Else
                                Throw New Exception(SR.GetString("Page_Remote.InitSessionFailed"))
                            End If

                            ' Returning here skips the redirect below whenever the session item
                            ' was found.
                            Return
                        End If
                    End If
                End If
            End If
        End If
        Me.Response.Redirect("~/default.aspx", True)
    End Sub

    Private Sub Page_PreRenderComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRenderComplete
        Dim cs As ClientScriptManager = Me.Page.ClientScript
        ' The type and key "JsCode" make registration happen at most once per page type in the
        ' response.
        If Not cs.IsClientScriptBlockRegistered(Me.GetType(), "JsCode") Then
            Dim cstext1 As New StringBuilder
            cstext1.AppendLine("<script type=""text/javascript"" language=""javascript"">")
            cstext1.AppendLine(GenerateScript)
            cstext1.AppendLine("</script>")
            cs.RegisterClientScriptBlock(Me.GetType(), "JsCode", cstext1.ToString)
        End If
    End Sub

    Private Function JqueryEscape(ByVal Text As String) As String
        ' A VB literal has no escape characters, so "a.b" becomes a\\.b with two backslashes.
        ' Inside a JavaScript string literal that reads as a\.b, which escapes the dot for a
        ' jQuery selector.
        Return Text.Replace(".", "\\.")
    End Function

End Class
End Namespace
