Imports System.Threading
Imports System.Globalization
Imports TORBELIO.RDPWeb.RessourceData
Imports System.IO
Imports System.Web.UI
Imports TORBELIO.RDPWeb.RDPInterface.Session
Imports System.Web.Configuration
Imports TORBELIO.Terminal

Namespace Pages
Public Partial Class VELDATECMasterPage
   Inherits System.Web.UI.MasterPage
   Implements IPageNotify

   ''' <summary>
   ''' Shared identifier passed to TerminalData.TerminalCom.Create in Page_Init together with the
   ''' configured system ID.
   ''' </summary>
   Friend Shared StateID As Guid = New Guid("{8734B066-4F0F-4edd-B353-73F97A3C7C95}")
   Private Shared SettingsTerm As TermSettings

   ''' <summary>
   ''' Runs once per application domain before the type is first used; an exception thrown here
   ''' surfaces as a TypeInitializationException on every later use of the class.
   ''' </summary>
   Shared Sub New()
      Dim KeyNameStr As String

      ' A missing IXRORIORegistryKey app setting selects the built-in default key; otherwise the
      ' configured key is used for the same "pcsterm" settings.
      KeyNameStr = WebConfigurationManager.AppSettings("IXRORIORegistryKey")
      If KeyNameStr Is Nothing Then
         ' default (no registry key in file, windows registry) = "Pelledor\Terminal"
         SettingsTerm = New TermSettings("Pelledor\Terminal", "pcsterm")
      Else
         SettingsTerm = New TermSettings(WebConfigurationManager.AppSettings("IXRORIORegistryKey"), "pcsterm")
      End If
      SettingsTerm.WatchChanges = False


      ' Open DB
      If TerminalData.Connection.AccessKey = Guid.Empty Then
         TerminalData.Connection.AccessKey = New Guid("{9D641680-E90A-4899-BCAD-637919479C5A}")
         TerminalData.Connection.DefaultConnectionString = SettingsTerm.DBConnectstring
         TerminalData.Connection.AlternateConnectionString = SettingsTerm.DBConnectstringAlternate
         TerminalData.Connection.DefaultConnectTimeOut = SettingsTerm.DBConnectTimeOut
         TerminalData.Connection.ConnectStringIsWebService = SettingsTerm.DBConnectStringIsWebService
         TerminalData.Connection.DataBaseType = SettingsTerm.DBType
         TerminalData.Connection.SQLCEFile = SettingsTerm.DBCEDataBasefile

         ' A True result from CheckDB is treated as a failed connection and aborts the type
         ' initializer.
         If TerminalData.Connection.CheckDB Then
            Throw New Exception("Cannot connect to DataBase")
         End If
      End If
   End Sub

   Private _UserAuth As UserAuth = Nothing
   ''' <summary>
   ''' Created lazily on first access and kept for the lifetime of this master page instance.
   ''' </summary>
   Public ReadOnly Property UserAuth() As UserAuth
      Get
         If _UserAuth Is Nothing Then
            _UserAuth = New UserAuth
         End If
         Return _UserAuth
      End Get
   End Property

   Private _CheckBrowser As Boolean = True
   Private _currentSession As IWebSessionItem
   ''' <summary>
   ''' Fetched from WebGlobalASA once per page instance and then cached; may stay Nothing if that
   ''' call returns Nothing.
   ''' </summary>
   Friend ReadOnly Property CurrentSession() As IWebSessionItem
      Get
         If _currentSession Is Nothing Then
            _currentSession = WebGlobalASA.GetSessionObj
         End If
         Return _currentSession
      End Get
   End Property

   Private _CurrentLogonSetupID As Guid
   Friend ReadOnly Property CurrentLogonSetupID() As Guid
      Get
         ' The cookie is consulted only when no ID is cached and the session has none. The cookie
         ' value is taken only if CookieLiveTime is non-zero and UserID parses as a GUID;
         ' otherwise the result stays Guid.Empty.
         If _CurrentLogonSetupID.Equals(Guid.Empty) AndAlso _
            (CurrentSession Is Nothing OrElse CurrentSession.LogonSetupID.Equals(Guid.Empty)) Then
            Dim Cookie As CookieRealData
            Cookie = New CookieRealData(Context)
            Cookie.Load()

            If Not Cookie.Data.CookieLiveTime = 0 Then
               If Not String.IsNullOrEmpty(Cookie.Data.UserID) Then
                  Dim CookieUserID As Guid
                  If Guid.TryParse(Cookie.Data.UserID, CookieUserID) Then
                     _CurrentLogonSetupID = CookieUserID
                  End If
               End If
            End If
         Else
            ' Create Session object
            _CurrentLogonSetupID = CurrentSession.LogonSetupID ' we need this SessionID !! if it is not created we can get it again.
         End If
         Return _CurrentLogonSetupID
      End Get
   End Property

   Private _Browserdata As GlobalFunc.Browser_Data
   Friend ReadOnly Property Browserdata() As GlobalFunc.Browser_Data
      Get
         If _Browserdata Is Nothing Then
            _Browserdata = GlobalFunc.GetBrowser(Context)
         End If
         Return _Browserdata
      End Get
   End Property

   ''' <summary>
   ''' The Base title of the page
   ''' </summary>
   Public Property PageTitle() As String
      Get
         ' Unlike the setter, the getter has no guard for a missing Page or Header.
         Return Page.Header.Title
      End Get
      Set(ByVal value As String)
         If (Page Is Nothing) OrElse (Page.Header Is Nothing) Then Exit Property
         Page.Header.Title = value
      End Set
   End Property

   ''' <summary>
   ''' The Session Title of the Page
   ''' the Session Data in GlobalAsax will decide if to show it.
   ''' </summary>
   Public Property Title() As String
      Get
         ' Stored in ViewState, so the value survives postbacks of the same page; an unset title
         ' reads as an empty string.
         If ViewState("Title") IsNot Nothing Then
            Return CStr(ViewState("Title"))
         End If
         Return ""
      End Get
      Set(ByVal value As String)
         ViewState("Title") = value
      End Set
   End Property
   Public Shared ReadOnly Property TermSettings() As TermSettings
      Get
         Return SettingsTerm
      End Get
   End Property

   ''' <summary>
   ''' Empty here; derived master pages can override it to react to a language change.
   ''' </summary>
   Public Overridable Sub LanguageChanged(ByVal LCID As Integer) Implements IPageNotify.LanguageChanged

   End Sub

   ''' <summary>
   ''' redirect to Page
   ''' </summary>
   ''' <param name="Url"></param>
   Public Sub Navigate(ByVal Url As String)
      ' Passing True ends the current response after the redirect, so code after a Navigate call
      ' does not run.
      Response.Redirect(Url, True)
   End Sub

   Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
      ' Put user code to initialize the page here
      If Context Is Nothing Then Throw New Exception("No Context")

      ' Pages of type Page_NotSupported skip both the browser check and the login redirect below.
      If TypeOf Page Is Page_NotSupported Then
         _CheckBrowser = False
      Else
         _CheckBrowser = True
      End If

      ' Reset Thread to BrowserLCID
      If _CheckBrowser Then
         ' RunCheckBrowser has already issued the redirect when it returns False; leaving here
         ' skips culture, authentication and control setup.
         If Not RunCheckBrowser() Then
            ' Is Not a compatible Brwoser
            Exit Sub
         End If
      End If


      Dim LCID As Integer = CurrentSession.LCID
      ' The culture is replaced only when the session LCID differs from the thread culture or from
      ' the SR resource culture, so both formatting and resource lookups follow the session
      ' language.
      If LCID <> Thread.CurrentThread.CurrentCulture.LCID OrElse _
         SR.Culture.LCID <> LCID Then
         Dim Info As CultureInfo = CultureInfo.GetCultureInfo(LCID)
         Thread.CurrentThread.CurrentCulture = Info
         Thread.CurrentThread.CurrentUICulture = Info
         SR.Culture = Info
      End If

      Try
         UserAuth.UserSetupID = CurrentLogonSetupID
         ' The flag test masks WebFlag with the bit and compares it with the bit, so other set
         ' flags do not affect the result.
         If (TermSettings.WebFlag And TermSettings.WebFlags.DoNotAllowPasswordChange) = TermSettings.WebFlags.DoNotAllowPasswordChange Then
            UserAuth.DisallowPasswordChange = True
         Else
            UserAuth.DisallowPasswordChange = False
         End If
         UserAuth.Waittoken = CurrentSession.WaitForToken

         Server_Control.ShowClientDownload = ShowClientDownload()
         Server_Control.ShowHelp = ShowHelp()
         Server_Control.ShowSupport = ShowSupport()

         If Not UserAuth.IsLogOn Then
            Server_Control.IsLogon = False

            ' ensure connection to TerminalLogin
            ' Do Not check if In invalid browser
            If _CheckBrowser Then
               ' The login page itself is excluded, which keeps it from redirecting to itself.
               If Not TypeOf Page Is Page_Login Then
                  Dim ComObj As TerminalData.TerminalCom = TerminalData.TerminalCom.Create(StateID, SettingsTerm.SystemID_Guid)
                  ' Lower-casing makes the file-name comparisons below case-insensitive; a request
                  ' for a folder yields an empty name, which is then treated as default.aspx.
                  Dim Test As String = System.IO.Path.GetFileName(Page.Request.PhysicalPath).ToLower

                  If String.IsNullOrEmpty(Test) Then Test = "default.aspx"
                  ' A redirect to login happens only when a TerminalCom object could be created
                  ' and the page is not login, logout or password-forgot.
                  If ComObj IsNot Nothing AndAlso _
                  Test <> "login.aspx" AndAlso _
                  Test <> "logout.aspx" AndAlso _
                  Test <> "passwordforgot.aspx" Then
                     Response.Redirect("login.aspx", True)
                  End If
               End If
            End If
         Else ' Serverselection is enabled only when logged in

            ' A trailing slash is added only if missing. For example, a base of "srv/app" gives
            ' "srv/app/pcsui/AutoSetup/" followed by the user setup ID in D format (hyphenated, no
            ' braces).
            Server_Control.ClientDownloadUrl = IIf(TermSettings.ClientAccessUrl.EndsWith("/"), TermSettings.ClientAccessUrl, TermSettings.ClientAccessUrl & "/") & "pcsui/AutoSetup/" & UserAuth.UserSetupID.ToString("D")
            ' Account and server options are offered only when Waittoken is 0; any other value
            ' hides both.
            If UserAuth.Waittoken = 0 Then

               ' The masked integer converts to Boolean, so any non-zero result counts as the flag
               ' being set and hides the account option globally.
               If (SettingsTerm.WebFlag And TORBELIO.Terminal.TerminalData.TermSettings.WebFlags.DoNotAllowPasswordChange) Then
                  Server_Control.ShowAccount = False
               Else
                  If UserAuth.LogonUserData IsNot Nothing Then
                     ' Even when the site allows password changes, a user whose UserFlag carries
                     ' DisallowPasswordChange gets no account option.
                     If (CInt(UserAuth.LogonUserData.UserFlag) And Terminal.TerminalData.TerminalUser.UserFlags.DisallowPasswordChange) <> Terminal.TerminalData.TerminalUser.UserFlags.DisallowPasswordChange Then
                        Server_Control.ShowAccount = True
                     Else
                        Server_Control.ShowAccount = False
                     End If
                  Else
                     Server_Control.ShowAccount = False
                  End If
               End If
               Server_Control.ShowServer = UserAuth.IsWebLoginAllowed

            Else
               Server_Control.ShowAccount = False
               Server_Control.ShowServer = False
            End If
            Server_Control.IsLogon = True
         End If
      Catch ex As Exception
         Throw
      End Try
      Exit Sub
   End Sub

   Public Function ShowPasswordSend() As Boolean
      Dim result As Boolean
      result = TermSettings.WebFlag And TermSettings.WebFlags.DoNotAllowPasswordSend
      result = False
      Return result
   End Function

   Public Function ShowHelp() As Boolean
      Dim result As Boolean
      ' The masked integer converts to True when the DoNotShowHelp bit is set; the If below
      ' inverts it so the method reports whether help is shown.
      result = TermSettings.WebFlag And TermSettings.WebFlags.DoNotShowHelp
      If result = False Then
         result = True
      Else
         result = False
      End If
      Return result
   End Function

   Public Function ShowSupport() As Boolean
      Dim result As Boolean
      ' Same inversion as ShowHelp, using the DoNotshowSupport bit.
      result = TermSettings.WebFlag And TermSettings.WebFlags.DoNotshowSupport
      If result = False Then
         result = True
      Else
         result = False
      End If
      Return result
   End Function

   Public Function ShowClientDownload() As Boolean
      ' Any non-zero masked value counts as set and turns the download option off.
      If (TermSettings.WebFlag And TORBELIO.Terminal.TerminalData.TermSettings.WebFlags.DoNotShowClientDownload) Then
         ShowClientDownload = False
      Else
         ShowClientDownload = True
      End If
   End Function

   Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
      ' Put user code to initialize the page here
   End Sub

   Private Function RunCheckBrowser() As Boolean
      ' Browser data is re-read here unconditionally, replacing any value cached by the
      ' Browserdata property.
      _Browserdata = GlobalFunc.GetBrowser(Context)

      ' Not A Supported Browser ?
      If _Browserdata IsNot Nothing AndAlso Not _Browserdata.IsSupported Then
         Response.Redirect("Page_Unsupported.aspx", True)
         Return False
      End If
      Return True
   End Function
End Class


''' <summary>
''' code behind of a Terminal Masterpage.
''' </summary>
Public Class IXRORIORemoteMasterPage
   Inherits System.Web.UI.MasterPage
  
   ''' <summary>
   ''' Identify terminal session as "Touch panel"
   ''' </summary>
   Public ReadOnly Property IsTouchPanel() As Boolean
      Get
         ' Only pages of type Page_Remote can report a touch panel; any other page yields False.
         If TypeOf Page Is Page_Remote Then
            Return CType(Page, Page_Remote).IsTouchPanel
         End If
         Return False
      End Get
   End Property

End Class
End Namespace
