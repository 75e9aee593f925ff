Imports System.Web
Imports System.Web.Services
Imports System.Web.SessionState
Imports System.Security.Cryptography
Imports TORBELIO.Terminal.TerminalData
Imports System.Configuration
Imports System.Web.Configuration
Imports System.Text


Partial Public Class WebMapper
    Implements IHttpHandler

#Region "Private Fields"
    ''' <summary>
    ''' Machine name, set once by the shared constructor and written into the SaaSServer field of
    ''' each session-start log record in ValidateLogin.
    ''' </summary>
    Private Shared _ServerName As String = ""
    Private _sak As TORBELIO.Terminal.IdentyInterface.ITerminalIdenty
    Private _Si As List(Of ServicePlugInInfo)
    Private _PIS As Dictionary(Of Guid, PlugInService)
    ''' <summary>
    ''' Built per handler instance from the plug-in service directory in the shared settings, so
    ''' those settings must already exist when an instance is created.
    ''' </summary>
    Private _ServiceLoader As Setup.ServiceLoader
    Private _sim() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    Private _len As Byte() = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    ''' <summary>
    ''' Selects how Heartbeat and ValidateLogin read their input: 0, the default, reads the raw
    ''' request body, and 1 reads named values through GetVal.
    ''' </summary>
    Private _version As Integer = 0
    Private _bkey As Byte() = System.Text.Encoding.ASCII.GetBytes(ST(11123))
    ''' <summary>
    ''' Lookup source for GetVal; while it is Nothing, every GetVal call returns its default value.
    ''' </summary>
    Private _LoadingTable As DataTable
    ''' <summary>
    ''' WriteDebugLog appends its result rows to a table inside this DataSet, so it must be assigned
    ''' before any handler method runs or that first log call throws.
    ''' </summary>
    Private _Loading As DataSet
    ''' <summary>
    ''' Shared across all requests and assigned in the shared constructor, which the runtime runs
    ''' before the first instance exists, so the instance constructor can read it.
    ''' </summary>
    Friend Shared _Settings As TermSettings = Nothing
    Private Resp As HttpResponse

    ''' <summary>
    ''' Each instance gets its own ServiceLoader, while settings and connection defaults stay
    ''' shared.
    ''' </summary>
    Public Sub New()
        _ServiceLoader = New Setup.ServiceLoader(_Settings.PlugInServiceDirectory)
    End Sub

    ''' <summary>
    ''' Runs once per application domain: it loads settings, wires change notification, seeds the
    ''' shared connection defaults and licensing values, then copies settings and server name into
    ''' other shared fields.
    ''' </summary>
    Shared Sub New()
        Dim p = System.Web.Configuration.WebConfigurationManager.AppSettings(ST(11138))

        ' Falls back to the built-in settings arguments when the app setting is missing or names a
        ' file that does not exist.
        If p Is Nothing OrElse Not System.IO.File.Exists(System.Web.Configuration.WebConfigurationManager.AppSettings(ST(11138))) Then
            _Settings = New TermSettings(ST(11163), ST(11194))
        Else
            _Settings = New TermSettings(System.Web.Configuration.WebConfigurationManager.AppSettings(ST(11138)), ST(11194))
        End If
        ' The reload handler is assigned before watching is switched on, so every later settings
        ' reload reaches SettingsNotifier.
        _Settings.DataNewloadHandler = AddressOf TermSettings_Change
        _Settings.WatchChanges = True
        ' Connection defaults are written only while the access key is still empty, so a value set
        ' earlier by other code is not overwritten.
        If Guid.Empty.Equals(TORBELIO.Terminal.TerminalData.Connection.AccessKey) Then
            Connection.AccessKey = New Guid(ST(3596))
            Connection.DefaultConnectionString = _Settings.DBConnectstring
            Connection.AlternateConnectionString = _Settings.DBConnectstringAlternate
            Connection.DefaultConnectTimeOut = _Settings.DBConnectTimeOut
            Connection.ConnectStringIsWebService = _Settings.DBConnectStringIsWebService
            Connection.DataBaseType = _Settings.DBType
            Connection.SQLCEFile = _Settings.DBCEDataBasefile
        End If

        If _Settings.IsIAM Then
            ' Licensing values are applied only when the key differs, so repeated runs leave
            ' existing license state alone.
            If Not TORBELIO.Licensing.Runtime.License.LicenseKey = ST(3669) Then
                TORBELIO.Licensing.Runtime.License.StoreUser = False
                TORBELIO.Licensing.Runtime.License.LicenseKey = ST(3669)
                If _Settings.IsComedition Then
                    TORBELIO.Licensing.Runtime.License.TrialTimeOutDays = -987
                Else
                    TORBELIO.Licensing.Runtime.License.TrialTimeOutDays = 30
                End If
                TORBELIO.Licensing.Runtime.License.HasLicenseCount = True
            End If
        End If
        _ServerName = Environment.MachineName
        ' Publishes the same settings object and server name to the other shared fields used
        ' elsewhere in the class.
        Settings = _Settings : mcEasySettings = _Settings
        __SaaSServer = _ServerName : SaaSServer = _ServerName
    End Sub

