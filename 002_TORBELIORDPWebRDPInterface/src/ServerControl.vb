Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Threading
Imports System.IO
Imports System.Globalization
Imports TORBELIO.RDPWeb.RessourceData
Imports TORBELIO.RDPWeb.RDPInterface.GlobalFunc

Imports A = IXRORIOComUtils.Common

#Region "ServerControl"

<DefaultProperty("Text"), ToolboxData("<{0}:ServerControl runat=server></{0}:ServerControl>")> _
Public Class ServerControl
	Inherits System.Web.UI.WebControls.Panel
	Implements System.Web.UI.IPostBackEventHandler

	''' <summary>
	''' CSS class names and the flag image template default to shared constants; markup can override
	''' each one, and RenderContents writes them out as given.
	''' </summary>
	Public Property ArrowsCssClass As String = A.HtmlCssArrows
	Public Property ArrowsPrevCssClass As String = A.HtmlCssArrowPrev
	Public Property ArrowsNextCssClass As String = A.HtmlCssArrowNext
	Public Property ClientDownloadCssClass As String = A.HtmlCssClientDownload
	Public Property NavigatorCssClass As String = A.HtmlCssNavigator
	Public Property NavigatorActiveCssClass As String = A.HtmlCssNavigatorActive
	Public Property LanguageCssClass As String = A.HtmlCssLanguage
	Public Property LanguageSubmenuCssClass As String = A.HtmlCssLanguageSubmenu
	Public Property LanguageTopCssClass As String = A.HtmlCssLanguageTop
	Public Property LanguageImageTemplate As String = A.HtmlTemplateLanguageImgSrc


	''' <summary>
	''' Visibility flags read only by RenderContents; some links also require IsLogon, so setting a
	''' Show flag alone does not make them appear.
	''' </summary>
	Public Property ShowArrows As Boolean = False
	Public Property ShowClientDownload As Boolean = False

	Public Property ShowServer As Boolean = True
	Public Property ShowAccount As Boolean = True
	Public Property ShowHelp As Boolean = True
	Public Property ShowSupport As Boolean = True
	Public Property IsLogon As Boolean = False

	Public Property UserName As String = ""
	Public Property ClientDownloadUrl As String = ""

	''' <summary>
	''' Two language anchors whose index matches LanguageNo in the render loop: index 0 goes with
	''' culture 1031 and index 1 with culture 1033.
	''' </summary>
	Protected LangItem() As System.Web.UI.HtmlControls.HtmlAnchor = New System.Web.UI.HtmlControls.HtmlAnchor() {New System.Web.UI.HtmlControls.HtmlAnchor(), _
					New System.Web.UI.HtmlControls.HtmlAnchor()}


	''' <summary>
	''' The anchors are added to Controls here, before postback processing, so their ServerClick
	''' events can be raised. Their IDs must equal the Case values in LanguageClick, or the click
	''' falls into Case Else and is ignored.
	''' </summary>
	Public Sub New()
		AddHandler LangItem(0).ServerClick, AddressOf LanguageClick
		AddHandler LangItem(1).ServerClick, AddressOf LanguageClick
		LangItem(0).ID = A.HtmlCtrlIDLanguage1
		LangItem(1).ID = A.HtmlCtrlIDLanguage2

		Me.Controls.Add(LangItem(0))
		Me.Controls.Add(LangItem(1))
	End Sub

	''' <summary>
	''' Clicking the anchor for the language already in use exits early, so nothing is stored and
	''' the page is not notified. If the sender is not an HtmlAnchor, the Select is skipped and the
	''' current culture is simply applied again.
	''' </summary>
	Private Sub LanguageClick(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim _Culture = CultureInfo.CurrentCulture
		Dim _Ha = TryCast(sender, System.Web.UI.HtmlControls.HtmlAnchor)

		If _Ha IsNot Nothing Then
			Select Case _Ha.ID
				Case A.HtmlCtrlIDLanguage1
					If _Culture.LCID <> 1031 Then
						' Both the formatting culture and the UI culture are set on the thread
						' handling this request, so that the following CultureInfo.CurrentCulture
						' reads see the new value.
						Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo(1031)
						Thread.CurrentThread.CurrentUICulture = CultureInfo.GetCultureInfo(1031)
					Else
						Exit Sub
					End If
				Case A.HtmlCtrlIDLanguage2
					If _Culture.LCID <> 1033 Then
						Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo(1033)
						Thread.CurrentThread.CurrentUICulture = CultureInfo.GetCultureInfo(1033)
					Else
						Exit Sub
					End If
				Case Else
					Exit Sub
			End Select
		End If

		' The resource lookups in SR use this culture, so text rendered later in the request
		' appears in the newly chosen language.
		SR.Culture = CultureInfo.CurrentCulture
		' The session LCID is only stored when the page uses the VELDATECMasterPage master.
		If TypeOf (Me.Page.Master) Is Pages.VELDATECMasterPage Then
			WebGlobalASA.GetSessionObj().LCID = SR.Culture.LCID
		End If
		_Culture = Nothing

		' The page is told the new LCID only if it implements IPageNotify; other pages just pick
		' up the culture when rendering.
		If TypeOf (Me.Page) Is Pages.IPageNotify Then
			CType(Me.Page, Pages.IPageNotify).LanguageChanged(CultureInfo.CurrentCulture.LCID)
		End If
	End Sub

	''' <summary>
	''' The base RenderContents is not called, so child controls such as the language anchors appear
	''' only where this method renders them explicitly.
	''' </summary>
	Protected Overrides Sub RenderContents(ByVal writer As System.Web.UI.HtmlTextWriter)
		' The file name is lowercased, so the active-link checks below match only when the page
		' constants are lowercase too. A request path that yields no file name, such as a folder
		' URL, is treated as the index page.
		Dim _HtmlFilename = Path.GetFileName(Me.Page.Request.PhysicalPath).ToLower
		If String.IsNullOrEmpty(_HtmlFilename) Then
			_HtmlFilename = A.HtmlFilenameIndex
		End If

		If ShowArrows Then
			writer.WriteBeginTag(A.HtmlTagNameControlDiv)
			writer.WriteAttribute(A.HtmlAttrNameClass, ArrowsCssClass)
			writer.WriteLine(">")

			writer.WriteBeginTag(A.HtmlTagNameLiteral)
			writer.WriteAttribute(A.HtmlAttrNameClass, ArrowsPrevCssClass)
			writer.Write(">")

			writer.WriteBeginTag(A.HtmlTagNameControlAnchor)
			writer.WriteAttribute(A.HtmlAttrNameHRef, A.HtmlHrefPrevPage)
			writer.WriteAttribute(A.HtmlAttrNameTitle, SR.GetString(A.SrKeyB_PrevPage))
			writer.Write(">")
			writer.WriteEndTag(A.HtmlTagNameControlAnchor)

			writer.WriteEndTag(A.HtmlTagNameLiteral)

			writer.WriteBeginTag(A.HtmlTagNameLiteral)
			writer.WriteAttribute(A.HtmlAttrNameClass, ArrowsNextCssClass)
			writer.Write(">")

			writer.WriteBeginTag(A.HtmlTagNameControlAnchor)
			writer.WriteAttribute(A.HtmlAttrNameHRef, A.HtmlHrefNextPage)
			writer.WriteAttribute(A.HtmlAttrNameTitle, SR.GetString(A.SrKeyB_NextPage))
			writer.Write(">")
			writer.WriteEndTag(A.HtmlTagNameControlAnchor)

			writer.WriteEndTag(A.HtmlTagNameLiteral)

			writer.WriteEndTag(A.HtmlTagNameControlDiv)
		End If

		' Help, support and the logon/logoff link are written whether or not the user is logged
		' on. The server list and account links need IsLogon as well as their Show flag.
		writer.WriteBeginTag(A.HtmlTagNameControlDiv)
		writer.WriteAttribute(A.HtmlAttrNameClass, NavigatorCssClass)
		writer.WriteLine(">")

		If ShowServer Then
		If IsLogon Then
			writer.WriteBeginTag(A.HtmlTagNameLiteral)
			writer.Write(">")

			writer.WriteBeginTag(A.HtmlTagNameControlAnchor)
			writer.WriteAttribute(A.HtmlAttrNameHRef, A.HtmlIndexPage)
			writer.WriteAttribute(A.HtmlAttrNameTitle, SR.GetString(A.SrKeyB_ServerList))
			' Only the link whose target equals the current file name gets the active class. For
			' example, on the help page only the help link is marked.
			If _HtmlFilename = A.HtmlIndexPage Then
				writer.WriteAttribute(A.HtmlAttrNameClass, NavigatorActiveCssClass)
			End If
			writer.Write(">")

			writer.Write(SR.GetStringHtml(A.SrKeyH_HServerList))
			writer.WriteEndTag(A.HtmlTagNameControlAnchor)
			writer.WriteEndTag(A.HtmlTagNameLiteral)

		End If
		End If

		If ShowHelp Then
		writer.WriteBeginTag(A.HtmlTagNameLiteral)
		writer.Write(">")

		writer.WriteBeginTag(A.HtmlTagNameControlAnchor)
		writer.WriteAttribute(A.HtmlAttrNameHRef, A.HtmlPageHelp)
		writer.WriteAttribute(A.HtmlAttrNameTitle, SR.GetString(A.SrKeyB_NavigatorHelp))
		If _HtmlFilename = A.HtmlPageHelp Then
			writer.WriteAttribute(A.HtmlAttrNameClass, NavigatorActiveCssClass)
		End If
		writer.Write(">")

		writer.Write(SR.GetStringHtml(A.SrKeyH_Help))
		writer.WriteEndTag(A.HtmlTagNameControlAnchor)
		writer.WriteEndTag(A.HtmlTagNameLiteral)
		End If

		If ShowSupport Then
		writer.WriteBeginTag(A.HtmlTagNameLiteral)
		writer.Write(">")

		writer.WriteBeginTag(A.HtmlTagNameControlAnchor)
		writer.WriteAttribute(A.HtmlAttrNameHRef, A.HtmlPageSuperUser)
		writer.WriteAttribute(A.HtmlAttrNameTitle, SR.GetString(A.SrKeyB_NavigatorSupport))
		If _HtmlFilename = A.HtmlPageSuperUser Then
			writer.WriteAttribute(A.HtmlAttrNameClass, NavigatorActiveCssClass)
		End If
		writer.Write(">")

		writer.Write(SR.GetStringHtml(A.SrKeyH_Support))
		writer.WriteEndTag(A.HtmlTagNameControlAnchor)


		writer.WriteEndTag(A.HtmlTagNameLiteral)
		End If

		If ShowAccount Then
			If IsLogon Then
				writer.WriteBeginTag(A.HtmlTagNameLiteral)
				writer.Write(">")

				writer.WriteBeginTag(A.HtmlTagNameControlAnchor)
				writer.WriteAttribute(A.HtmlAttrNameHRef, A.HtmlPageAccount)
				writer.WriteAttribute(A.HtmlAttrNameTitle, SR.GetString(A.SrKeyB_NavigatorAccount))
				If _HtmlFilename = A.HtmlPageAccount Then
					writer.WriteAttribute(A.HtmlAttrNameClass, NavigatorActiveCssClass)
				End If
				writer.Write(">")

				' Without a UserName the account link shows the generic caption; otherwise the
				' name is passed into a formatted resource string.
				If String.IsNullOrEmpty(UserName) Then
					writer.Write(SR.GetStringHtml(A.SrKeyH_MyAccount))
				Else
					writer.Write(SR.GetStringHtml(A.SrKeyLH_MyAccountUser, UserName))
				End If


				writer.WriteEndTag(A.HtmlTagNameControlAnchor)

				writer.WriteEndTag(A.HtmlTagNameLiteral)
			End If
		End If

		writer.WriteBeginTag(A.HtmlTagNameLiteral)
		writer.Write(">")

		writer.WriteBeginTag(A.HtmlTagNameControlAnchor)

		' Exactly one of logon or logoff is written, chosen by IsLogon, and this link ignores all
		' Show flags.
		If Not IsLogon Then
			writer.WriteAttribute(A.HtmlAttrNameHRef, A.HtmlLoginMobilePage)
			writer.WriteAttribute(A.HtmlAttrNameTitle, SR.GetString(A.SrKeyB_NavigatorLogon))
			If _HtmlFilename = A.HtmlLoginMobilePage Then
				writer.WriteAttribute(A.HtmlAttrNameClass, NavigatorActiveCssClass)
			End If
			writer.Write(">")

			writer.Write(SR.GetStringHtml(A.SrKeyH_Logon))
		Else
			writer.WriteAttribute(A.HtmlAttrNameHRef, A.HtmlPageLogOff)
			writer.WriteAttribute(A.HtmlAttrNameTitle, SR.GetString(A.SrKeyB_NavigatorLogoff))
			If _HtmlFilename = A.HtmlPageLogOff Then
				writer.WriteAttribute(A.HtmlAttrNameClass, NavigatorActiveCssClass)
			End If

			writer.Write(">")
			writer.Write(SR.GetStringHtml(A.SrKeyH_Logoff))
		End If
		writer.WriteEndTag(A.HtmlTagNameControlAnchor)

		writer.WriteEndTag(A.HtmlTagNameLiteral)


		' The download link needs three things at once: ShowClientDownload, a logged-on user and a
		' non-empty ClientDownloadUrl. The Load handler may already have cleared the flag for
		' mobile browsers.
		If ShowClientDownload AndAlso IsLogon AndAlso Not String.IsNullOrEmpty(ClientDownloadUrl) Then
			writer.WriteBeginTag(A.HtmlTagNameLiteral)
			writer.Write(">")
			writer.WriteBeginTag(A.HtmlTagNameControlAnchor)

			writer.WriteAttribute(A.HtmlAttrNameHRef, ClientDownloadUrl)
			writer.WriteAttribute(A.HtmlAttrNameTitle, SR.GetString(A.SrKeyB_DownloadClient))
			writer.WriteAttribute(A.HtmlAttrNameClass, ClientDownloadCssClass)
			writer.Write(">")
			writer.Write(SR.GetStringHtml(A.SrKeyH_ClientDownloadLink))
			writer.WriteEndTag(A.HtmlTagNameControlAnchor)

			writer.WriteEndTag(A.HtmlTagNameLiteral)
		End If

		writer.WriteEndTag(A.HtmlTagNameControlDiv)

		'Language			
		writer.WriteBeginTag(A.HtmlTagNameControlDiv)
		writer.WriteAttribute(A.HtmlAttrNameClass, LanguageCssClass)
		writer.WriteLine(">")

		writer.WriteBeginTag(A.HtmlTagNameLiteral)
		writer.WriteAttribute(A.HtmlAttrNameClass, LanguageTopCssClass)
		writer.Write(">")

		writer.WriteBeginTag(A.HtmlTagNameControlImage)
		Dim _CurrentCultureText As String = ""
		Dim _CurrentCulture As CultureInfo = CultureInfo.CurrentCulture
		' The template is formatted with the two-letter ISO language code of the current culture.
		' For example, a template "flags/{0}.gif" under a culture whose code is "xx" gives
		' "flags/xx.gif".
		writer.WriteAttribute(A.HtmlAttrNameSrc, String.Format(LanguageImageTemplate, _CurrentCulture.TwoLetterISOLanguageName))

		_CurrentCultureText = _CurrentCulture.DisplayName
		' For a specific culture, the parent neutral culture's display name is used, which drops
		' the region part from the text shown.
		If Not _CurrentCulture.IsNeutralCulture Then
			_CurrentCultureText = _CurrentCulture.Parent.DisplayName
		End If
		_CurrentCulture = Nothing

		writer.WriteAttribute(A.HtmlAttrNameTitle, SR.GetString(A.SrKeyB_ClickChangeLanguage, _CurrentCultureText))

		writer.Write(">")
		writer.WriteLine(_CurrentCultureText)

		writer.WriteBeginTag(A.HtmlTagNameControlDiv)
		writer.WriteAttribute(A.HtmlAttrNameClass, LanguageSubmenuCssClass)
		writer.WriteLine(">")

		Dim LanguageNo As Integer = 0
		' The loop runs twice, for LanguageNo 0 and 1. Each entry whose LCID equals the current
		' LCID is skipped, so normally only the other language is offered. Under any third
		' culture, both are listed.
		Do Until LanguageNo > 1
			Dim _name As New LiteralControl
			Dim _img As New HtmlImage

			Dim _LcId As Integer = 0
			Select Case LanguageNo
				Case 0
					_LcId = 1031
					_img.Src = A.HtmlImageDe
					With CultureInfo.GetCultureInfo(1031)
						If .IsNeutralCulture Then
							_name.Text = .DisplayName
						Else
							_name.Text = .Parent.DisplayName
						End If
					End With
				Case 1
					_LcId = 1033
					_img.Src = A.HtmlImageUs
					With CultureInfo.GetCultureInfo(1033)
						If .IsNeutralCulture Then
							_name.Text = .DisplayName
						Else
							_name.Text = .Parent.DisplayName
						End If
					End With
			End Select

			' The check compares exact LCIDs, so a culture of the same language but another region
			' does not count as current.
			If _LcId <> CultureInfo.CurrentCulture.LCID Then
				writer.WriteBeginTag(A.HtmlTagNameLiteral)
				writer.WriteLine(">")

				' The image and the name are added as children of the anchor at render time, then
				' the anchor is rendered inline inside the submenu div.
				LangItem(LanguageNo).HRef = A.HtmlHrefAnchorEmpty
				LangItem(LanguageNo).Controls.Add(_img)
				LangItem(LanguageNo).Controls.Add(_name)
				LangItem(LanguageNo).RenderControl(writer)

				writer.WriteEndTag(A.HtmlTagNameLiteral)
			End If
			LanguageNo += 1
		Loop
		writer.WriteEndTag(A.HtmlTagNameControlDiv)


		writer.WriteEndTag(A.HtmlTagNameLiteral)
		writer.WriteEndTag(A.HtmlTagNameControlDiv)

	End Sub


	Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements System.Web.UI.IPostBackEventHandler.RaisePostBackEvent
	End Sub

	''' <summary>
	''' When Browserdata is Nothing, the mobile check is skipped and the download flag stays True.
	''' The flag only takes effect if RenderContents also finds a logged-on user and a download URL.
	''' </summary>
	Private Sub ServerControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		Dim _page = TryCast(Me.Page, Pages.IXRORIOPage)
		If _page IsNot Nothing Then
			' This runs on Load, after markup properties are applied, so on IXRORIOPage pages
			' it overrides any ShowClientDownload from markup. Mobile browsers get no download
			' link.
			ShowClientDownload = True
			With CType(Me.Page, Pages.IXRORIOPage)
				If .Browserdata IsNot Nothing Then
					If .Browserdata.IsMobile Then
						ShowClientDownload = False
					End If
				End If
			End With
		End If
	End Sub
End Class
#End Region
