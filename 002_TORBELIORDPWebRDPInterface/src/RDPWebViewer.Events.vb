' Configures a viewer panel for the requesting browser, loads and saves per-user cursor display
' settings, and defines an overlay notice control with its own client script. Init reads the
' browser data and adjusts full screen and touch input, and Load picks the page URL, fills the
' notice texts, reads the user's settings and registers the viewer script once per control type.
' Client callbacks go through RaiseCallbackEvent, which stores a status code for
' GetCallbackResult, and they write the same ShowCursorMenu_/ShowLocalMouse_ setting names that
' SetSettings reads. RDPWebWaiter keeps its texts in view state, renders a hidden dialog and
' blocker whose IDs come from its UniqueID, and registers script functions named after that
' UniqueID to show and hide them.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TORBELIO.RDPWeb.RessourceData

Partial Public Class RDPWebViewer
    Inherits Panel
    Implements ICallbackEventHandler

    Private Sub RDPWebViewer_Init(sender As Object, e As EventArgs) Handles Me.Init
        _Browserdata = GlobalFunc.GetBrowser(Me.Context)
        Me.IsMobile = _Browserdata.IsMobile

        ' Full screen is switched off when the browser data lacks the SupportsFullScreen flag,
        ' even if the page asked for it.
        If Me.AllowFullScreen And ((_Browserdata.Flags And GlobalFunc.BrowserFlags.SupportsFullScreen) <> GlobalFunc.BrowserFlags.SupportsFullScreen) Then
            Me.AllowFullScreen = False
        End If

        ' Mobile browsers get touch events and a visible local cursor, and the tab input and
        ' cursor menu are only added as child controls in this case; the tab input's ID is the
        ' viewer's ClientID plus "_tab".
        If _Browserdata.IsMobile Then
            Me._AddTouchEvents = True
            Me.ShowLocalCursor = True
            Me.TabInput.ID = Me.ClientID & "_tab"
            Me.Controls.Add(Me.TabInput)
            Me.Controls.Add(Me.CursorMenu)
        End If
    End Sub

    Private Sub SetSettings()
        ' Without a valid user the method leaves ShowCursorMenu and ShowLocalCursor as they are,
        ' so a mobile viewer keeps the local cursor that Init turned on.
        If Me.UserID <= 0 Then
            Return
        End If

        'Read ShowCursor from UserSettings
        Dim DesktopType As String = IIf(IsMobile, "Mob", "Web")
        ' Setting names end in "_Mob" or "_Web", so mobile and desktop keep separate values;
        ' RaiseCallbackEvent writes under the same names.
        Dim Setting As Terminal.TerminalData.TerminalUserProperty = Terminal.TerminalData.TerminalUserProperty.ByUserPropIDName(Me.UserID, GlobalFunc.UserSettingsID, "ShowCursorMenu_" & DesktopType)

        If Not (Setting Is Nothing) Then
            Me.ShowCursorMenu = CBool(Setting.Value)
        Else
            ' With no stored value the cursor menu is shown.
            Me.ShowCursorMenu = True
        End If


        Setting = Terminal.TerminalData.TerminalUserProperty.ByUserPropIDName(Me.UserID, GlobalFunc.UserSettingsID, "ShowLocalMouse_" & DesktopType)

        ' With no stored value the local cursor is shown only on mobile browsers.
        If Not (Setting Is Nothing) Then
            Me.ShowLocalCursor = CBool(Setting.Value)
        ElseIf IsMobile Then
            Me.ShowLocalCursor = True
        Else
            Me.ShowLocalCursor = False
        End If
    End Sub

    Public ReadOnly Property IsTouch() As Boolean
        Get
            Return _AddTouchEvents
        End Get
    End Property

    Private Sub RDPWebViewer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A callback renders no page, so the script is only registered for full requests.
        If Page.IsCallback Then
            Return
        End If

        If String.IsNullOrEmpty(System.Configuration.ConfigurationManager.AppSettings("PageURL")) Then
            PageUrl = Me.Context.Request.Url.GetLeftPart(UriPartial.Authority) + Me.Context.Request.ApplicationPath

        Else
            PageUrl = System.Configuration.ConfigurationManager.AppSettings("PageURL")
        End If

        SetText()
        SetSettings()

        Dim CSM As ClientScriptManager = Page.ClientScript

        If Not CSM.IsClientScriptIncludeRegistered(Me.GetType(), "RDPWebViewer") Then
            ' The registration check keeps several viewers on one page from adding the same
            ' include twice.
            CSM.RegisterClientScriptInclude(Me.GetType(), "RDPWebViewer", GlobalFunc.ToBase64JavaScript(GenerateScript))
        End If
    End Sub

    Private Sub SetText()
        NotifyBox.TitleText = SR.GetString("NotifyTitle")
        NotifyBox.ContentText = SR.GetString("NotifyText")
        ' IsNewWindow picks between a start button that submits to default.aspx and a button that
        ' replaces its parent's content with Resume and Close page links.
        If IsNewWindow Then
            NotifyBox.ButtonText = SR.GetString("StartButton")
            NotifyBox.ButtonCommand = "$(this).parent().html('Please wait...');submitonlyget('default.aspx');"
        Else
            NotifyBox.ButtonText = SR.GetString("ShowNew")
            ' Both quote kinds are already used by the JavaScript string and the onclick
            ' attributes, so the URL is quoted with &quot;.
            NotifyBox.ButtonCommand = "$(this).parent().html('<a href=\'#\' onclick=\'submitonlyget(&quot;default.aspx?open=1&quot;);\'>Resume</a> | <a href=\'#\' onclick=\'window.close();\'>Close page</a>');"
        End If
    End Sub

    Public Function GetCallbackResult() As String Implements ICallbackEventHandler.GetCallbackResult
        ' ASP.NET calls RaiseCallbackEvent first, so this returns the code it left: "-1" for an
        ' ignored or invalid call, "1" for a saved setting, "-99" for an unknown action.
        Return _CallBackRetrun
    End Function

    Public Sub RaiseCallbackEvent(eventArgument As String) Implements ICallbackEventHandler.RaiseCallbackEvent
        _CallBackRetrun = "-1" 'Nicht anmelden! Es gibt alot von diesen http calls, welche unsinnig sind

        If String.IsNullOrEmpty(eventArgument) Then
            Return
        End If

        Dim objLoginAs As New UserAuth
        ' The "param=" prefix takes whatever comes before the first "&", so the action and value
        ' must follow an "&"; for example "&a=lc&value=false" gives param empty, a "lc" and value
        ' "false", while "a=lc" alone would make param "a=lc" and leave a missing.
        Dim Params As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString("param=" & eventArgument)

        ' Init normally sets the browser data; it is read again here if it is missing.
        If _Browserdata Is Nothing Then
            _Browserdata = GlobalFunc.GetBrowser(Me.Context)
        End If

        ' A missing action leaves the result at "-1".
        Dim Action As String = Params("a")

        If Action Is Nothing Then
            Return
        End If

        ' Settings are only written for a logged-in user; otherwise the result stays "-1".
        If Me.UserID > 0 AndAlso _Browserdata IsNot Nothing Then

            'Mobile or Web
            Dim DesktopType As String = IIf(_Browserdata.IsMobile, "Mob", "Web")
            If Terminal.TerminalData.Connection.AccessKey.Equals(Guid.Empty) Then Return
            Select Case Params("a")
                Case "sc"
                    Dim Value As Boolean = True
                    ' Boolean.TryParse accepts "true" or "false" in any case; anything else
                    ' returns with "-1" and nothing is stored.
                    If Not Boolean.TryParse(Params("value"), Value) Then Return
                    Terminal.TerminalData.TerminalUserProperty.SetOrCreate(Me.UserID, GlobalFunc.UserSettingsID, "ShowCursorMenu_" & DesktopType, Value)
                    _CallBackRetrun = "1"

                Case "lc"
                    Dim Value As Boolean = True
                    If Not Boolean.TryParse(Params("value"), Value) Then Return
                    Terminal.TerminalData.TerminalUserProperty.SetOrCreate(Me.UserID, GlobalFunc.UserSettingsID, "ShowLocalMouse_" & DesktopType, Value)
                    _CallBackRetrun = "1"


                Case Else

                    ' Any other action is reported as "-99" so the client can tell it apart from a
                    ' rejected request.
                    _CallBackRetrun = "-99"



            End Select

        End If

    End Sub

