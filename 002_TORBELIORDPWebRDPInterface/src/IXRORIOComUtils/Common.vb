Namespace Global.IXRORIOComUtils
    ''' <summary>
    ''' Tag, attribute, class, page and resource-key names of the navigation bar (ServerControl).
    ''' Page names are lower case: the bar compares them with the lowercased file name of the page.
    ''' </summary>
    Public NotInheritable Class Common
        Public Const HtmlTagNameControlDiv As String = "div"
        Public Const HtmlTagNameLiteral As String = "span"
        Public Const HtmlTagNameControlAnchor As String = "a"
        Public Const HtmlTagNameControlImage As String = "img"
        Public Const HtmlAttrNameClass As String = "class"
        Public Const HtmlAttrNameTitle As String = "title"
        Public Const HtmlAttrNameHRef As String = "href"
        Public Const HtmlAttrNameSrc As String = "src"

        Public Const HtmlCssArrows As String = "arrows"
        Public Const HtmlCssArrowPrev As String = "arrowprev"
        Public Const HtmlCssArrowNext As String = "arrownext"
        Public Const HtmlCssClientDownload As String = "clientdownload"
        Public Const HtmlCssNavigator As String = "navigator"
        Public Const HtmlCssNavigatorActive As String = "active"
        Public Const HtmlCssLanguage As String = "language"
        Public Const HtmlCssLanguageSubmenu As String = "languagesubmenu"
        Public Const HtmlCssLanguageTop As String = "languagetop"
        Public Const HtmlTemplateLanguageImgSrc As String = "Images/flag_{0}.png"
        Public Const HtmlImageDe As String = "Images/flag_de.png"
        Public Const HtmlImageUs As String = "Images/flag_en.png"

        Public Const HtmlCtrlIDLanguage1 As String = "Language1"
        Public Const HtmlCtrlIDLanguage2 As String = "Language2"
        Public Const HtmlHrefAnchorEmpty As String = "#"
        Public Const HtmlHrefPrevPage As String = "javascript:history.back();"
        Public Const HtmlHrefNextPage As String = "javascript:history.forward();"

        Public Const HtmlFilenameIndex As String = "default.aspx"
        Public Const HtmlIndexPage As String = "default.aspx"
        Public Const HtmlPageHelp As String = "page_help.aspx"
        Public Const HtmlPageSuperUser As String = "page_support.aspx"
        Public Const HtmlPageAccount As String = "page_account.aspx"
        Public Const HtmlLoginMobilePage As String = "login.aspx"
        Public Const HtmlPageLogOff As String = "logout.aspx"

        Public Const SrKeyB_PrevPage As String = "Page_Global_Navigator_Back"
        Public Const SrKeyB_NextPage As String = "Page_Global_Navigator_Forward"
        Public Const SrKeyB_ServerList As String = "Page_Global_Serverlist_Tip"
        Public Const SrKeyH_HServerList As String = "Page_Global_Serverlist"
        Public Const SrKeyB_NavigatorHelp As String = "Page_Global_Help_Tip"
        Public Const SrKeyH_Help As String = "Page_Global_Help"
        Public Const SrKeyB_NavigatorSupport As String = "Page_Global_Support_Tip"
        Public Const SrKeyH_Support As String = "Page_Global_Support"
        Public Const SrKeyB_NavigatorAccount As String = "Page_Global_Account_Tip"
        Public Const SrKeyH_MyAccount As String = "Page_Global_Account"
        Public Const SrKeyLH_MyAccountUser As String = "Page_Global_AccountUserName"
        Public Const SrKeyB_NavigatorLogon As String = "Page_Global_Login_Tip"
        Public Const SrKeyH_Logon As String = "Page_Global_Login"
        Public Const SrKeyB_NavigatorLogoff As String = "Page_Global_Logoff_Tip"
        Public Const SrKeyH_Logoff As String = "Page_Global_Logoff"
        Public Const SrKeyB_DownloadClient As String = "Page_Global_DownloadClient_tip"
        Public Const SrKeyH_ClientDownloadLink As String = "Page_Global_DownloadClient"
        Public Const SrKeyB_ClickChangeLanguage As String = "Page_Global_LanguageSelected_Tip"
    End Class
End Namespace
