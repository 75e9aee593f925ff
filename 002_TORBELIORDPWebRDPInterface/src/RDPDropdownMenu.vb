' Renders a remote desktop page's header and drop-down menu, plus an RDPScreen area, and builds
' the client script that drives them. Display options live in ViewState, each key with its own
' default, so they survive postbacks. ServiceObj and RemoteViewerName are plain fields and must be
' set again on every request. On Init the control builds a KeyMapper from an XML file under the
' application root, and Render reads its LCIDs to fill the keyboard selector. On PreRender,
' GenerateScript runs once per control type and its output is registered as a script include;
' GenerateScript also queues startup snippets on the page when that page is a Page_Remote.
Imports Microsoft.VisualBasic

Imports TORBELIO.RDPWeb.RDPInterface.Pages

Imports System.IO
Imports System.Globalization
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports TORBELIO.RDPWeb.RessourceData
Imports System.Web.UI.Page


''' <summary>
''' Designer markup template: when the control is dropped from the toolbox, {0} is replaced by the
''' registered tag prefix.
''' </summary>
<ToolboxData("<{0}:RDPDropdownMenu runat=server></{0}:RDPDropdownMenu>")>
Public Class RDPDropdownMenu
    Inherits Panel

    ''' <summary>
    ''' Supplies the server name, description and service time. Render writes nothing at all while
    ''' this is Nothing, and the timing part of GenerateScript is skipped in that case too.
    ''' </summary>
    Dim _ServiceObj As ServiceItem
    ''' <summary>
    ''' Kept only for the current request. GenerateScript appends it to the server name only when it
    ''' is non-empty, and only inside the special-keys or keyboard-selector script blocks.
    ''' </summary>
    Dim _RemoteViewerName As String
    ''' <summary>
    ''' Created in the Init handler. Render's keyboard-selector loop reads KeyLcids from it, so
    ''' Render depends on Init having run first.
    ''' </summary>
    Dim _KeyMapper As KeyMapper
    Dim appPath As String = ""


    Protected Overloads Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Div
        End Get
    End Property
    Friend Property ServiceObj As ServiceItem
        Get
            Return _ServiceObj
        End Get
        Set(value As ServiceItem)
            _ServiceObj = value
        End Set
    End Property
    Friend Property RemoteViewerName As String
        Get
            Return _RemoteViewerName
        End Get
        Set(value As String)
            _RemoteViewerName = value
        End Set
    End Property
    ''' <summary>
    ''' Hands a snippet to the page's startup list only when the hosting page is a Page_Remote. On
    ''' any other page the snippet is dropped without error, so every AddJQueryStart call in
    ''' GenerateScript then has no effect.
    ''' </summary>
    Friend Sub AddJQueryStart(ByVal Text As String)
        ' TryCast yields Nothing instead of throwing when Page is some other page type, which is
        ' what the check below relies on.
        Dim p As Pages.Page_Remote = TryCast((Page), Pages.Page_Remote)
        If p Is Nothing = False Then
            DirectCast(Page, Pages.Page_Remote).AddJQueryStart(Text)
        End If

    End Sub


    ''' <summary>
    ''' When never set, this returns 1031. Render compares it with each LCID from the KeyMapper, so
    ''' by default the entry whose LCID equals 1031 gets the selected classes.
    ''' </summary>
    Public Property CurrentKeySelected As Integer
        Get
            If ViewState("__TBTN_MSGINFO") Is Nothing Then Return 1031
            Return ViewState("__TBTN_MSGINFO")
        End Get
        Set(value As Integer)
            ViewState("__TBTN_MSGINFO") = value
        End Set
    End Property
    ''' <summary>
    ''' Each option property below follows the same pattern: it reads its own ViewState key and
    ''' returns a fixed default while that key is absent. Full screen, cursor menu key, cursor key,
    ''' keyboard selector, special keys and lock special keys default to True. Close session, close
    ''' window and touch screen default to False.
    ''' </summary>
    Public Property ShowFullScreen As Boolean
        Get

            If ViewState("__FULLSCREEN") Is Nothing Then Return True
            Return ViewState("__FULLSCREEN")
        End Get
        Set(value As Boolean)
            ViewState("__FULLSCREEN") = value
        End Set
    End Property
    Public Property ShowCursorMenuKey As Boolean
        Get
            If ViewState("SHOWCURSORMENUKEY") Is Nothing Then Return True
            Return ViewState("SHOWCURSORMENUKEY")
        End Get
        Set(value As Boolean)
            ViewState("SHOWCURSORMENUKEY") = value
        End Set
    End Property
    Public Property ShowCursorKey As Boolean
        Get
            If ViewState("SHOWCURSORKEY") Is Nothing Then Return True
            Return ViewState("SHOWCURSORKEY")
        End Get
        Set(value As Boolean)
            ViewState("SHOWCURSORKEY") = value
        End Set
    End Property
    Public Property ShowKeyBoardSelector As Boolean
        Get
            If ViewState("SHOWKEYBOARDSELECTOR") Is Nothing Then Return True
            Return ViewState("SHOWKEYBOARDSELECTOR")
        End Get
        Set(value As Boolean)
            ViewState("SHOWKEYBOARDSELECTOR") = value
        End Set
    End Property
    Public Property ShowSpezialKeys As Boolean
        Get
            If ViewState("SHOWSPEZIALKEYS") Is Nothing Then Return True
            Return ViewState("SHOWSPEZIALKEYS")
        End Get
        Set(value As Boolean)
            ViewState("SHOWSPEZIALKEYS") = value
        End Set
    End Property
    Public Property ShowLockSpezialKeys As Boolean
        Get
            If ViewState("SHOWLOCKSPEZIALKEYS") Is Nothing Then Return True
            Return ViewState("SHOWLOCKSPEZIALKEYS")
        End Get
        Set(value As Boolean)
            ViewState("SHOWLOCKSPEZIALKEYS") = value
        End Set
    End Property
    ''' <summary>
    ''' Render writes the close block when either this or ShowCloseWindow is True, and
    ''' ShowCloseWindow decides which of its two text branches is written. In GenerateScript only
    ''' this flag queues a startup snippet.
    ''' </summary>
    Public Property ShowCloseSession As Boolean
        Get
            If ViewState("SHOWCLOSESESSION") Is Nothing Then Return False
            Return ViewState("SHOWCLOSESESSION")
        End Get
        Set(value As Boolean)
            ViewState("SHOWCLOSESESSION") = value
        End Set
    End Property
    Public Property ShowCloseWindow As Boolean
        Get
            If ViewState("SHOWCLOSEWINDOW") Is Nothing Then Return False
            Return ViewState("SHOWCLOSEWINDOW")
        End Get
        Set(value As Boolean)
            ViewState("SHOWCLOSEWINDOW") = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to an empty string. When empty, Render gives the RDPScreen container an inline
    ''' display:none, and GenerateScript leaves out the line that depends on it.
    ''' </summary>
    Public Property RDPScreenID As String
        Get
            If ViewState("RDPSCREENID") Is Nothing Then Return ""
            Return ViewState("RDPSCREENID")
        End Get
        Set(value As String)
            ViewState("RDPSCREENID") = value
        End Set
    End Property
    ''' <summary>
    ''' Touch mode changes both outputs. Render then drops the keyboard selector and lock-keys
    ''' entries and shows the cursor menu entry. GenerateScript swaps several lines and skips most
    ''' AddJQueryStart calls, including the full-screen toggle.
    ''' </summary>
    Public Property IsTouchScreen As Boolean
        Get
            If ViewState("TOUCHSCREEN") Is Nothing Then Return False
            Return ViewState("TOUCHSCREEN")
        End Get
        Set(value As Boolean)
            ViewState("TOUCHSCREEN") = value
        End Set
    End Property
    ''' <summary>
    ''' Written HTML-encoded into the last info cell after the version label; defaults to "Desktop".
    ''' </summary>
    Public Property BrowserType As String
        Get
            If ViewState("BROWSERTYPE") Is Nothing Then Return "Desktop"
            Return ViewState("BROWSERTYPE")
        End Get
        Set(value As String)
            ViewState("BROWSERTYPE") = value
        End Set
    End Property
    ''' <summary>
    ''' Written HTML-encoded into the first info cell, after the width label.
    ''' </summary>
    Public Property NameLabel As String
        Get
            If ViewState("NAMELABEL") Is Nothing Then Return ""
            Return ViewState("NAMELABEL")
        End Get
        Set(value As String)
            ViewState("NAMELABEL") = value
        End Set
    End Property

    ''' <summary>
    ''' Calling the base method is what raises the PreRender event. Removing that call would stop
    ''' the handler below from registering the script.
    ''' </summary>
    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)

    End Sub

    ''' <summary>
    ''' Writes all markup by hand and never calls the base Render, so child controls and the Panel's
    ''' own attributes are not output. The order is: header with server name and description,
    ''' close-session button, burger menu, one flag-gated entry per feature, info cells, the closing
    ''' tags, then the RDPScreen container. A disabled feature still gets a single placeholder div,
    ''' so its slot exists either way.
    ''' </summary>
    Protected Overrides Sub Render(writer As HtmlTextWriter)

        ' Without a service there is no markup at all, not even the RDPScreen container.
        If ServiceObj Is Nothing Then Exit Sub
        Dim FullPath As String = ""
        ' Joins every URL segment except the last, giving the directory of the current page.
        ' Example: /app/remote/Page.aspx has segments "/", "app/", "remote/", "Page.aspx"; the
        ' loop runs 0 to 2 and yields "/app/remote/". A bare "/" has one segment, so the loop runs
        ' 0 to -1 and FullPath stays empty.
        For SegmentNr As Integer = 0 To (Page.Request.Url.Segments.Length - 2)
            FullPath = FullPath & Page.Request.Url.Segments(SegmentNr)
        Next


        ' Opens the outer menu wrapper; it is closed in the run of end tags after the info cells.
        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "mainMenu RDPMenu")
        writer.Write(HtmlTextWriter.TagRightChar)

        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "MenuHeader")
        writer.Write(HtmlTextWriter.TagRightChar)


        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "Servername")
        writer.Write(HtmlTextWriter.TagRightChar)
        ' The name is shown only when present and is HTML-encoded, because it comes from the
        ' service data.
        If String.IsNullOrEmpty(ServiceObj.ServerName) = False Then

            writer.WriteBeginTag("div")
            writer.WriteAttribute("class", "hServerName")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.Write(HttpUtility.HtmlEncode(ServiceObj.ServerName))
            writer.WriteEndTag("div")

        End If
        ' An empty description leaves out its div entirely rather than writing an empty one.
        If String.IsNullOrEmpty(ServiceObj.ServerDesc) = False Then

            writer.WriteBeginTag("div")
            writer.WriteAttribute("class", "hServerDesc")
            writer.WriteAttribute("class", "")

            ' Longer descriptions are cut to 40 characters plus "..." and the full text goes into
            ' the title tooltip. Example: a 50-character description shows 43 characters and the
            ' tooltip holds all 50. At exactly 40 characters the text is written unchanged with no
            ' title.
            If ServiceObj.ServerDesc.Length > 40 Then
                ' WriteAttribute with two arguments does not encode, so the value is HTML-encoded
                ' here.
                writer.WriteAttribute("title", HttpUtility.HtmlEncode(ServiceObj.ServerDesc))
                writer.Write(HtmlTextWriter.TagRightChar)
                ' The text is cut before it is encoded, so the cut can never split an entity such
                ' as &amp;.
                writer.Write(HttpUtility.HtmlEncode(ServiceObj.ServerDesc.Substring(0, 40) + "..."))
            Else
                writer.Write(HtmlTextWriter.TagRightChar)
                writer.Write(HttpUtility.HtmlEncode(ServiceObj.ServerDesc))
            End If

            writer.WriteEndTag("div")

        End If


        ' Written for every request, whatever the close flags say.
        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "CloseSessionButton")
        writer.Write(HtmlTextWriter.TagRightChar)
        writer.WriteEndTag("div")

        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "Burger")
        writer.Write(HtmlTextWriter.TagRightChar)
        writer.WriteBeginTag("div")


        writer.WriteAttribute("class", "BurgerMenu")
        If ShowCloseSession Or ShowCloseWindow Then
            writer.WriteAttribute("class", "")
            ' Only on touch screens, a style attribute is built around FullPath, the page
            ' directory computed above.
            If IsTouchScreen Then
                writer.WriteAttribute("style", "" & FullPath & "")
            End If
            writer.WriteAttribute("", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")

            writer.WriteBeginTag("div")
            writer.WriteAttribute("class", "")
            writer.WriteAttribute("style", "")
            writer.Write(HtmlTextWriter.TagRightChar)

            writer.WriteBeginTag("a")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)

            writer.WriteBeginTag("p")
            writer.Write(HtmlTextWriter.TagRightChar)
            If ShowCloseWindow Then
                writer.Write(SR.GetStringHtml(""))
                writer.WriteEndTag("p")
                writer.Write(SR.GetStringHtml(""))
            Else
                writer.Write(SR.GetStringHtml(""))
                writer.WriteEndTag("p")
                writer.Write(SR.GetStringHtml(""))
            End If

            writer.WriteEndTag("a")
            writer.WriteEndTag("div")
        Else
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")
        End If


        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "MenuEntry")
        ' With special keys off, the entry becomes a single placeholder div and none of the key
        ' markup below is written.
        If ShowSpezialKeys = False Then
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")
        Else
            writer.WriteAttribute("class", "")
            If IsTouchScreen Then
                writer.WriteAttribute("style", "" & FullPath & "")
            End If
            writer.WriteAttribute("", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")

            writer.WriteBeginTag("div")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)

            writer.WriteBeginTag("")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.Write(SR.GetStringHtml(""))
            writer.WriteEndTag("")

            writer.WriteBeginTag("")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)

            writer.WriteBeginTag("div")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteBeginTag("p")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.Write(SR.GetStringHtml(""))
            writer.WriteEndTag("p")
            writer.WriteEndTag("div")

            writer.WriteBeginTag("div")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteBeginTag("p")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.Write(SR.GetStringHtml(""))
            writer.WriteEndTag("p")
            writer.WriteEndTag("div")

            writer.WriteBeginTag("div")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteBeginTag("p")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.Write(SR.GetStringHtml(""))
            writer.WriteEndTag("p")
            writer.WriteEndTag("div")

            writer.WriteBeginTag("div")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteBeginTag("p")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.Write(SR.GetStringHtml(""))
            writer.WriteEndTag("p")
            writer.WriteEndTag("div")

            writer.WriteEndTag("")
            writer.WriteEndTag("div")

            writer.WriteBeginTag("div")
            writer.WriteAttribute("class", "")
            writer.WriteAttribute("style", "")
            writer.Write(HtmlTextWriter.TagRightChar)

            writer.WriteBeginTag("a")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)

            writer.WriteBeginTag("p")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.Write(SR.GetStringHtml("TBTN_ALTTAB"))
            writer.WriteEndTag("p")
            writer.Write(SR.GetStringHtml("TBTN_ALTTABNAME"))

            writer.WriteEndTag("a")
            writer.WriteEndTag("div")
        End If


        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "MenuGroup")
        ' Touch mode forces the placeholder even when ShowKeyBoardSelector is True, so the
        ' selector list exists only for desktop rendering.
        If ShowKeyBoardSelector = False OrElse IsTouchScreen Then
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")
        Else
            writer.WriteAttribute("class", "")
            If IsTouchScreen Then
                writer.WriteAttribute("style", "" & FullPath & "")
            End If
            writer.WriteAttribute("", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")

            writer.WriteBeginTag("div")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)

            writer.WriteBeginTag("")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.Write(SR.GetStringHtml(""))
            writer.WriteEndTag("")

            writer.WriteBeginTag("")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            Dim VisibleText As String = ""

            ' Each LCID from the KeyMapper becomes one selectable entry, in the order KeyLcids
            ' returns them.
            For Each CurrentLCID As Integer In _KeyMapper.KeyLcids
                ' CultureInfo.GetCultureInfo throws CultureNotFoundException for an LCID it does
                ' not know, so an unsupported LCID from the XML file ends Render with that
                ' exception.
                Dim ci As CultureInfo = CultureInfo.GetCultureInfo(CurrentLCID)
                If ci Is Nothing = False Then
                    VisibleText = ""
                    Dim De As CultureInfo = CultureInfo.GetCultureInfo(CurrentLCID)
                    ' A specific culture shows its parent's name and a neutral culture shows its
                    ' own. With an English UI, for example, en-US and en-GB both show "English"
                    ' and differ only in data-nameindex.
                    If De.IsNeutralCulture = False Then
                        VisibleText = De.Parent.DisplayName
                    Else
                        VisibleText = De.DisplayName
                    End If
                    De = Nothing
                End If

                ' An entry whose display name comes out empty is skipped, so it gets no div at
                ' all.
                If String.IsNullOrEmpty(VisibleText) Then Continue For


                writer.WriteBeginTag("div")
                ' Only the entry matching CurrentKeySelected gets a class; every other entry's div
                ' has no class attribute.
                If CurrentLCID = CurrentKeySelected Then
                    writer.WriteAttribute("class", "SubMenuEntrySelectHead CultureSelected")
                End If
                writer.Write(HtmlTextWriter.TagRightChar)
                writer.WriteBeginTag("p")
                writer.WriteAttribute("class", "currnetSelect")
                ' The LCID is written in decimal form so the client side can tell entries apart
                ' even when their visible names are the same.
                writer.WriteAttribute("data-nameindex", "" & CStr(CurrentLCID) & "")
                writer.Write(HtmlTextWriter.TagRightChar)
                ' The culture name is encoded with the page's server utility before it is written.
                writer.Write(Me.Page.Server.HtmlEncode(VisibleText))
                writer.WriteEndTag("p")

                writer.WriteEndTag("div")
            Next

            writer.WriteEndTag("")
            writer.WriteEndTag("div")

            writer.WriteBeginTag("div")
            writer.WriteAttribute("class", "")
            writer.WriteAttribute("style", "")
            writer.Write(HtmlTextWriter.TagRightChar)

            writer.WriteBeginTag("a")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)

            writer.WriteBeginTag("p")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.Write(SR.GetStringHtml(""))
            writer.WriteEndTag("p")
            writer.Write(SR.GetStringHtml(""))

            writer.WriteEndTag("a")
            writer.WriteEndTag("div")
        End If


        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "MenuEntry")
        ' Like the keyboard selector, this entry is replaced by a placeholder on touch screens.
        If ShowLockSpezialKeys = False OrElse IsTouchScreen Then
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")
        Else
            writer.WriteAttribute("class", "")
            writer.WriteAttribute("", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")

            writer.WriteBeginTag("div")
            writer.WriteAttribute("class", "")
            writer.WriteAttribute("style", "")
            writer.Write(HtmlTextWriter.TagRightChar)

            writer.WriteBeginTag("a")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)

            writer.WriteBeginTag("p")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.Write(SR.GetStringHtml("TBTN_ESC"))
            writer.WriteEndTag("p")
            writer.Write(SR.GetStringHtml("TBTN_ESCNAME"))

            writer.WriteBeginTag("p")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.Write(SR.GetStringHtml(""))
            writer.WriteEndTag("p")

            writer.WriteEndTag("a")
            writer.WriteEndTag("div")
        End If

        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "MenuEntry")
        ' Unlike its neighbours, this entry does not depend on touch mode.
        If ShowCursorKey = False Then
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")
        Else
            writer.WriteAttribute("class", "")
            writer.WriteAttribute("", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")

            writer.WriteBeginTag("div")
            writer.WriteAttribute("class", "")
            writer.WriteAttribute("style", "")
            writer.Write(HtmlTextWriter.TagRightChar)

            writer.WriteBeginTag("a")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)

            writer.WriteBeginTag("p")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.Write(SR.GetStringHtml("TBTN_MSGEXIT"))
            writer.WriteEndTag("p")
            writer.Write(SR.GetStringHtml("TBTN_MSGEXITNAME"))

            writer.WriteBeginTag("p")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.Write(SR.GetStringHtml(""))
            writer.WriteEndTag("p")

            writer.WriteEndTag("a")
            writer.WriteEndTag("div")
        End If

        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "MenuEntry")
        ' The reverse of the entries above: this entry appears only on touch screens with
        ' ShowCursorMenuKey set, and even then it is one div with no link block.
        If ShowCursorMenuKey = False OrElse IsTouchScreen = False Then
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")
        Else
            writer.WriteAttribute("class", "")
            writer.WriteAttribute("", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")
        End If


        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "MenuEntry")
        ' Rendered on touch and desktop alike; GenerateScript queues the automatic full-screen
        ' toggle only on desktop.
        If ShowFullScreen = False Then
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")
        Else
            writer.WriteAttribute("class", "")
            writer.WriteAttribute("", "")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")

            writer.WriteBeginTag("div")
            writer.WriteAttribute("class", "")
            writer.WriteAttribute("style", "")
            writer.Write(HtmlTextWriter.TagRightChar)

            writer.WriteBeginTag("a")
            writer.WriteAttribute("class", "")
            writer.Write(HtmlTextWriter.TagRightChar)

            writer.WriteBeginTag("p")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.Write(SR.GetStringHtml(""))
            writer.WriteEndTag("p")
            writer.Write(SR.GetStringHtml(""))

            writer.WriteEndTag("a")
            writer.WriteEndTag("div")
        End If

        ' Info area: the width label with NameLabel, the height label with an empty paragraph,
        ' then the version label with BrowserType.
        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "MenuInfo")
        writer.WriteAttribute("class", "CellAutoAdjust")
        writer.Write(HtmlTextWriter.TagRightChar)

        writer.WriteBeginTag("p")
        writer.WriteAttribute("class", "hLable")
        writer.Write(HtmlTextWriter.TagRightChar)
        writer.Write(SR.GetString("LBL_WITDH"))
        writer.WriteEndTag("p")

        ' Set by the caller, so it is HTML-encoded before output.
        writer.Write(HttpUtility.HtmlEncode(NameLabel))
        writer.WriteEndTag("div")

        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "CellAutoAdjust")
        writer.Write(HtmlTextWriter.TagRightChar)

        writer.WriteBeginTag("p")
        writer.WriteAttribute("class", "hLable")
        writer.Write(HtmlTextWriter.TagRightChar)
        writer.Write(SR.GetString("LBL_HEIGHT"))
        writer.WriteEndTag("p")

        writer.WriteBeginTag("p")
        writer.WriteAttribute("class", "")
        writer.Write(HtmlTextWriter.TagRightChar)
        writer.WriteEndTag("p")

        writer.WriteEndTag("div")

        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "MenuInfo MenuData")
        writer.WriteAttribute("class", "CellAutoAdjust")
        writer.WriteAttribute("style", "")
        writer.Write(HtmlTextWriter.TagRightChar)

        writer.WriteBeginTag("p")
        writer.WriteAttribute("class", "hLable")
        writer.Write(HtmlTextWriter.TagRightChar)
        writer.Write(SR.GetString("SCML_VER"))
        writer.WriteEndTag("p")

        writer.Write(System.Web.HttpUtility.HtmlEncode(BrowserType))
        writer.WriteEndTag("div")

        ' These end tags close the wrappers opened from the outer menu down to the info area.
        ' Adding or removing a wrapper above requires changing this run to match, or the RDPScreen
        ' container ends up nested wrongly.
        writer.WriteEndTag("div")
        writer.WriteEndTag("div")
        writer.WriteEndTag("div")
        writer.WriteEndTag("div")
        writer.WriteEndTag("div")

        ' The screen container always follows the menu, even when hidden. The RDPScreenID check
        ' here and the one in GenerateScript must stay the same so markup and script agree.
        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "RDPScreen")

        If String.IsNullOrEmpty(RDPScreenID) Then
            writer.WriteAttribute("style", "display:none;")

        End If
        writer.Write(HtmlTextWriter.TagRightChar)

        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "")
        writer.Write(HtmlTextWriter.TagRightChar)
        writer.WriteEndTag("div")

        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "")
        writer.Write(HtmlTextWriter.TagRightChar)
        writer.WriteEndTag("div")

        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "")
        ' This child fills its container through an inline style, independent of any stylesheet.
        writer.WriteAttribute("style", "width:100%; height:100%; display:inline-block;")
        writer.Write(HtmlTextWriter.TagRightChar)
        writer.WriteEndTag("div")

        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "")
        writer.Write(HtmlTextWriter.TagRightChar)
        ' Gives the div a non-breaking space as content.
        writer.Write("&nbsp")
        writer.WriteEndTag("div")

        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "")
        writer.Write(HtmlTextWriter.TagRightChar)
        writer.WriteEndTag("div")

        writer.WriteBeginTag("div")
        writer.WriteAttribute("class", "")
        writer.Write(HtmlTextWriter.TagRightChar)
        writer.WriteEndTag("div")

        writer.WriteEndTag("div")

    End Sub

    ''' <summary>
    ''' Builds the client script line by line, using the same flags as Render so the script matches
    ''' the markup that was written. It also has side effects: its AddJQueryStart calls queue
    ''' snippets on the page, so calling it more than once per request would queue them more than
    ''' once. The PreRender handler is its only caller here.
    ''' </summary>
    Friend Function GenerateScript() As String
        Dim SB As New StringBuilder
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        ' Desktop rendering gets an extra line at this point and again a few lines below.
        If IsTouchScreen = False Then
            SB.AppendLine("")
        End If
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        If IsTouchScreen = False Then
            SB.AppendLine("")
        End If
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        ' Included only when a screen ID is set, matching the visible RDPScreen container in
        ' Render.
        If String.IsNullOrEmpty(RDPScreenID) = False Then
            SB.AppendLine("")
        End If
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        ' Touch screens and desktops get different line sets here, five lines against two.
        If IsTouchScreen Then
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
        Else
            SB.AppendLine("")
            SB.AppendLine("")
        End If
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")

        If ShowSpezialKeys Then
            SB.AppendLine("")
        End If

        If ShowKeyBoardSelector Then
            SB.AppendLine("")
        End If

        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")
        SB.AppendLine("")

        ' Only ShowCloseSession queues a startup snippet, and only on desktop; ShowCloseWindow
        ' changes no script.
        If ShowCloseSession Then
            If IsTouchScreen = False Then
                AddJQueryStart("")
            End If
        End If

        ' The special-keys script is built whenever the flag is set, even on touch screens, while
        ' its startup snippet is queued only on desktop.
        If ShowSpezialKeys Then
            If IsTouchScreen = False Then
                AddJQueryStart("")
            End If
            SB.AppendLine("")
            ' This extra line is emitted only when the keyboard selector is also enabled.
            If ShowKeyBoardSelector Then
                SB.AppendLine("")
            End If
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            ' The name is HTML-encoded first because jQuery's append parses it as markup, then
            ' JavaScript-encoded because it sits inside a quoted script string. For example,
            ' <b> becomes &lt;b&gt;, which the JavaScript step leaves unchanged. In the
            ' reverse order the browser would turn the JavaScript escapes back into raw < and
            ' >, and append would parse them as tags.
            If String.IsNullOrEmpty(RemoteViewerName) = False Then
                SB.AppendLine(vbTab & "$("".hServerName"").append(""<a>&nbsp&nbsp&nbsp(" & HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlEncode(RemoteViewerName)) & ")</a>"");")
            End If
            SB.AppendLine("")
        End If

        ' Mirrors the special-keys block: the script part depends on the flag alone, and the
        ' startup snippet only on desktop. This block is built on touch screens too, even though
        ' Render leaves out the selector markup there.
        If ShowKeyBoardSelector Then
            If IsTouchScreen = False Then
                AddJQueryStart("")
            End If
            SB.AppendLine("")
            ' This extra line is emitted only when special keys are also enabled.
            If ShowSpezialKeys Then
                SB.AppendLine("")
            End If
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            If String.IsNullOrEmpty(RemoteViewerName) = False Then
                ' Same double encoding and the same jQuery append as in the special-keys block.
                SB.AppendLine(vbTab & "$("".hServerName"").append(""<a>&nbsp&nbsp&nbsp(" & HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlEncode(RemoteViewerName)) & ")</a>"");")
            End If
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
        End If

        SB.AppendLine("")

        ' The lock-keys script is built whenever the flag is set, while Render shows the entry
        ' only on desktop.
        If ShowLockSpezialKeys Then
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            ' Resource text placed inside script strings comes from GetStringJavaScript rather
            ' than the HTML variant used in Render.
            SB.AppendLine("" & SR.GetStringJavaScript("") & "")
            SB.AppendLine("")
            SB.AppendLine("" & SR.GetStringJavaScript("") & "")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            If IsTouchScreen = False Then
                AddJQueryStart("")
            End If
        End If

        SB.AppendLine("")
        SB.AppendLine("")

        ' Like the cursor-key markup, this block is built in both touch and desktop mode; only its
        ' startup snippet depends on the mode.
        If ShowCursorKey Then
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("" & SR.GetStringJavaScript("") & "")
            SB.AppendLine("")
            SB.AppendLine("" & SR.GetStringJavaScript("") & "")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            If IsTouchScreen = False Then
                AddJQueryStart("")
            End If
        End If

        SB.AppendLine("")
        SB.AppendLine("")

        ' Uses the same condition that Render uses to write the cursor-menu entry.
        If ShowCursorMenuKey AndAlso IsTouchScreen Then
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
        End If

        SB.AppendLine("")

        ' The full-screen toggle is queued to run at page start only on desktop; touch screens
        ' show the entry without switching automatically.
        If ShowFullScreen AndAlso IsTouchScreen = False Then
            AddJQueryStart("toggleFullScreen(true);")
        End If


        If Me.ServiceObj Is Nothing = False Then
            ' Elapsed time is measured with the local clock Date.Now. Example: a ServiceTime of
            ' 10:00:00 read at 10:05:30 gives 00:05:30. A ServiceTime later than now gives a
            ' negative TimeSpan.
            Dim ServiceTime As TimeSpan = Date.Now - ServiceObj.ServiceTime
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            ' This is the last AddJQueryStart call in the method, so this snippet is queued after
            ' every other snippet added above.
            AddJQueryStart("});")
        End If

        Return SB.ToString

    End Function
    ''' <summary>
    ''' Runs on every request, building the KeyMapper from TouchGUI/TouchBarTexts.xml under the
    ''' application's physical root before any rendering happens.
    ''' </summary>
    Private Sub RDPDropdownMenu_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' GetFullPath normalises the physical root before the relative file path is appended.
        Dim tbpath As String = Path.GetFullPath(Me.Page.Request.PhysicalApplicationPath)
        tbpath = Path.Combine(tbpath, "TouchGUI/TouchBarTexts.xml")
        _KeyMapper = New KeyMapper(tbpath, True)
    End Sub
    ''' <summary>
    ''' Despite its name, this handles the control's own PreRender event. The include check is per
    ''' control type, so with two menus on one page only the first runs GenerateScript; the second
    ''' queues no startup snippets and adds no script.
    ''' </summary>
    Private Sub Page_PreRenderComplete(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        Dim CS As ClientScriptManager = Page.ClientScript
        If CS.IsClientScriptIncludeRegistered(Me.GetType(), "ShowRDPDropDownMenu.js") Then
            Return
        End If

        ' The generated text is passed through GlobalFunc.ToBase64JavaScript, and the result is
        ' registered as the include URL under the fixed key that the check above tests.
        CS.RegisterClientScriptInclude(Me.GetType(), "ShowRDPDropDownMenu.js", GlobalFunc.ToBase64JavaScript(Me.GenerateScript))

    End Sub
End Class
