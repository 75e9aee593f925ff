' Hosts a service plugin's web control for a logged-on user. Init aligns the thread culture with
' the session, configures UserAuth, redirects requests that are not logged on, and builds the
' plugin handler. The first load reads the service ID from the query into ViewState, and every
' load, postback or not, runs LoadData. LoadData finds the service in the user's session-server
' entry, checks that its plugin is registered and its access record is enabled, then adds the
' plugin's control; a failed check redirects to the start page.
Imports System.Web.UI.WebControls
Imports TORBELIO.Terminal.TerminalData
Imports TORBELIO.RDPWeb.RDPInterface.Pages
Imports System.Web.UI.HtmlControls
Imports TORBELIO.IAM.ServicePlugin.Interfaces
Imports System.Threading
Imports System.Web
Imports TORBELIO.RDPWeb.RessourceData

Namespace Pages
Public Class Page_Plugin
    Inherits IXRORIOPage
    Protected WithEvents WaitText As System.Web.UI.WebControls.Label
    Protected WithEvents PluginHolder As System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Built in Page_Init from the configured plugin directory and read by LoadData, so LoadData
    ''' depends on Init having run first.
    ''' </summary>
    Private _PlugIns As PluginHandler


    ''' <summary>
    ''' Created on first access and reused for the rest of the request.
    ''' </summary>
    Private _UserAuth As UserAuth = Nothing
    Public ReadOnly Property UserAuth() As UserAuth
        Get
            If _UserAuth Is Nothing Then
                _UserAuth = New UserAuth
            End If
            Return _UserAuth
        End Get
    End Property

    ''' <summary>
    ''' Kept in ViewState so postbacks keep the service chosen on the first request; returns
    ''' Guid.Empty when never set.
    ''' </summary>
    Public Property ServiceID As Guid
        Get
            If ViewState("ServiceID") Is Nothing Then
                Return Guid.Empty
            Else
                Return ViewState("ServiceID")
            End If
        End Get
        Set(ByVal value As Guid)
            ViewState("ServiceID") = value
        End Set
    End Property

    Public Property IsNewWindow As Boolean
        Get
            If ViewState("IsNewWindow") Is Nothing Then
                Return False
            Else
                Return ViewState("IsNewWindow")
            End If
        End Get
        Set(ByVal value As Boolean)
            ViewState("IsNewWindow") = value
        End Set
    End Property

    ''' <summary>
    ''' No-cache plus an expiry a year in the past makes browsers request the page again instead of
    ''' showing a stored copy.
    ''' </summary>
    Private Sub DisableClientCaching()
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Response.Cache.SetExpires(DateTime.UtcNow.AddYears(-1))
    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init

        If Context IsNot Nothing Then
            Dim ContextLCID As Integer = CurrentSession.LCID
            ' The culture is switched only when the session LCID differs; SR.Culture is set too,
            ' so resource strings follow the same language.
            If ContextLCID <> Threading.Thread.CurrentThread.CurrentCulture.LCID Then
                Dim m As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo(ContextLCID)
                Threading.Thread.CurrentThread.CurrentCulture = m
                Threading.Thread.CurrentThread.CurrentUICulture = m

                SR.Culture = m
            End If


            Try
                UserAuth.UserSetupID = CurrentLogonSetupID
                If (TermSettings.WebFlag And TermSettings.WebFlags.DoNotAllowPasswordChange) = TermSettings.WebFlags.DoNotAllowPasswordChange Then
                    UserAuth.DisallowPasswordChange = True
                Else
                    UserAuth.DisallowPasswordChange = False
                End If
                UserAuth.Waittoken = CurrentSession.WaitForToken
                If UserAuth.IsLogOn() = False Then
                    ' Passing True ends the response here, so nothing below runs for a user who is
                    ' not logged on.
                    Response.Redirect("~/default.aspx", True)
                End If
            Catch ex As Exception
                Throw
            End Try


            _PlugIns = New PluginHandler(VELDATECMasterPage.TermSettings.PlugInServiceDirectory)

        Else
            Throw New Exception("we cant run without a context")
        End If
    End Sub

    Private Sub Page_LoadNotPostBack(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadNotPostBack
        DisableClientCaching()

        WaitText.Text = SR.GetString("PLEASEWAIT")

        If Request("ServiceID") IsNot Nothing Then
            Try
                ' A malformed ServiceID makes the Guid constructor throw, which leaves ServiceID
                ' as Guid.Empty.
                ServiceID = New Guid(Request("ServiceID"))
                If Request("IsNewWindow") IsNot Nothing Then
                    IsNewWindow = True
                Else
                    IsNewWindow = False
                End If
            Catch ex As Exception
                ServiceID = Guid.Empty
            End Try
        End If

        LoadData()
    End Sub

    ''' <summary>
    ''' Postbacks rebuild the plugin control because controls added at runtime are not recreated by
    ''' ASP.NET and must be added again on each request.
    ''' </summary>
    Private Sub Page_LoadPostBack(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadPostBack
        LoadData()
    End Sub

    Public Sub LoadData()
        If UserAuth.IsLogOn() AndAlso UserAuth.LogonUserData IsNot Nothing Then
            If UserAuth.CurrentSession IsNot Nothing Then
                If (String.IsNullOrEmpty(UserAuth.CurrentSession.InternalSessionID) = False AndAlso Not SessionServer.GetItem(UserAuth.CurrentSession.InternalSessionID) Is Nothing) Then
                    Dim plugItem As PluginItem = SessionServer.GetItem(UserAuth.CurrentSession.InternalSessionID).GetByServiceID(ServiceID)


                    If plugItem IsNot Nothing Then
                        ' A plugin ID that is not registered in the handler redirects here instead
                        ' of failing at the dictionary lookup below.
                        If _PlugIns.PlugIns.ContainsKey(plugItem.PlugInID) = False Then Response.Redirect("~/default.aspx", True)
                        Dim Allow As TerminalAllowServerUser = TerminalAllowServerUser.Create(plugItem.AccessID)
                        If Allow IsNot Nothing Then
                            If Allow.Enabled = True Then

                                ' The wait text names the service only when an icon exists;
                                ' otherwise the image is hidden and the generic wait text stays.
                                If Allow.IconStoreBytes IsNot Nothing AndAlso Allow.IconStoreBytes.Length > 0 Then
                                    PluginSrvImg.Src = GlobalFunc.IconToPngBase64(Allow.IconStoreBytes, New System.Drawing.Size(32, 32))
                                    WaitText.Text = SR.GetString("PleaseConnectMe", Allow.DescriptionShort)
                                Else
                                    PluginSrvImg.Style.Add("display", "none")
                                End If
                                ' The new control receives the access ID, the current culture LCID
                                ' and the plugin handler before being added to PluginHolder.
                                Dim c As PlugInWebControl = _PlugIns.PlugIns(plugItem.PlugInID).CreatePlugInWebControl
                                If c IsNot Nothing Then
                                    c.AccessID = plugItem.AccessID
                                    c.LCID = Thread.CurrentThread.CurrentCulture.LCID
                                    c.DB = _PlugIns
                                    PluginHolder.Controls.Add(c)
                                End If
                            Else
                                Response.Redirect("~/default.aspx", True)
                            End If
                        Else
                            Response.Redirect("~/default.aspx", True)
                        End If
                    Else
                        Response.Redirect("~/default.aspx", True)
                    End If
                    ' Reached only after the plugin checks passed. It skips the catch-all redirect
                    ' used when the logon, the session or the session-server entry is missing.
                    Return
                End If
            End If
        End If

        Response.Redirect("~/default.aspx", True)
    End Sub

    Protected WithEvents PluginSrvImg As HtmlImage
End Class
End Namespace
