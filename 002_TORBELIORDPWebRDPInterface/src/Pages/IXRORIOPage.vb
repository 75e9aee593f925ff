' Serves as the common base for the site's pages: it works out the request's host name during
' PreInit and, when enabled, swaps in a host-specific master page file. It disables client and
' server caching on every load and then raises one of two load events, depending on whether the
' request is a postback. Session, browser data and logon setup ID are looked up lazily and cached
' per page instance. The Show and Allow functions combine the terminal settings' WebFlag bits with
' the logged-on user's flags. The parameterless LanguageChanged records the thread culture's LCID
' and then calls the overridable hook.
Imports System.Configuration
Imports System.Threading
Imports System.Web
Imports System.Web.UI

Namespace Pages
Public Class IXRORIOPage
    Inherits System.Web.UI.Page
    Implements IPageNotify

    Public Event LoadPostBack(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event LoadNotPostBack(ByVal sender As Object, ByVal e As System.EventArgs)

    Private _Browserdata As GlobalFunc.Browser_Data
    Private _HostName As String = ""
    Private _currentSession As IWebSessionItem
    Private _CurrentLogonSetupID As Guid
    Private _lcid As Integer

    ''' <summary>
    ''' Holds the value set in OnPreInit, so it is an empty string before PreInit runs or when the
    ''' request context is missing.
    ''' </summary>
    Public ReadOnly Property PageHostName() As Object
        Get
            Return _HostName
        End Get
    End Property

    Friend ReadOnly Property CurrentSession() As IWebSessionItem
        Get
            ' A Nothing result is not cached, so the session lookup is tried again on the next
            ' access.
            If _currentSession Is Nothing Then
                _currentSession = WebGlobalASA.GetSessionObj
            End If
            Return _currentSession
        End Get
    End Property

    ''' <summary>
    ''' Lookup order is the cached value, then the session, then the cookie, and Guid.Empty if none
    ''' of them supplies an ID. A cached non-empty value is still replaced by a non-empty session
    ''' value.
    ''' </summary>
    Friend ReadOnly Property CurrentLogonSetupID() As Guid
        Get
            If Not _CurrentLogonSetupID.Equals(Guid.Empty) Then
                If Not CurrentSession Is Nothing AndAlso Not CurrentSession.LogonSetupID.Equals(Guid.Empty) Then
                    _CurrentLogonSetupID = CurrentSession.LogonSetupID
                End If
                Return _CurrentLogonSetupID
            End If

            If Not CurrentSession Is Nothing Then
                If Not CurrentSession.LogonSetupID.Equals(Guid.Empty) Then
                    _CurrentLogonSetupID = CurrentSession.LogonSetupID
                    Return _CurrentLogonSetupID
                End If
            End If
            Dim Cookie As New TORBELIO.RDPWeb.RDPInterface.Session.CookieRealData(Context)
            Cookie.Load()
            ' The cookie counts only with a non-zero lifetime and a UserID. New Guid throws a
            ' FormatException if the UserID is not in GUID format.
            If Cookie.Data.CookieLiveTime <> 0 AndAlso Not String.IsNullOrEmpty(Cookie.Data.UserID) Then
                _CurrentLogonSetupID = New Guid(Cookie.Data.UserID)
                Return _CurrentLogonSetupID
            End If
            Return _CurrentLogonSetupID
        End Get
    End Property

    Public Function GetText(ByVal Key As String) As String
        Return TORBELIO.RDPWeb.RessourceData.SR.GetStringHtml(Key)
    End Function
    Public Function GetTextNoHtml(ByVal Key As String) As String
        Return TORBELIO.RDPWeb.RessourceData.SR.GetString(Key)
    End Function

    ''' <summary>
    ''' Settings come from the master page when one is present, otherwise from the global settings.
    ''' </summary>
    Public ReadOnly Property TermSettings() As TermSettings
        Get
            If IsMasterPage Then
                Return VELDATECMasterPage.TermSettings
            End If
            Return WebGlobalASA.SettingsTerm
        End Get
    End Property

    Friend ReadOnly Property Browserdata() As GlobalFunc.Browser_Data
        Get
            If _Browserdata Is Nothing Then
                _Browserdata = GlobalFunc.GetBrowser(Me.Context)
            End If

            Return _Browserdata
        End Get
    End Property

    Public ReadOnly Property IsMasterPage() As Boolean
        Get
            If TypeOf Master Is VELDATECMasterPage Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Nothing without a VELDATECMasterPage, so callers check IsMasterPage first.
    ''' </summary>
    Public ReadOnly Property MasterPage() As VELDATECMasterPage
        Get
            If IsMasterPage Then Return CType(Master, VELDATECMasterPage)
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' The client and server caches are both switched off before the events are raised, so handlers
    ''' always run on an uncached response. Exactly one of the two events fires on each load.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.ExpiresAbsolute = DateTime.Now
        Response.Expires = -1441
        Response.CacheControl = "no-cache"
        Response.AddHeader("Cache-Control", "no-cache")
        Response.AddHeader("Cache-Control", "post-check=0, pre-check=0")
        Response.AddHeader("Pragma", "no-cache")

        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Response.Cache.SetNoServerCaching()

        If IsPostBack Then
            RaiseEvent LoadPostBack(sender, e)
        Else
            RaiseEvent LoadNotPostBack(sender, e)
        End If
    End Sub
    Public ReadOnly Property CurrentLCID() As Integer
        Get
            Return _lcid
        End Get
    End Property
    ''' <summary>
    ''' The LCID is stored before the hook runs, so an override that reads CurrentLCID sees the same
    ''' value it receives.
    ''' </summary>
    Public Sub LanguageChanged()
        _lcid = Thread.CurrentThread.CurrentCulture.LCID

        LanguageChanged(_lcid)
    End Sub

    ''' <summary>
    ''' Empty by default; derived pages override it to refresh their language-dependent text.
    ''' </summary>
    Public Overridable Sub LanguageChanged(ByVal LCID As Integer) Implements IPageNotify.LanguageChanged

    End Sub

    ''' <summary>
    ''' Returns False only when a master page exists and its user is logged on. Without a master
    ''' page the logon is always shown.
    ''' </summary>
    Public Function ShowLogon() As Boolean
        If IsMasterPage AndAlso MasterPage.UserAuth.IsLogOn() Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Lets a page hide the password-send option even when the terminal settings allow it.
    ''' </summary>
    Friend NoShowPasswordSend As Boolean = False
    Public Function ShowPasswordSend() As Boolean
        If (TermSettings.WebFlag And TORBELIO.Terminal.TerminalData.TermSettings.WebFlags.DoNotAllowPasswordSend) = 0 AndAlso Not NoShowPasswordSend Then Return True
        Return False
    End Function
    Public Function ShowHelp() As Boolean
        ' A non-zero And result converts to True, so any set DoNotShowHelp bit hides help. The
        ' next two functions use the same test.
        If TermSettings.WebFlag And TORBELIO.Terminal.TerminalData.TermSettings.WebFlags.DoNotShowHelp Then Return False
        Return True
    End Function
    Public Function ShowSupport() As Boolean
        If TermSettings.WebFlag And TORBELIO.Terminal.TerminalData.TermSettings.WebFlags.DoNotShowSupport Then Return False
        Return True
    End Function
    Public Function ShowClientDownload() As Boolean
        If TermSettings.WebFlag And TORBELIO.Terminal.TerminalData.TermSettings.WebFlags.DoNotShowClientDownload Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Returns True only when all of these hold: a master page exists, the user is logged on, user
    ''' data is loaded and the AllowWebLogon bit is set.
    ''' </summary>
    Public Function AllowWebAccess() As Boolean
        If IsMasterPage Then
            If MasterPage.UserAuth.IsLogOn Then
                If Not MasterPage.UserAuth.LogonUserData Is Nothing Then
                    If (MasterPage.UserAuth.LogonUserData.UserFlag And Terminal.TerminalData.TerminalUser.UserFlags.AllowWebLogon) = Terminal.TerminalData.TerminalUser.UserFlags.AllowWebLogon Then
                        Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Uses the same checks as AllowWebAccess, but returns True when the ChangeWebPassword bit is
    ''' clear.
    ''' </summary>
    Public Function AllowPasswordChange() As Boolean
        If IsMasterPage Then
            If MasterPage.UserAuth.IsLogOn Then
                If Not MasterPage.UserAuth.LogonUserData Is Nothing Then
                    If (MasterPage.UserAuth.LogonUserData.UserFlag And Terminal.TerminalData.TerminalUser.UserFlags.ChangeWebPassword) <> Terminal.TerminalData.TerminalUser.UserFlags.ChangeWebPassword Then
                        Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' PreInit is the last stage at which MasterPageFile may be assigned, so the host-specific
    ''' master has to be chosen here.
    ''' </summary>
    Protected Overrides Sub OnPreInit(ByVal e As System.EventArgs)
        MyBase.OnPreInit(e)
        If Not Context Is Nothing AndAlso Not Context.Request Is Nothing AndAlso Not Context.Request.ServerVariables Is Nothing Then
            _HostName = Context.Request.Url.DnsSafeHost
        End If
        ' The file name is the host name followed by a suffix. For example, host "host1" gives
        ' "host1DefaultMaster.Master", or "host1RemoteMaster.Master" on a Page_Remote page.
        If WebGlobalASA.WebRDPAllowHostMasterFile AndAlso Not String.IsNullOrEmpty(_HostName) Then
            'Check if file exists and use this
            Dim folder As String = Server.MapPath("~/HostMaster/")
            ' The HostFileBasePath app setting, when present, replaces the default HostMaster
            ' folder.
            If Not ConfigurationManager.AppSettings("HostFileBasePath") Is Nothing Then
                folder = ConfigurationManager.AppSettings("HostFileBasePath")
            End If
            If Not String.IsNullOrEmpty(folder) Then
                Dim subfix As String = "DefaultMaster.Master"
                If TypeOf Me Is Page_Remote Then
                    subfix = "RemoteMaster.Master"
                End If
                folder = IO.Path.Combine(folder, _HostName + subfix)
                ' The master page is switched only if the file exists on disk; otherwise the page
                ' keeps its declared master.
                If IO.File.Exists(folder) Then
                    If ConfigurationManager.AppSettings("HostFileBaseURL") IsNot Nothing Then
                        ' The base URL is concatenated directly with the file name, so it needs a
                        ' trailing slash.
                        Me.MasterPageFile = ConfigurationManager.AppSettings("HostFileBaseURL") & _HostName & subfix
                    Else
                        Me.MasterPageFile = "/HostMaster/" & _HostName & subfix
                    End If
                End If
            End If
        End If
    End Sub
End Class
End Namespace
