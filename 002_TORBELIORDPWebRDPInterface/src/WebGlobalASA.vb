' Handles the application-wide ASP.NET events of the web RDP interface. Application_Start reads
' app settings, loads TermSettings, configures the shared Connection while its AccessKey equals
' Guid.Empty, loads the browser list, and creates the shared WebSessionManager last. Session_Start
' and Session_End add and remove WebSessionItem entries in that manager, and GetSessionObj looks
' one up for the current request, so all three rely on Application_Start having finished.
' Unhandled errors are logged through LogException to a temp file and answered with an error page
' chosen by the UI culture.
Imports System.Web
Imports System.Web.SessionState

Imports TORBELIO.Terminal.TerminalData
Imports System.Reflection
Imports System.Threading
Imports System.Web.Configuration
Imports System.Net.Mail
Imports System.Web.Security
Imports System.Text
Imports TORBELIO.Licensing.Runtime

''' <summary>
''' ASP.NET may create several instances of this class. The Shared fields keep settings and sessions
''' common to all of them, while the instance handlers work on their own request.
''' </summary>
Public Class WebGlobalASA
    Inherits System.Web.HttpApplication

    '###################################################
    '# TermSettings
    '# Einstellungsdatei der Webanwendung
    '###################################################
    Friend Shared SettingsTerm As TermSettings

    '###################################################
    '# WebRDPAllowHostMasterFile
    '# Erlaube Verbindung via Hostmasterdatei


    Friend Shared WebRDPAllowHostMasterFile As Boolean = False

    '###################################################
    '# WebRDPEnableKeyPressDirectSend
    '# Sende Tasatureingaben an Client direkt
    '###################################################
    Friend Shared WebRDPEnableKeyPressDirectSend As Boolean = True

    '###################################################
    '# sesson darf private nur 1 x instanziert werden
    '###################################################		
    Private Shared sessiondata As WebSessionManager = Nothing

    Public Sub New()

    End Sub

    Public Overrides Sub Init()
        MyBase.Init()

    End Sub

    ''' <summary>
    ''' Returns Nothing outside a request with session state, or before Application_Start has
    ''' created the manager. Otherwise the lookup key is the request URL together with the session
    ''' ID.
    ''' </summary>
    Friend Shared Function GetSessionObj() As IWebSessionItem

        If Not sessiondata Is Nothing AndAlso
            Not System.Web.HttpContext.Current Is Nothing AndAlso
            Not System.Web.HttpContext.Current.Session Is Nothing AndAlso
            System.Web.HttpContext.Current.Request IsNot Nothing Then

            Return sessiondata.GetSession(HttpContext.Current.Request.Url, HttpContext.Current.Session.SessionID)

        End If

        Return Nothing
    End Function

    Public Overrides Sub Dispose()
        MyBase.Dispose()

    End Sub

    Private Sub Session_Start(ByVal sender As Object, ByVal e As System.EventArgs)

        If Not Me.Session Is Nothing AndAlso
            Not String.IsNullOrEmpty(Me.Session.SessionID) Then

            ' Registers only a new session whose ID the manager does not know yet, so a repeated
            ' start for the same ID adds no second entry. sessiondata is used without a check, so
            ' Application_Start must have run.
            If Me.Session.IsNewSession = True AndAlso
                sessiondata.ContainsSession(Me.Session.SessionID) = False Then

                sessiondata.AddSession(New WebSessionItem(Me.Session, Request))

            End If

        Else
            ' A missing session or an empty ID stops the request with an exception instead of
            ' leaving the session unregistered.
            Throw New Exception("Cannot Initialize Session")

        End If


    End Sub

    Private Sub Session_End(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Failures are swallowed so cleanup never raises out of the session end event.
        Try

            If Not Me.Session Is Nothing Then

                sessiondata.RemoveSession(Me.Session.SessionID)

                ' A session server ID stored under ITERROR.CNSTSessionserver is passed on, so the
                ' server-side session is deleted as well.
                If Not Me.Session(ITERROR.CNSTSessionserver) Is Nothing Then
                    SessionServer.DeleteSession(CType(Me.Session(ITERROR.CNSTSessionserver), String))
                End If

            End If

        Catch

        End Try

    End Sub

    Protected Sub Application_End()
        ' Disposes the shared manager; only Application_Start creates a new one.
        sessiondata.Dispose()
    End Sub

    Protected Sub Application_Start()

        ' The WebRDP-prefixed key wins, and AllowHostMasterFile is read only when it is absent.
        ' Boolean.TryParse writes False for a value it cannot parse, such as "yes", so a bad value
        ' turns the option off.
        If Not WebConfigurationManager.AppSettings("WebRDPAllowHostMasterFile") Is Nothing Then
            Boolean.TryParse(WebConfigurationManager.AppSettings("WebRDPAllowHostMasterFile"), WebRDPAllowHostMasterFile)

        ElseIf Not WebConfigurationManager.AppSettings("AllowHostMasterFile") Is Nothing Then
            Boolean.TryParse(WebConfigurationManager.AppSettings("AllowHostMasterFile"), WebRDPAllowHostMasterFile)

        End If

        If Not WebConfigurationManager.AppSettings("WebRDPEnableKeyPressDirectSend") Is Nothing Then
            ' An unparsable value here also yields False, overriding the True default.
            Boolean.TryParse(WebConfigurationManager.AppSettings("WebRDPEnableKeyPressDirectSend"), WebRDPEnableKeyPressDirectSend)
        End If

        If WebConfigurationManager.AppSettings("SettingsFile") Is Nothing Then
            ' Without a SettingsFile key, the BinPath setting is handed to TermSettings in its
            ' place.
            SettingsTerm = New TermSettings(WebConfigurationManager.AppSettings("BinPath"), My.Application.Info.AssemblyName)
        Else
            SettingsTerm = New TermSettings(WebConfigurationManager.AppSettings("SettingsFile"), My.Application.Info.AssemblyName)
        End If

        ' Change watching is off, so the values copied into Connection below are read once, at
        ' startup.
        SettingsTerm.WatchChanges = False

        If Connection.AccessKey = Guid.Empty Then

            Connection.AccessKey = New Guid("00000000-0000-0000-0000-000000000000")

            ' The database settings of the shared Connection come from SettingsTerm and must be
            ' set before CheckDB runs.
            Connection.DefaultConnectionString = SettingsTerm.DBConnectstring
            Connection.AlternateConnectionString = SettingsTerm.DBConnectstringAlternate
            Connection.DefaultConnectTimeOut = SettingsTerm.DBConnectTimeOut
            Connection.ConnectStringIsWebService = SettingsTerm.DBConnectStringIsWebService
            Connection.DataBaseType = SettingsTerm.DBType
            Connection.SQLCEFile = SettingsTerm.DBCEDataBasefile

            If Connection.CheckDB() Then
                Throw New Exception("Cannot Connect Database")
            End If

        End If

        ' The browser list is read from BrowserDefinition.bmx in the settings' BinPath.
        ' sessiondata is created last, so any exception above leaves it Nothing and GetSessionObj
        ' then returns Nothing.
        GlobalFunc.Browser_Data.LoadBrowserList(System.IO.Path.Combine(SettingsTerm.BinPath, "BrowserDefinition.bmx"))
        sessiondata = New WebSessionManager()

    End Sub

    Private Sub WebGlobalASA_BeginRequest(ByVal sender As Object, ByVal e As EventArgs) Handles Me.BeginRequest

    End Sub

    Private Sub WebGlobalASA_Error(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Error
        ' exc may be Nothing. It is checked before use below, but LogException then fails inside
        ' its own catch and writes nothing.
        Dim exc As Exception = Server.GetLastError()

        Try

            LogException(exc, "Global.aspx")
            Response.Clear()
            Response.ContentType = "text/html; charset=utf-8"

            'hole das Kulturformat aus dem Browser

            Dim DefaultFilePath As String = IO.Path.Combine(Request.MapPath(Request.ApplicationPath), "error/error.aspx")
            Dim Culture As String = ""
            ' The parent culture picks the page: with UI culture de-DE, the parent de gives
            ' error/error_de.aspx. A neutral culture's parent is the invariant culture, whose Name
            ' is empty, so the culture's own name is used instead.
            If Thread.CurrentThread.CurrentUICulture.Parent IsNot Nothing AndAlso
                Not String.IsNullOrEmpty(Thread.CurrentThread.CurrentUICulture.Parent.Name) Then
                Culture = Thread.CurrentThread.CurrentUICulture.Parent.Name
            Else
                Culture = Thread.CurrentThread.CurrentUICulture.Name
            End If

            ' A missing localized page falls back to error/error.aspx. If that file is missing
            ' too, a plain text notice is written instead.
            If IO.File.Exists(DefaultFilePath) Then
                Dim TestFilePath As String = IO.Path.Combine(Request.MapPath(Request.ApplicationPath), "error/error_" & Culture & ".aspx")
                If IO.File.Exists(TestFilePath) Then
                    DefaultFilePath = TestFilePath
                End If

                Dim Text As String = IO.File.ReadAllText(DefaultFilePath)

                ' [ERROR] in the page template marks where the detail text goes; remote clients
                ' only get a fixed message.
                If Request.IsLocal AndAlso Not exc Is Nothing AndAlso Not String.IsNullOrEmpty(exc.Message) Then
                    ' For local requests only, the full exception text, stack trace included, is
                    ' HTML-encoded before it goes into the page.
                    Text = Text.Replace("[ERROR]", HttpUtility.HtmlEncode(exc.ToString()))
                Else
                    Text = Text.Replace("[ERROR]", "No detail message")
                End If
                Response.Write(Text)
            Else
                Response.Write("Error...")
                Response.Write("Webconfig is currupted")
            End If

        Catch ex As Exception

        End Try

        ' These run even when building the page failed, since the catch above swallows everything.
        ' The error is marked handled, and the response ends with whatever was written.
        Server.ClearError()
        Response.End()

    End Sub


    ''' <summary>
    ''' Writes the exception to the trace and appends an entry to global.exception.log in the temp
    ''' folder. Any failure, including a Nothing exc, is swallowed.
    ''' </summary>
    Public Shared Sub LogException(ByVal exc As Exception, ByVal source As String)
        Try

            Trace.WriteLine("Logging exception in error handler:" + exc.ToString())

            Dim logFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "global.exception.log")
            Dim w As New StringBuilder()
            w.AppendLine("Log Entry : " & DateTime.Now)

            ' Get the inner exception and print it out first
            If exc.InnerException IsNot Nothing Then

                w.Append("Type: ")
                w.AppendLine(exc.InnerException.[GetType]().ToString())
                w.Append("Error in: ")
                w.AppendLine(exc.InnerException.Message)
                w.Append("Source: ")
                w.AppendLine(exc.InnerException.Source)

                If exc.InnerException.StackTrace IsNot Nothing Then
                    w.AppendLine()
                    w.AppendLine(exc.InnerException.StackTrace)
                End If
            End If

            'any other
            w.Append("Type: ")
            ' The outer exception follows the inner one. Only the outer part carries the source
            ' name, and only the inner part writes the Source property.
            w.AppendLine(exc.[GetType]().ToString())
            w.AppendLine("Error in: " & exc.Message)
            w.AppendLine("SubName: " & source)

            If exc.StackTrace IsNot Nothing Then
                w.AppendLine()
                w.AppendLine(exc.StackTrace)
            End If

            w.AppendLine()
            ' AppendAllText creates the file if needed and adds each entry at its end, so entries
            ' pile up across calls, each closed by a blank line.
            IO.File.AppendAllText(logFile, w.ToString())
        Catch ex As Exception

        End Try

    End Sub

End Class