#End Region

#Region "Setting changed"
    ''' <summary>
    ''' Forwards every settings reload to SettingsNotifier without reading the new values here.
    ''' </summary>
    Private Shared Sub TermSettings_Change()
        Setup.SettingsNotifier.Notify()
    End Sub
#End Region

#Region "Starting validation   ***************************************************************************************************************************"
    ''' <summary>
    ''' Records a key/value result row; an empty key or a Nothing value is dropped without error.
    ''' </summary>
    Private Sub WriteDebugLog(ByVal retTxt As String, ByVal wert As Object)
        If String.IsNullOrEmpty(retTxt) Then Return
        If wert Is Nothing Then Return
        Dim tbl As DataTable = _Loading.Tables(ST(4539))
        Dim dr As DataRow = tbl.NewRow
        dr(ST(4556)) = retTxt
        dr(ST(4563)) = wert
        tbl.Rows.Add(dr)
    End Sub


    ''' <summary>
    ''' Returns the named value from the first row in _LoadingTable that matches the filter built
    ''' around retTxt, or defval when the key is empty, the table is absent or no row matches.
    ''' </summary>
    Private Function GetVal(ByVal retTxt As String, ByVal defval As Object) As Object
        If String.IsNullOrEmpty(retTxt) Then Return defval
        If _LoadingTable IsNot Nothing Then
            Dim dr() As DataRow = _LoadingTable.Select(ST(4574) & retTxt & ST(4585))
            If dr Is Nothing OrElse dr.Length <= 0 Then Return defval
            ' If several rows match, only the first is used.
            Return dr(0)(ST(4588))
        End If
        Return defval
    End Function
    ''' <summary>
    ''' Changes a user's password through either an identity plug-in or the internal user store,
    ''' reporting the outcome as a result row; with no request body or a UserID of zero or less it
    ''' does nothing and writes no result.
    ''' </summary>
    Private Sub ChangePassword(ByVal ServerID As System.Guid, ByVal UserID As Integer, ByVal Context As HttpContext, ByVal ver As Version, ByVal clientver As Integer, ByVal HASH As String)
        WriteDebugLog(ST(4599), ST(4608))
        Dim errstring As String = ""
        If Context.Request.ContentLength > 0 AndAlso UserID > 0 Then
            Try
                ' Both values come from _LoadingTable through GetVal and default to an empty
                ' string.
                Dim Username As String = GetVal(ST(4637), "")
                Dim NewPass As String = GetVal(ST(4660), "")

                Dim TSUser As TerminalUser = TerminalUser.Create(UserID)
                If TSUser Is Nothing Then
                    WriteDebugLog(ST(4683), ST(4761))
                    Return
                End If
                ' A disabled user falls through to the result written after this If block.
                If TSUser.Enabled Then
                    ' Change is allowed only when the DisallowPasswordChange bit is clear.
                    If ((TSUser.UserFlag And TerminalUser.UserFlags.DisallowPasswordChange) <> TerminalUser.UserFlags.DisallowPasswordChange) Then
                        ' The external path is taken only when the user has a direct-auth template
                        ' and external validation is active; it always returns, whatever the
                        ' plug-in reports.
                        If Not String.IsNullOrEmpty(TSUser.UseDirectAuthTemplate) AndAlso IsExternalValidate() Then

                            ' errstring is seeded with the user's last logon domain and passed on
                            ' to ChangeUserPassword.
                            errstring = TSUser.OrginLastLogonDomain

                            Dim id = New UserProperty(TSUser)


                            ' Each known return value is mapped to one result text; any other
                            ' value writes no result row.
                            Select Case ChangeUserPassword(id, TSUser.OrginLastLogonUser, Username, NewPass, TSUser.UseDirectAuthTemplate, HASH, errstring)
                                Case IdentyInterface.ITerminalIdenty.IdentyRetrunvals.ResultSuccessful
                                    WriteDebugLog(ST(4683), ST(4694))
                                Case IdentyInterface.ITerminalIdenty.IdentyRetrunvals.PasswordExpirng
                                    WriteDebugLog(ST(4683), ST(4705))
                                Case IdentyInterface.ITerminalIdenty.IdentyRetrunvals.AccessDenied
                                    WriteDebugLog(ST(4683), ST(4728))
                                Case IdentyInterface.ITerminalIdenty.IdentyRetrunvals.CantChangedPassword
                                    WriteDebugLog(ST(4683), ST(4761))
                                Case IdentyInterface.ITerminalIdenty.IdentyRetrunvals.PasswordChanged
                                    WriteDebugLog(ST(4683), ST(4774))
                            End Select
                            Return
                        End If
                        'INTERNAL Directory Backend

                        If TSUser.Password.Equals(Username, StringComparison.Ordinal) Then
                            ' Internal store path: when the stored password matches the first
                            ' value ordinally, the second value replaces it and the user is saved.
                            TSUser.Password = NewPass
                            TSUser.Save()
                            WriteDebugLog(ST(4683), ST(4774))
                            Return
                        End If
                        ' Stored password did not match, so nothing is saved.
                        WriteDebugLog(ST(4683), ST(4728))
                        Return
                    Else
                        ' Reached when the user carries DisallowPasswordChange.
                        WriteDebugLog(ST(4683), ST(4779))
                        Return
                    End If
                End If
                WriteDebugLog(ST(4683), ST(4816))
                Return
            Catch ex As Exception
                System.Diagnostics.Trace.TraceError(ex.ToString())
                WriteDebugLog(ST(4683), ST(4761))
                Return
            End Try
            WriteDebugLog(ST(4683), ST(4694))
        End If
    End Sub
    ''' <summary>
    ''' Refreshes session locks for the software IDs in the request, silently ignoring malformed
    ''' input and any exception.
    ''' </summary>
    Private Sub Heartbeat(ByVal ServerID As System.Guid, ByVal UserID As Integer, ByVal Context As HttpContext, ByVal ver As Version, ByVal clientver As Integer, ByVal HASH As String)
        WriteDebugLog(ST(4599), ST(4841))

        If Context.Request.ContentLength > 0 Then
            Try
                Dim sids As New List(Of String)
                Dim name As String = ""
                Dim value As String = ""
                Dim mode = _version
                Select Case mode
                    Case 0
                        Dim output As Byte() = Context.Request.BinaryRead(Context.Request.ContentLength)
                        If output.Length <= 0 Then Exit Select
                        ' Version 0 expects ASCII text split on carriage return; for example a
                        ' body of "12<CR>abc" yields the name "12" and the value "abc".
                        Dim lines As String() = System.Text.Encoding.ASCII.GetString(output).Split(New Char() {ControlChars.Cr})

                        ' Any other number of parts leaves sids empty, so no lock is updated.
                        If lines.Length <> 2 Then Exit Select
                        name = lines(0).Replace(ST(4852), "")
                        value = lines(1).Replace(ST(4852), "")
                        sids.Add(name)

                    Case 1
                        Dim nbr As Integer = 0
                        ' Version 1 reads a count, then indexed entries built from the key plus
                        ' the index 0, 1, 2 and so on; duplicate IDs are added once, and the value
                        ' becomes the server ID formatted as text.
                        If Integer.TryParse(GetVal(ST(4857), ST(1395)), nbr) Then
                            For i As Integer = 0 To nbr - 1
                                name = GetVal(ST(4888) & i, ST(1395))
                                If Not sids.Contains(name) Then sids.Add(name)
                            Next
                        End If

                        value = ServerID.ToString(ST(4913))
                End Select
                Try
                    For Each sid As String In sids
                        Dim nbid As Integer = 0
                        ' IDs that do not parse as integers, or that resolve to no
                        ' TerminalAllowServerUser, are skipped.
                        If Integer.TryParse(sid, nbid) Then
                            Dim wid As TerminalAllowServerUser = TerminalAllowServerUser.Create(nbid)
                            If wid IsNot Nothing Then
                                Dim mpid As Guid = Guid.Empty
                                ' The inner Try keeps one failed lock update, such as a value that
                                ' is not a valid Guid, from stopping the remaining IDs.
                                Try
                                    Dim ok As Boolean = TerminalUserPool.UpdateLockBySessionID(New System.Guid(value))
                                Catch ex2 As Exception
                                    System.Diagnostics.Trace.TraceError(ex2.ToString())
                                End Try
                            End If
                        End If
                    Next
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Starts a session for one software ID: it writes a session-start log entry, creates a session
    ''' record when client details exist, and notifies identity plug-ins when external validation
    ''' applies.
    ''' </summary>
    Private Sub ValidateLogin(ByVal ServerID As System.Guid, ByVal UserID As Integer, ByVal Context As HttpContext, ByVal ver As Version, ByVal clientver As Integer, ByVal HASH As String)
        WriteDebugLog(ST(4599), ST(4916))
        If Context.Request.ContentLength > 0 Then
            Try
                Dim ids As String = ""
                ' Version 0 takes the whole body as the ID text; version 1 reads it through
                ' GetVal.
                Select Case _version
                    Case 0
                        Dim output As Byte() = Context.Request.BinaryRead(Context.Request.ContentLength)
                        If output.Length <= 0 Then Exit Select
                        ids = System.Text.Encoding.ASCII.GetString(output)
                    Case 1
                        ids = GetVal(ST(4888), "")
                End Select
                Dim id As Integer = 0
                ' Text that is not an integer ends the call without logging anything.
                If Integer.TryParse(ids, id) Then
                    Dim pid As TerminalAllowServerUser = TerminalAllowServerUser.Create(id)
                    If pid IsNot Nothing Then
                        If pid IsNot Nothing Then
                            Dim TSUser As TerminalUser = TerminalUser.Create(pid.UserID)
                            ' The log entry ties the user, server and software ID together and
                            ' stamps this machine's name.
                            Dim TLOG As New TerminalData.TerminalLog() With {.EventID = TerminalLog.EventIDs.SessionStart, .EventType = TerminalLog.EventTypes.Information, .SaaSServer = _ServerName, .UserID = pid.UserID, .SoftwareID = id, .ServerID = pid.ServerID, .Message = ST(4923) & ids}
                            TLOG.Save()
                            ' A session record is written only when both the client address and
                            ' the last logon user are known.
                            If Not String.IsNullOrEmpty(Context.Request.UserHostAddress) AndAlso Not String.IsNullOrEmpty(pid.LastLogonUser) Then
                                Dim SESSION As New TerminalData.TerminalSession() With {
                                .SessionAccess = id,
                                .CurrentState = TerminalSession.SessionStates.ByBackendClient,
                                .SessionClientIP = Context.Request.UserHostAddress,
                                .SessionLogonUser = pid.LastLogonUser,
                                .SessionServer = pid.ServerID,
                                .SessionUser = pid.UserID
                            }
                                SESSION.Save()
                            End If
                            ' Plug-ins are told about the session start only for pool users or
                            ' when external validation is required, and only while external
                            ' validation is active.
                            If (TSUser.UsePoolUser OrElse MustExternalValidate) AndAlso IsExternalValidate() Then
                                For Each si As ServicePlugInInfo In _IdentyConnectivity
                                    If si Is Nothing Then Continue For
                                    ' Entries whose worker does not implement ITerminalIdenty are
                                    ' skipped.
                                    Dim TERM = TryCast(si.Worker, IdentyInterface.ITerminalIdenty) : If TERM Is Nothing Then Continue For
                                    Dim Val As UserProperty = New UserProperty(TSUser)
                                    si.Worker.UserSessionStarts(Val, TSUser.ID, id, HASH)
                                    Val = Nothing
                                Next
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Exceptions are traced only; the caller receives no result row.
                System.Diagnostics.Trace.TraceError(ex.ToString())
            End Try
        End If
    End Sub
#End Region

End Class