End Class

''' <summary>
''' Renders a notice dialog over a full-page blocker, with show and hide functions written into the
''' page script.
''' </summary>
<ToolboxData("<{0}:RDPWebWaiter runat=server></{0}:RDPWebWaiter>")> _
Public Class RDPWebWaiter
    Inherits Panel

    Protected Overrides ReadOnly Property TagKey As System.Web.UI.HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Div
        End Get
    End Property

    ''' <summary>
    ''' Each text property is held in view state so it survives postbacks, and it falls back to a
    ''' fixed default when unset.
    ''' </summary>
    Public Property TitleText As String
        Get
            Dim Result As Object = ViewState("TitleText")
            If Result IsNot Nothing Then
                Return CStr(ViewState("TitleText"))
            End If
            Return "No Title"
        End Get
        Set(value As String)
            ViewState("TitleText") = value
        End Set
    End Property

    Public Property ContentText As String
        Get
            Dim Result As Object = ViewState("ContentText")
            If Result IsNot Nothing Then
                Return CStr(ViewState("ContentText"))
            End If
            Return "No Text"
        End Get
        Set(value As String)
            ViewState("ContentText") = value
        End Set
    End Property

    ''' <summary>
    ''' The default label is the same string as the button's CSS class.
    ''' </summary>
    Public Property ButtonText As String
        Get
            Dim Result As Object = ViewState("ButtonText")
            If Result IsNot Nothing Then
                Return CStr(ViewState("ButtonText"))
            End If
            Return "ui-button"
        End Get
        Set(value As String)
            ViewState("ButtonText") = value
        End Set
    End Property

    ''' <summary>
    ''' Kept under the view-state key "ButtonANC"; defaults to True.
    ''' </summary>
    Public Property ButtonDisableAfterClick As Boolean
        Get
            Dim Result As Object = ViewState("ButtonANC")
            If Result IsNot Nothing Then
                Return CBool(ViewState("ButtonANC"))
            End If
            Return True
        End Get
        Set(value As Boolean)
            ViewState("ButtonANC") = value
        End Set
    End Property

    Public Property ButtonCommand As String
        Get
            ' An empty command means the button gets no onclick or onmouseup handler in Render.
            If ViewState("ButtonCommand") Is Nothing Then Return ""
            Return CStr(ViewState("ButtonCommand"))
        End Get
        Set(value As String)
            ViewState("ButtonCommand") = value
        End Set
    End Property

    ''' <summary>
    ''' Render writes the whole markup itself without calling the base, so child controls and the
    ''' Panel's own attributes are not emitted here. The outer base div starts hidden, and the
    ''' script from Load shows it.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        writer.WriteBeginTag("div")
        writer.WriteAttribute("id", "base_" & Me.UniqueID)
        writer.WriteAttribute("style", "display:none;")
        writer.Write(HtmlTextWriter.TagRightChar)
        writer.WriteBeginTag("div")
        writer.WriteAttribute("style", "display:table; width:100%; height:100%; text-align:center;")
        writer.Write(HtmlTextWriter.TagRightChar)
        writer.WriteBeginTag("span")
        writer.WriteAttribute("id", "content_" & Me.UniqueID)
        writer.Write(HtmlTextWriter.TagRightChar)
        ' TitleText and ContentText are written as they are, so they may carry markup, while the
        ' button label below is HTML-encoded.
        writer.Write(TitleText)
        writer.WriteEndTag("span")

        writer.WriteBeginTag("p")
        writer.WriteAttribute("id", "message_" & Me.UniqueID)
        writer.Write(HtmlTextWriter.TagRightChar)
        writer.Write(ContentText)
        writer.WriteEndTag("p")

        writer.Write("<br />")
        writer.WriteBeginTag("p")
        writer.WriteAttribute("id", "button_" & Me.UniqueID)
        writer.WriteAttribute("Style", "width:100%;")
        writer.Write(HtmlTextWriter.TagRightChar)

        writer.WriteBeginTag("button")

        writer.WriteAttribute("class", "ui-button")
        writer.WriteAttribute("value", ButtonText)

        If Not String.IsNullOrEmpty(ButtonCommand) Then
            writer.WriteAttribute("onclick", ButtonCommand)
            ' The button is disabled on mouse up, after the click handler has run.
            If ButtonDisableAfterClick Then writer.WriteAttribute("onmouseup", "this.disabled = true;")
        End If

        writer.Write(HtmlTextWriter.TagRightChar)
        writer.WriteEncodedText(ButtonText)

        writer.WriteEndTag("button")
        writer.WriteEndTag("p")
        writer.WriteEndTag("div")
        writer.WriteEndTag("div")

        ' The blocker is a sibling of the base div, so Show and Hide switch it separately.
        writer.WriteBeginTag("div")
        writer.WriteAttribute("id", "blocker_" & Me.UniqueID)
        writer.WriteAttribute("class", "blocker_")
        writer.Write(HtmlTextWriter.TagRightChar)
        writer.WriteEndTag("div")
    End Sub

    Private Sub RDPWebWaiter_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim CSM As ClientScriptManager = Page.ClientScript
        Dim Script As New System.Text.StringBuilder

        ' The include key holds the UniqueID, so each notice on a page registers its own functions
        ' once.
        If CSM.IsClientScriptIncludeRegistered(Me.GetType(), "base_" & Me.UniqueID) Then Return
        Dim JQID As String = JqueryEscape(Me.UniqueID)
        ' Variable and function names use the raw UniqueID, while jQuery selectors use the escaped
        ' JQID and getElementById takes the raw ID, which needs no escaping.
        Script.AppendLine("var " & Me.UniqueID & "_timer = null;")
        Script.AppendLine("var " & Me.UniqueID & "_visible = false;")
        Script.AppendLine("var " & Me.UniqueID & "_count = 0;")

        Script.AppendLine("function " & Me.UniqueID & "_Show(){")
        Script.AppendLine("  $('#base_" & JQID & "').show();")
        Script.AppendLine("  $('#blocker_" & JQID & "').css('display', 'block');")
        ' Clearing the timer cancels a pending hide; for example, if Show runs within 500 ms of
        ' Hide, the dialog stays up and the text, faded out by Hide, fades back in because the
        ' count is above zero.
        Script.AppendLine("  window.clearTimeout(" & Me.UniqueID & "_timer);")
        ' When the cookie_consent cookie exists the button is hidden; otherwise it fades in.
        Script.AppendLine("  if ($.cookie(""cookie_consent"") != null) {")
        Script.AppendLine("    $('#button_" & JQID & "').hide();")
        Script.AppendLine("  } else {")
        Script.AppendLine("    $('#button_" & JQID & "').fadeIn(200);")
        Script.AppendLine("}")
        Script.AppendLine("  if (" & Me.UniqueID & "_count > 0) {")
        Script.AppendLine("    $('#content_" & JQID & "').hide().fadeIn(500);")
        Script.AppendLine("    $('#message_" & JQID & "').hide().fadeIn(500);")
        Script.AppendLine("}")
        Script.AppendLine("  " & Me.UniqueID & "_timer = null;")
        Script.AppendLine("  " & Me.UniqueID & "_visible = true;")
        Script.AppendLine("  $(window).scrollTop(0);")
        Script.AppendLine("  document.getElementById('base_" & Me.UniqueID & "').setAttribute('aria-labelledby', 'content_" & Me.UniqueID & "');")
        Script.AppendLine("}")
        Script.AppendLine("//-----")

        Script.AppendLine("function " & Me.UniqueID & "_Hide(){")
        ' Hide does nothing unless the dialog is visible, and each hide raises the count that Show
        ' uses to fade the text back in.
        Script.AppendLine("  if (!" & Me.UniqueID & "_visible) return;")
        Script.AppendLine("  ++" & Me.UniqueID & "_count;")
        Script.AppendLine("  self." & Me.UniqueID & "_visible = false;")
        ' The jQuery cookie plugin sets the cookie site-wide for 365 days, so later Show calls
        ' hide the button.
        Script.AppendLine("  $.cookie(""cookie_consent"", ""true"", { expires: 365, path: '/' });")
        ' A pending timer means a hide is already under way, so the fade is not started again.
        Script.AppendLine("  if (" & Me.UniqueID & "_timer != null) return;")
        Script.AppendLine("    $('#message_" & JQID & "').fadeOut(500);")
        Script.AppendLine("    $('#content_" & JQID & "').fadeOut(500);")
        Script.AppendLine("  document.getElementById('message_" & Me.UniqueID & "').setAttribute('aria-hidden', 'true');")
        ' The base and blocker are hidden after 500 ms, when the fade-outs have finished.
        Script.AppendLine("  window." & Me.UniqueID & "_timer = window.setTimeout(function(){ document.getElementById('base_" & Me.UniqueID & "').style.display = 'none'; document.getElementById('blocker_" & Me.UniqueID & "').style.display = 'none'; }, 500);")
        Script.AppendLine("}")
        Script.AppendLine("//-----")

        CSM.RegisterClientScriptInclude(Me.GetType(), "base_" & Me.UniqueID, GlobalFunc.ToBase64JavaScript(Script.ToString))

    End Sub

    ''' <summary>
    ''' The VB literal "\\:" is two backslashes, which the JavaScript string turns into one. For
    ''' example, id "x:y" is written as '#base_x\\:y' and jQuery receives #base_x\:y.
    ''' The "$" between naming containers in a UniqueID is escaped the same way.
    ''' </summary>
    Private Function JqueryEscape(Text As String) As String
        Return Text.Replace(":", "\\:").Replace("$", "\\$")
    End Function

End Class
