Imports TORBELIO.Terminal.TerminalData

Imports TORBELIO.IAM.ServicePlugin.Interfaces
Imports TORBELIO.RDPWeb.RDPInterface.Session
Imports TORBELIO.RDPWeb.RDPInterface.Pages
Imports TORBELIO.RDPWeb.RessourceData
Imports TORBELIO.Terminal.IdentyInterface
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.Configuration

''' <summary>
''' Klasse zur Behandlung der Anmeldedaten
''' </summary>
''' <remarks></remarks>
Public Class UserAuth



#Region "Members"
	''' <summary>
	''' Machine name, read once by the shared constructor. It is written as SaaSServer on the
	''' logon-attempt entry that LogOn writes and on every entry that LogDB writes.
	''' </summary>
	Private Shared _ComputerName As String = ""

	''' <summary>
	''' Setup GUID of the user to restore. While it is Guid.Empty, IsLogOn returns False at once, so
	''' it must be set before IsLogOn or LogonToken can load a user from it.
	''' </summary>
	Private _UserSetupID As Guid = Guid.Empty
	''' <summary>
	''' Interne eindeutige GUID der aktuellen Session
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Property UserSetupID() As Guid
		Get
			Return _UserSetupID
		End Get
		Set(ByVal Value As Guid)
			_UserSetupID = Value
		End Set
	End Property

	''' <summary>
	''' Pending-token marker. LogOn and IsLogOn set it to 1 after a token has been issued. Any
	''' nonzero value makes IsLogOn report False, and LogonToken sets it back to 0 once a token is
	''' accepted.
	''' </summary>
	Private _Waittoken As Integer = 0
	''' <summary>
	''' 0 = Kein Warten, 1 = Warten auf Token
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Property Waittoken() As Integer
		Get
			Return _Waittoken
		End Get
		Set(ByVal Value As Integer)
			_Waittoken = Value
		End Set
	End Property

	''' <summary>
	''' Written next to Waittoken each time a token is issued, holding the ID of the user who owes
	''' that token.
	''' </summary>
	Private _WaittokenUserID As Integer = 0
	''' <summary>
	''' UserID für die ein Waittoken erzeugt wurde
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Property WaittokenUserID() As Integer
		Get
			Return _WaittokenUserID
		End Get
		Set(ByVal Value As Integer)
			_WaittokenUserID = Value
		End Set
	End Property

	''' <summary>
	''' Instance-level veto on password changes. In LogOn it is ORed with the user's
	''' DisallowPasswordChange flag to refuse users without credentials. In IsPasswordChangeAllowed,
	''' a change is refused only when this and the user flag are both set.
	''' </summary>
	Private _DisallowPasswordChange As Boolean = False
	''' <summary>
	''' Flag zur Sperrung des Passwortwechsels nach Tokensystemen durchzuführen
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Property DisallowPasswordChange() As Boolean
		Get
			Return _DisallowPasswordChange
		End Get
		Set(ByVal Value As Boolean)
			_DisallowPasswordChange = Value
		End Set
	End Property

	''' <summary>
	''' Starts at -2. Any value of -1 or lower makes IsLogOn reload the user from UserSetupID.
	''' IsLogOn writes -1 before reloading, so a failed reload leaves -1 behind, and LogonToken's
	''' internal path requires a value above 0.
	''' </summary>
	Private _UserID As Integer = -2
	''' <summary>
	''' ID des Users der sich aktuell angemeldet hat
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Property UserID() As Integer
		Get
			Return _UserID
		End Get
		Set(ByVal Value As Integer)
			_UserID = Value
		End Set
	End Property

	''' <summary>
	''' Parameter string from the AppSettings_UserData application setting, or empty when that key
	''' is absent. It is passed unchanged to every identity and token plugin call in this class.
	''' </summary>
	Friend Property _UserData As String = ""

	Private _UserName As String = ""
	''' <summary>
	''' Authorisation Username des zurzeit angemeldeten Users
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Property UserName() As String
		Get
			Return _UserName
		End Get
		Set(ByVal Value As String)
			_UserName = Value
		End Set
	End Property

	''' <summary>
	''' Copied from the user record by IsLogOn while a token is pending. LogonToken's internal path
	''' compares the entered token against it without regard to case.
	''' </summary>
	Private _LastToken As String = ""
	''' <summary>
	''' Token Passwort des zurzeitig angemeldeten Users
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Property LastToken() As String
		Get
			Return _LastToken
		End Get
		Set(ByVal Value As String)
			_LastToken = Value
		End Set
	End Property

	''' <summary>
	''' Starts as the construction time. IsLogOn overwrites it with the user's DateToken while a
	''' token is pending.
	''' </summary>
	Private _Datetoke As DateTime = DateTime.Now
	''' <summary>
	''' Datum Passwort-Token erzeugt
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Property Datetoke() As DateTime
		Get
			Return _Datetoke
		End Get
		Set(ByVal Value As DateTime)
			_Datetoke = Value
		End Set
	End Property

	''' <summary>
	''' Domain reported by the identity plugin that accepted the credentials. It stays empty when
	''' the local password check was used, and LogOn and IsLogOn copy it into the web session.
	''' </summary>
	Private _LogonDomain As String = ""
	''' <summary>
	''' Angemeldete Domain
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Property LogonDomain() As String
		Get
			Return _LogonDomain
		End Get
		Set(ByVal Value As String)
			_LogonDomain = Value
		End Set
	End Property

	''' <summary>
	''' Localized reason, only meaningful after a method has returned False. LogOn resets
	''' LogonDeniedCode at the start of an attempt but never clears this text, so an old text can
	''' remain after a later success.
	''' </summary>
	Private _LogonDeniedText As String = ""
	''' <summary>
	''' Text der den Grund der Ablehnung der Anmeldung angibt (LogOn Rückgabewert false)
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Property LogonDeniedText() As String
		Get
			Return _LogonDeniedText
		End Get
		Set(ByVal Value As String)
			_LogonDeniedText = Value
		End Set
	End Property

	''' <summary>
	''' Numeric reason for the last refusal. In LogOn: 1 unknown user or failed template check, 2
	''' wrong or missing password, 3 disabled, 4 logon count reached, 5–9 date, time and weekend
	''' windows, 10 and 14 locked, 11 no credentials, 12 token not issued, 13 internal token not
	''' saved, 20–23 server-list or license refusals. LogonToken reuses 12–14 for its own outcomes.
	''' </summary>
	Private _LogonDeniedCode As Integer = 0
	''' <summary>
	''' Text der den Grund der Ablehnung der Anmeldung angibt (LogOn Rückgabewert false)
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Property LogonDeniedCode() As Integer
		Get
			Return _LogonDeniedCode
		End Get
		Set(ByVal Value As Integer)
			_LogonDeniedCode = Value
		End Set
	End Property

	''' <summary>
	''' Token plugin wrapper chosen by the user's TokenSystem GUID. IsLogOn fills it only while it
	''' is Nothing, whereas LogOn and LogonToken replace it each time they look a plugin up.
	''' </summary>
	Private _CurrentTokenWorker As TokenClass = Nothing
	''' <summary>
	''' Aktueller Tokenworker
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Property CurrentTokenWorker() As TokenClass
		Get
			Return Me._CurrentTokenWorker
		End Get
		Set(ByVal Value As TokenClass)
			Me._CurrentTokenWorker = Value
		End Set
	End Property

	Private _UserFullName As String = ""
	''' <summary>
	''' Vollständiger Anmeldename
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Property UserFullName() As String
		Get
			Return _UserFullName
		End Get
		Set(ByVal Value As String)
			_UserFullName = Value
		End Set
	End Property


	''' <summary>
	''' Record of the restored or authenticated user. IsLogOn assigns it from the setup ID, and the
	''' result may be Nothing. LogOn assigns it only when the attempt ends without a denial code,
	''' and the two flag-check functions at the end read it.
	''' </summary>
	Private _LogonUserData As TerminalUser
	''' <summary>
	''' Benutzerdatenstruktur des angemeldeten Users
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Property LogonUserData() As TerminalUser
		Get
			Return _LogonUserData
		End Get
		Set(ByVal Value As TerminalUser)
			_LogonUserData = Value
		End Set
	End Property

	''' <summary>
	''' The identity plugin that last returned ResultSuccessful in ValidateUser or ValidateUserMust.
	''' GetAuthUserID reads from it, so the user ID is only available after a successful validation
	''' on this instance.
	''' </summary>
	Private _AuthExternInterface As ITerminalIdenty
	''' <summary>
	''' Identity plugin wrappers, created lazily by IsExternalValidate. LogOn always calls
	''' IsExternalValidate before either validation method walks this list. If the list were still
	''' Nothing, the loop would throw and the catch would return ResultError.
	''' </summary>
	Private _Authworker As List(Of AuthClass)
	''' <summary>
	''' Token plugin wrappers, keyed by the ID each plugin reports after Init. The dictionary is
	''' built lazily by IsExternalToken and looked up through the GUID parsed from a user's
	''' TokenSystem string.
	''' </summary>
	Private _tokenworker As Dictionary(Of Guid, TokenClass)

	Private _currentSession As IWebSessionItem
	''' <summary>
	''' Current Websession Object
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend ReadOnly Property CurrentSession() As IWebSessionItem
		Get
			' The web session object is fetched on first use and then cached for the lifetime of
			' this UserAuth instance.
			If Me._currentSession Is Nothing Then
				Me._currentSession = WebGlobalASA.GetSessionObj()
			End If

			Return Me._currentSession
		End Get
	End Property
#End Region

#Region "Functions"
	Shared Sub New()
		' A shared constructor runs once per application domain, so every instance shares this
		' value.
		_ComputerName = Environment.MachineName
	End Sub

	Friend Sub New()
		' When the setting is missing, _UserData keeps its empty default.
		If WebConfigurationManager.AppSettings("AppSettings_UserData") IsNot Nothing Then
			_UserData = WebConfigurationManager.AppSettings("AppSettings_UserData")
		End If
	End Sub

	''' <summary>
	''' Initialisiert Objekte
	''' </summary>
	''' <remarks></remarks>
	Friend Function IsLogOn() As Boolean
		' Without a setup ID there is no user to restore.
		If UserSetupID.Equals(Guid.Empty) = True Then
			Return False
		End If

		' A user is already loaded, so the only question is whether a token is still owed. For
		' example, UserID 7 with Waittoken 1 gives False until LogonToken succeeds.
		If UserID > -1 Then
			If Waittoken = 0 Then
				Return True
			Else
				Return False
			End If
		Else
			' These are cleared before the reload, so a failed lookup leaves an empty name and
			' UserID -1 instead of stale data.
			UserName = ""
			UserID = -1
			UserFullName = ""

			LogonUserData = TerminalUser.CreateBySetupID(UserSetupID)
			' Only enabled and unlocked users are restored. Any other case, including a Nothing
			' record, falls through to the final Return False.
			If LogonUserData IsNot Nothing AndAlso LogonUserData.Enabled = True AndAlso LogonUserData.UserIsLocked = False Then
				UserName = LogonUserData.NumberUser
				UserID = LogonUserData.ID
				WaittokenUserID = UserID
				UserFullName = LogonUserData.NameNumberUser

				' A session that holds no user yet is seeded from the stored record. It gets a new
				' InternalSessionID in GUID form, which the token plugins later receive as a Guid,
				' and the stored password is copied for later token validation.
				If CurrentSession.LogonUserID = 0 Then
					CurrentSession.InternalSessionID = Guid.NewGuid().ToString("")
					CurrentSession.LogonUserID = LogonUserData.ID
					CurrentSession.LogonSetupID = LogonUserData.SetupID
					CurrentSession.LogonDomain = LogonDomain
					CurrentSession.LogonUser = UserName
					CurrentSession.LogonPassword = LogonUserData.Password
					CurrentSession.WaitForToken = Waittoken
				End If

				If LogonUserData.NeedToken = True Then
					' A token is requested again only when the user has a token system and no
					' worker is cached yet. The session must also still record a pending token and
					' a matching plugin must be loaded, so a session that already finished token
					' entry gets no new token.
					If Not String.IsNullOrEmpty(LogonUserData.TokenSystem) AndAlso CurrentTokenWorker Is Nothing Then
						If CurrentSession.WaitForToken <> 0 AndAlso HasExternalToken(LogonUserData.TokenSystem) = True Then
							CurrentTokenWorker = GetExternalToken(LogonUserData.TokenSystem)
							If CurrentTokenWorker IsNot Nothing Then
								Dim mapper As New UserPropertyMapper(LogonUserData)
								' InternalSessionID must parse as a GUID. Unlike LogOn, an empty
								' password is passed here because only the stored record is
								' available.
								If CurrentTokenWorker.Worker.GenerateToken(New Guid(CurrentSession.InternalSessionID), mapper, LogonUserData.WebID, UserName, "", _UserData) = True Then
									Me.Waittoken = 1
									Me.WaittokenUserID = Me.UserID
									Try
										Dim l As New TerminalLog()

										l.UserID = Me.UserID
										l.Message = "IVerifyPassword_Info_PasswordTokenCandidated" & HttpContext.Current.Request.ServerVariables("REMOTE_ADDR") & " - " & UserName & " / " & CurrentTokenWorker.Name
										l.Save()
									Catch ex As Exception
										LogDB(-1005, ex.ToString())
									End Try

								Else
									Try
										Dim l As New TerminalLog()

										l.UserID = Me.UserID
										l.Message = "IVerifyPassword_Error_PasswordTokenNotCandidated" & HttpContext.Current.Request.ServerVariables("REMOTE_ADDR") & " - " & UserName & " / " & CurrentTokenWorker.Name
										l.Save()
									Catch ex As Exception
										LogDB(-1006, ex.ToString())
									End Try

									' Only the denial text and code are set in this branch. The
									' result further down still depends on Waittoken alone.
									LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info")
									LogonDeniedCode = 12
								End If

								mapper = Nothing
							Else
								Try
									Dim l As New TerminalLog()

									l.UserID = Me.UserID
									l.Message = "IVerifyPassword_Error_PasswordWorkerTokeNotInit" & HttpContext.Current.Request.ServerVariables("REMOTE_ADDR") & " - " & UserName & " / " & CurrentTokenWorker.Name
									l.Save()
								Catch ex As Exception
									LogDB(-1006, ex.ToString())
								End Try

								LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info")
								LogonDeniedCode = 12
							End If
						End If
					End If
				End If

				' While a token is pending, the stored token and its date are cached. LogonToken
				' can then check an internally mailed token against LastToken without reloading
				' the user.
				If Waittoken <> 0 Then
					Datetoke = LogonUserData.DateToken
					LastToken = LogonUserData.LastToken

					Return False
				End If

				Return True
			End If
			Return False
		End If
	End Function

	''' <summary>
	''' Anmelden eines Users gegen Domain / Benutzer / Passwort
	''' </summary>
	''' <param name="Context">Webkontext für die Verbindung</param>
	''' <param name="UserName">Authorisation Username des zurzeitig anzumeldenden Users</param>
	''' <param name="Password">Passwort zur Anmeldung</param>
	''' <param name="Store">Flag ob die Anmeldedaten gespeichert werden sollen</param>
	''' <param name="MaxRetry">Anzahl der maximalen Anmeldeversuche</param>
	''' <param name="LockTime">Dauer der Sperrung eines Users nach Überschreitung der Maximalen anmeldeversuche</param>
	''' <returns>Erfolg der Authentifizierung</returns>
	''' <remarks>Benötigte Sessionvariablen:InternalSessionIDa.ID des angemeldeten Users 
	''' Rückgabewerte im Falle eines False Wertes:
	''' LogonDeniedText: Fehlertext
	''' LogonDeniedCode: Fehlercode</remarks>
	Friend Function LogOn(ByVal Context As HttpContext, ByVal UserName As String, ByVal Password As String, ByVal Store As Boolean, ByVal MaxRetry As Integer, ByVal LockTime As Integer) As Boolean
		' Installations that are neither IAM nor their own system must first pass a check of the
		' stored ServerSaaSListe object for this SystemID. This happens before any user is
		' examined, and failures return codes 20–22.
		If VELDATECMasterPage.TermSettings.IsIAM = False Then
			If VELDATECMasterPage.TermSettings.IsOwnSys = False Then
				Trace.WriteLine("# ServerSite in Ordung 1-1.60")
				Dim TCom As TerminalCom = TerminalCom.Create("ServerSaaSListe", VELDATECMasterPage.TermSettings.SystemID)

				If TCom IsNot Nothing Then
					Trace.WriteLine("# Com Object SaaSServerListe erzeugt")
					Dim ScopesList As New TransferSystem

					' If the stored stream cannot be read into the list, the attempt is refused
					' with code 21.
					If ScopesList.SetStreamData(TCom.Data) Then
						Trace.WriteLine("# Daten einlesen in Liste OK " + ScopesList.ToString())

						' More than 38 entries switch DoRun off and save the list back. The check
						' below then refuses the logon with code 20. For example, 39 entries give
						' DoRun False, and the saved data keeps that value.
						If ScopesList.Data.Count > 38 Then
							ScopesList.DoRun = False
							TCom.Data = ScopesList.GetStreamData()
							TCom.Save()
						End If

						' Only the Else branch acts: logon continues when DoRun is True, and
						' otherwise it is refused with code 20.
						If VELDATECMasterPage.TermSettings.SystemID = VELDATECMasterPage.TermSettings.SystemID AndAlso ScopesList.DoRun = True Then
						Else
							LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info") + "ALicneseError"
							LogonDeniedCode = 20

							Return False
						End If
					Else
						LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info") + "ALogin_LoginFailed_Info2"
						LogonDeniedCode = 21
						Trace.WriteLine("# Daten einlesen in Liste Error")
						Return False
					End If
				Else
					Trace.WriteLine("# keine Com Object SaaSServerListe erzeugen")
					LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info") + "ALogin_LoginFailed_Info3"
					LogonDeniedCode = 22
					Return False
				End If
			End If
		Else
			' In IAM mode, the runtime license settings are reapplied whenever the stored key
			' differs from the one set here. They are a 30-day trial, license counting, and no
			' stored user.
			If Not TORBELIO.Licensing.Runtime.License.LicenseKey = "YOUR-LICENSE-KEY" Then
				TORBELIO.Licensing.Runtime.License.StoreUser = False
				TORBELIO.Licensing.Runtime.License.LicenseKey = "YOUR-LICENSE-KEY"
				TORBELIO.Licensing.Runtime.License.TrialTimeOutDays = 30
				TORBELIO.Licensing.Runtime.License.HasLicenseCount = True
			End If

			' An unlicensed installation is refused with code 23 only once its trial has timed
			' out. During the trial, logon continues.
			If Not TORBELIO.Licensing.Runtime.License.IsLicense() Then
				If TORBELIO.Licensing.Runtime.License.IsTimeOut() Then
					Trace.WriteLine("# keine Com Object SaaSServerListe erzeugen")
					LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info") + "ALicneseError"
					LogonDeniedCode = 23
					Return False
				End If
			End If

			Dim m_Usercount As Integer = TerminalUser.GetList().Count
			Dim m_Lizenzen As Integer = 0

			If TORBELIO.Licensing.Runtime.License.IsLicense() Then
				m_Lizenzen = TORBELIO.Licensing.Runtime.License.CountLicense()
			End If
		End If

		' The session is cleared before any credential check. As a result, even a failed attempt
		' drops an earlier logon held in the same session.
		CurrentSession.Clear(Context.Request)

		' An empty user name skips every step and reaches the final Return False. In that case
		' LogonDeniedCode keeps whatever value an earlier call left.
		If String.IsNullOrEmpty(UserName) = False Then
			Dim Domain As String = ""

			'Wartezeit auf Token Null und reset
			Waittoken = 0
			' The code is reset so that the session-writing step at the end sees 0 unless a later
			' check sets a refusal.
			LogonDeniedCode = 0

			' A failure to write the attempt log is recorded through LogDB with -1001 and never
			' stops the logon.
			Try
				Dim l As New TerminalLog()

				l.EventID = TerminalLog.EventIDs.SD_Auth
				l.EventType = TerminalLog.EventTypes.Information
				l.SaaSServer = _ComputerName
				l.UserID = 0
				l.Message = "IVerifyPassword_Info_Try" & Context.Request.ServerVariables("REMOTE_ADDR") & " - " & UserName
				l.Save()

			Catch ex As Exception
				LogDB(-1001, ex.ToString())
			End Try

			Dim UsePassword As String = ""
			' Strips a domain prefix for the local lookup. For example, "CORP\jdoe" gives
			' MatchUser "jdoe" and Domain "CORP". The external providers, the token plugins and
			' the session still receive the full UserName.
			Dim MatchUser As String = GetMatchUserName(UserName, Domain)

			Dim CurrentUser As TerminalUser = Nothing
			Dim UserCreated As Boolean = False

			' When any configured provider is marked Must and the plugins load, those providers
			' try the credentials first. If one succeeds and reports a user ID above 0, the user
			' is created from that ID and the local password check is skipped. Every other outcome
			' falls back to a lookup by name.
			If MustExternalValidate = True Then
				If IsExternalValidate() Then
					' When Password is Nothing, CurrentUser stays Nothing and the attempt ends
					' with code 1.
					If Password IsNot Nothing Then
						UsePassword = Password

						Select Case ValidateUserMust(UserName, UsePassword, _UserData, Domain)
							Case Is = ITerminalIdenty.IdentyRetrunvals.ResultSuccessful
								' Reads the ID from the provider that ValidateUserMust just
								' stored. An ID of 0 or lower leaves CurrentUser Nothing, which
								' ends in code 1.
								Dim UserID As Integer = GetAuthUserID()

								If UserID > 0 Then
									CurrentUser = TerminalUser.Create(UserID)
									UserCreated = True

									LogonDomain = Domain
								End If
							Case Else
								CurrentUser = TerminalUser.GetByName(MatchUser)
						End Select
					End If
				Else
					CurrentUser = TerminalUser.GetByName(MatchUser)
				End If
			Else
				CurrentUser = TerminalUser.GetByName(MatchUser)
			End If

			If CurrentUser IsNot Nothing Then
				' UserCreated means a Must provider has already verified the password, so the
				' password checks below are skipped for that user.
				If UserCreated = False Then
					If Password IsNot Nothing Then
						UsePassword = Password

						Trace.WriteLine("# IsExternalValidate Defined")

						' A user with a direct-auth template is checked only against the provider
						' whose Name equals that template, and failure gives code 1. Because
						' AndAlso short-circuits, the plugins are loaded here only for such users.
						If String.IsNullOrEmpty(CurrentUser.UseDirectAuthTemplate) = False AndAlso IsExternalValidate() Then
							Select Case ValidateUser(UserName, UsePassword, CurrentUser.UseDirectAuthTemplate, _UserData, Domain)
								Case Is = ITerminalIdenty.IdentyRetrunvals.ResultSuccessful
									LogonDomain = Domain
								Case Else
									LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info1")
									LogonDeniedCode = 1
									Return False
							End Select
						Else
							' When the request carries no client address, the local check receives
							' this placeholder. The check also receives MaxRetry and LockTime, and
							' its result values are mapped to codes 2, 3, 11 and 10.
							Dim HostAddress As String = "0.0.0.0"

							If Context IsNot Nothing AndAlso Context.Request IsNot Nothing AndAlso String.IsNullOrEmpty(Context.Request.UserHostAddress) = False Then
								HostAddress = Context.Request.UserHostAddress
							End If

							Select Case TerminalUser.LogonUser(CurrentUser, UsePassword, MaxRetry, LockTime, HostAddress, "")
								Case TerminalUser.LogonReturns.WrongUserOrPassword
									LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info1")
									LogonDeniedCode = 2
									Return False
								Case TerminalUser.LogonReturns.UserDisabled
									LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info")
									LogonDeniedCode = 3
									Return False
								Case TerminalUser.LogonReturns.NoCredentials
									LogonDeniedText = SR.GetString("IVerifyPassword_Error_NoCredentials")
									LogonDeniedCode = 11
									Return False
								Case TerminalUser.LogonReturns.UserLocked
									LogonDeniedText = SR.GetString("IVerifyPassword_Error_UserLockedTime", "")
									LogonDeniedCode = 10
									Return False
								' OK, and any value not listed in the cases, falls through to the
								' account rules below.
								Case TerminalUser.LogonReturns.OK
							End Select
						End If
					Else
					LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info1")
					LogonDeniedCode = 2
					Return False
					End If
				End If

				' The account rules from here on apply to every user, however the password was
				' checked. A user flagged as having no credentials is refused with code 11 when
				' password changes are disallowed by this instance or by the user's own flag.
				If (CurrentUser.UserFlag And TerminalUser.UserFlags.UserNoCredentials) = TerminalUser.UserFlags.UserNoCredentials AndAlso (DisallowPasswordChange = True OrElse (CurrentUser.UserFlag And TerminalUser.UserFlags.DisallowPasswordChange) = TerminalUser.UserFlags.DisallowPasswordChange) Then
					LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info3")
					LogonDeniedCode = 11

					Return False
				End If

				If CurrentUser.Enabled = False Then
					LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info")
					LogonDeniedCode = 3
					Return False
				End If

				If CurrentUser.UserIsLocked = True Then
					LogonDeniedText = SR.GetString("IVerifyPassword_Error_UserLocked")
					LogonDeniedCode = 14
					Return False
				End If

				' A MaxLogonCount of -1 disables the limit. For example, MaxLogonCount 5 with
				' LogonCounter 5 is refused with code 4, and the loaded user object is also marked
				' disabled.
				If CurrentUser.MaxLogonCount > -1 AndAlso CurrentUser.LogonCounter >= CurrentUser.MaxLogonCount Then
					LogonDeniedText = SR.GetString("IVerifyPassword_Error_PasswordCounter", CurrentUser.MaxLogonCount.ToString())
					LogonDeniedCode = 4

					CurrentUser.Enabled = False
					Return False
				End If

				' The comparison binds before "= False", so a StartAtDate equal to or later than
				' now is refused. For example, a start date of tomorrow gives code 5.
				If CurrentUser.StartAtDate < DateTime.Now = False Then
					LogonDeniedText = SR.GetString("IVerifyPassword_Error_PasswordNotValidBefore", CurrentUser.StartAtDate.ToShortDateString())
					LogonDeniedCode = 5

					Return False
				End If

				' The logon is refused once the current time is equal to or after EndAtDate.
				If Date.Now < CurrentUser.EndAtDate = False Then
					LogonDeniedText = SR.GetString("IVerifyPassword_Error_PasswordNotValidAfter", CurrentUser.EndAtDate.ToShortDateString())
					LogonDeniedCode = 6

					Return False
				End If

				' The start time has 0 seconds and the test is strict. With a start of 08:00,
				' exactly 08:00:00 is refused and 08:00:01 passes.
				If New TimeSpan(CurrentUser.DayStartHour, CurrentUser.DayStartMinute, 0) < Date.Now.TimeOfDay = False Then
					LogonDeniedText = SR.GetString("IVerifyPassword_Error_PasswordNotValidBeforeTime", CurrentUser.DayStartHour.ToString("00"), CurrentUser.DayStartMinute.ToString("00"))
					LogonDeniedCode = 7

					Return False
				End If

				' The end time includes second 59, which keeps nearly the whole end minute usable.
				' With an end of 17:30, 17:30:58.9 passes and 17:30:59 is refused with code 8.
				Dim TEnd As New TimeSpan(CurrentUser.DayEndHour, CurrentUser.DayEndMinute, 59)

				If Date.Now.TimeOfDay < TEnd = False Then
					LogonDeniedText = SR.GetString("IVerifyPassword_Error_PasswordNotValidAfterTime", CurrentUser.DayEndHour.ToString("00"), CurrentUser.DayEndMinute.ToString("00"))
					LogonDeniedCode = 8

					Return False
				End If

				' Users flagged with NoWeekEnd are refused on Saturday and Sunday by local server
				' time.
				If CurrentUser.NoWeekEnd = True AndAlso (Date.Now.DayOfWeek = DayOfWeek.Saturday Or Date.Now.DayOfWeek = DayOfWeek.Sunday) Then
					LogonDeniedText = SR.GetString("IVerifyPassword_Error_PasswordNotValidWeekend")
					LogonDeniedCode = 9

					Return False
				End If

				'Sessions ID erzeugen
				Dim uid As Guid = SessionServer.NewSessionID()

				' A user who needs a token gets one from the external plugin named by TokenSystem
				' when that plugin is loaded. Otherwise an internal token is saved and mailed. Any
				' failure returns False before the session is written. Success still returns True
				' with Waittoken 1, so callers must check Waittoken or IsLogOn.
				If CurrentUser.NeedToken = True Then
					If HasExternalToken(CurrentUser.TokenSystem) = True Then
						CurrentTokenWorker = GetExternalToken(CurrentUser.TokenSystem)

						If CurrentTokenWorker IsNot Nothing Then
							Dim mapper As New UserPropertyMapper(CurrentUser)

							' uid is the same value that is later stored as InternalSessionID.
							' LogonToken therefore passes the same GUID to ValidateToken.
							If CurrentTokenWorker.Worker.GenerateToken(uid, mapper, CurrentUser.WebID, UserName, UsePassword, _UserData) = True Then
								Me.Waittoken = 1
								Me.WaittokenUserID = CurrentUser.ID
								Try
									Dim l As New TerminalLog()

									l.UserID = CurrentUser.ID
									l.Message = "IVerifyPassword_Info_PasswordTokenCandidated" & Context.Request.ServerVariables("REMOTE_ADDR") & " - " & UserName & " / " & CurrentTokenWorker.Name
									l.Save()
								Catch ex As Exception
									LogDB(-1005, ex.ToString())
								End Try

							Else
								Try
									Dim l As New TerminalLog()

									l.UserID = CurrentUser.ID
									l.Message = "IVerifyPassword_Error_PasswordTokenNotCandidated" & Context.Request.ServerVariables("REMOTE_ADDR") & " - " & UserName & " / " & CurrentTokenWorker.Name
									l.Save()
								Catch ex As Exception
									LogDB(-1006, ex.ToString())
								End Try

								LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info")
								LogonDeniedCode = 12
								Return False
							End If

							mapper = Nothing
						Else
							Try
								Dim l As New TerminalLog()

								l.UserID = CurrentUser.ID
								l.Message = "IVerifyPassword_Error_PasswordWorkerTokeNotInit" & Context.Request.ServerVariables("REMOTE_ADDR") & " - " & UserName & " / " & CurrentTokenWorker.Name
								l.Save()
							Catch ex As Exception
								LogDB(-1006, ex.ToString())
							End Try

							LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info")
							LogonDeniedCode = 12
							Return False
						End If

					Else
						' ToString("") gives the 36-character hyphenated form, which is then
						' uppercased. TokenLength 6 yields six hex digits, lengths above 8 include
						' the first hyphen, and a length above 36 makes Substring throw outside
						' any Try.
						Dim TokenID As String = Guid.NewGuid().ToString("").ToUpper.Substring(0, VELDATECMasterPage.TermSettings.TokenLength)
						' The token is saved before it is mailed, so the user never receives a
						' token that was not stored. A failed save gives code 13, and a failed
						' mail gives code 12.
						If CurrentUser.SaveToken(TokenID) = True Then
							If SendInternalTokenMail(CurrentUser, TokenID) = True Then
								Me.Waittoken = 1
								Me.WaittokenUserID = CurrentUser.ID
								Try
									Dim l As New TerminalLog()
									l.UserID = CurrentUser.ID
									l.Message = "IVerifyPassword_Info_PasswordTokenCandidated" & Context.Request.ServerVariables("REMOTE_ADDR") & " - " & UserName
									l.Save()
								Catch ex As Exception
									LogDB(-1005, ex.ToString())
								End Try

							Else
								Try
									Dim l As New TerminalLog()
									l.UserID = CurrentUser.ID
									l.Message = "IVerifyPassword_Error_PasswordMailTokenMissing" & Context.Request.ServerVariables("REMOTE_ADDR") & " - " & UserName
									l.Save()
								Catch ex As Exception
									LogDB(-1006, ex.ToString())
								End Try

								LogonDeniedText = SR.GetString("IVerifyPassword_Error_PasswordMailTokenMissing2")
								LogonDeniedCode = 12

								Return False
							End If

						Else
							Try
								Dim l As New TerminalLog()
								l.UserID = CurrentUser.ID
								l.Message = "IVerifyPassword_Error_PasswordNoTokenGenerated" & Context.Request.ServerVariables("REMOTE_ADDR") & " - " & UserName
								l.Save()
							Catch ex As Exception
								LogDB(-1007, ex.ToString())
							End Try

							LogonDeniedText = SR.GetString("IVerifyPassword_Error_PasswordTokenNotGenerated")
							LogonDeniedCode = 13

							Return False
						End If
					End If
				End If

				' The session and cookie are written only when no refusal code was set. They
				' record the new session GUID, the user IDs, the domain, the raw user name and the
				' password, which LogonToken later hands to the token plugin.
				If LogonDeniedCode = 0 AndAlso CurrentUser IsNot Nothing Then
					Dim info As New CookieRealData(Context)
					info.Data.UserID = CurrentUser.SetupID.ToString("")
					CurrentSession.InternalSessionID = uid.ToString("")
					CurrentSession.LogonUserID = CurrentUser.ID
					CurrentSession.LogonSetupID = CurrentUser.SetupID
					CurrentSession.LogonDomain = LogonDomain
					CurrentSession.LogonUser = UserName
					CurrentSession.LogonPassword = Password
					CurrentSession.WaitForToken = Waittoken

					' Store selects a cookie lifetime of 1 instead of 0 for the saved user setup
					' ID.
					If Store = True Then
						info.Data.CookieLiveTime = 1
					Else
						info.Data.CookieLiveTime = 0
					End If

					info.Data.LanguageID = CurrentSession.LCID
					info.Save()

					LogonUserData = CurrentUser
				End If

				' True here also covers the case where a token is still pending.
				Return True
			Else
				' No user was found by name or created from an external ID.
				LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info1")
				LogonDeniedCode = 1
				Return False
			End If
		End If

		' Reached only when the user name was empty.
		Return False
	End Function

	''' <summary>
	''' Anmelden eines Users mittels Token
	''' </summary>
	''' <param name="Context">Webkontext der Session</param>
	''' <param name="Token">Token das zur Anmeldung angewendet werden soll</param>
	''' <returns>Erfolg der Authentifizierung</returns>
	''' <remarks>Rückgabewerte im Falle eines False Wertes:
	''' LogonDeniedText: Fehlertext
	''' LogonDeniedCode: Fehlercode</remarks>
	Public Function LogonToken(ByVal Context As HttpContext, ByVal Token As String) As Boolean
		If String.IsNullOrEmpty(Token) = False Then
			' Called for its side effects: it loads LogonUserData, UserID and LastToken from the
			' setup ID. Its return value is ignored.
			IsLogOn()

			If LogonUserData IsNot Nothing Then
				' The external path needs a loaded plugin for the user's TokenSystem and a session
				' that is still waiting. Without both, only the internal comparison below is
				' tried.
				If HasExternalToken(LogonUserData.TokenSystem) = True AndAlso CurrentSession.WaitForToken <> 0 Then
					CurrentTokenWorker = GetExternalToken(LogonUserData.TokenSystem)

					If CurrentTokenWorker IsNot Nothing Then
						Dim mapper As New UserPropertyMapper(LogonUserData)
						' The session ID, user name and password that LogOn stored are passed
						' along with the entered token.
						Dim retToken As ITerminalTokenValidation.TokenRetrunvals = CurrentTokenWorker.Worker.ValidateToken(New Guid(CurrentSession.InternalSessionID), mapper, LogonUserData.WebID, CurrentSession.LogonUser, CurrentSession.LogonPassword, Token, _UserData)
						mapper = Nothing
						' A result that matches none of the three cases leaves the Select and ends
						' at the final Return False without setting a code.
						Select Case retToken
							Case ITerminalTokenValidation.TokenRetrunvals.ResultSuccessful
								LogonDeniedCode = 0
								' Both pending flags are cleared, so later IsLogOn calls return
								' True.
								CurrentSession.WaitForToken = 0
								Waittoken = 0
								Return True
							Case ITerminalTokenValidation.TokenRetrunvals.ResultToken
								LogonDeniedText = SR.GetString("SD_Proc_AuthenticationToken")
								LogonDeniedCode = 13
								Try
									Dim l As New TerminalLog()

									l.UserID = LogonUserData.ID
									l.Message = "SD_Proc_AuthenticationToken" & Context.Request.ServerVariables("REMOTE_ADDR") & " - " & CurrentSession.LogonUser & " / " & CurrentTokenWorker.Name
									l.Save()
								Catch ex As Exception
									LogDB(-1003, ex.ToString())
								End Try

								Return False
							Case ITerminalTokenValidation.TokenRetrunvals.ResultError
								LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info")
								LogonDeniedCode = 14
								Try
									Dim l As New TerminalLog()

									l.UserID = LogonUserData.ID
									l.Message = "SD_Proc_AuthenticationTokenError" & Context.Request.ServerVariables("REMOTE_ADDR") & " - " & CurrentSession.LogonUser & " / " & CurrentTokenWorker.Name
									l.Save()
								Catch ex As Exception
									LogDB(-1003, ex.ToString())
								End Try

								Return False
						End Select
					End If
				Else
					' An internal token is accepted only when its length equals TokenLength,
					' LastToken is known and UserID is above 0. For example, with TokenLength 6,
					' the entry "3f2504" matches a stored "3F2504". A wrong length returns False
					' without a new code.
					If Token.Length = VELDATECMasterPage.TermSettings.TokenLength Then
						If String.IsNullOrEmpty(LastToken) = False AndAlso UserID > 0 Then
							Try
								Dim l As New TerminalLog()

								l.UserID = UserID
								l.Message = "IVerifyPassword_Info_PasswordTokenCandidated" & Context.Request.ServerVariables("REMOTE_ADDR") & " - " & UserName
								l.Save()
							Catch ex As Exception
								LogDB(-1008, ex.ToString())
							End Try

							If LastToken.Equals(Token, StringComparison.OrdinalIgnoreCase) = True Then
								LogonDeniedCode = 0
								CurrentSession.WaitForToken = 0
								Waittoken = 0

								Return True
							Else
								LogonDeniedText = SR.GetString("SD_Proc_AuthenticationToken")
								LogonDeniedCode = 14

								Return False
							End If
						End If
					End If
				End If
			Else
				' No user could be restored from the setup ID.
				LogonDeniedText = SR.GetString("ALogin_LoginFailed_Info")
				LogonDeniedCode = 13

				Return False
			End If
		Else
			' An empty or missing token is logged and refused with code 12.
			Try
				Dim l As New TerminalLog()
				l.UserID = UserID
				l.Message = "IVerifyPassword_Error_Empty" & Context.Request.ServerVariables("REMOTE_ADDR") & " - " & UserName
				l.Save()
			Catch ex As Exception
				LogDB(-1009, ex.ToString())
			End Try

			LogonDeniedText = SR.GetString("SD_Proc_AuthenticationToken")
			LogonDeniedCode = 12
		End If
		Return False
	End Function

	''' <summary>
	''' Holt die Userid des zurzeit angemeldeten Users
	''' </summary>
	''' <returns>ID des angemeldeten Users oder -1</returns>
	''' <remarks></remarks>
	Public Function GetAuthUserID() As Integer
		Try
			' Returns -1 until a validation on this instance has succeeded, and also when the
			' plugin throws.
			If _AuthExternInterface IsNot Nothing Then
				Return _AuthExternInterface.CurrentUserID
			Else
				Return -1
			End If
		Catch
			Return -1
		End Try
	End Function

	''' <summary>
	''' Benutzeranmeldung validieren
	''' </summary>
	''' <param name="UserName">Anmelde Username</param>
	''' <param name="Password">Anmelde Passwort</param>
	''' <param name="AuthProvider">Name der Provider der für die Authentifizierung verwendet werden soll</param>
	''' <param name="UserData">Userdata(Parameterstring) die Weitergereicht werden sollen</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ValidateUser(ByVal UserName As String, ByVal Password As String, ByVal AuthProvider As String, ByVal UserData As String, ByRef Domain As String) As ITerminalIdenty.IdentyRetrunvals
		' Providers are tried in load order, and only those whose Name equals AuthProvider are
		' used. The first success records that provider and its domain. Otherwise the result of
		' the last tried provider is returned, or ResultError when no provider matched, and Domain
		' is left unchanged.
		Try
			Dim rID As ITerminalIdenty.IdentyRetrunvals = ITerminalIdenty.IdentyRetrunvals.ResultError

			For Each auth As AuthClass In _Authworker
				If auth.Worker IsNot Nothing AndAlso auth.Name = AuthProvider Then
					Dim Userpropertymapper As New UserPropertyMapper()
					rID = auth.Worker.ValidateUser(Userpropertymapper, UserName, Password, UserData)
					Userpropertymapper = Nothing

					If rID = ITerminalIdenty.IdentyRetrunvals.ResultSuccessful Then
						Domain = auth.Worker.UsedDomainName
						_AuthExternInterface = auth.Worker
						Exit For
					End If
				End If
			Next

			Return rID
		Catch
			Return ITerminalIdenty.IdentyRetrunvals.ResultError
		End Try
	End Function

	''' <summary>
	''' Ermittelt ob überhaupt eine externe Validierung zurVerfügung steht
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function IsExternalValidate() As Boolean
		Dim BackValue As Boolean = False
		Dim Aclass As ITerminalIdenty = Nothing

		Try
			' The first call builds the list from every configured DLL. Each type implementing
			' ITerminalIdenty is created and initialised with its AuthClass as settings host and a
			' new DataHandlerMapper.
			If _Authworker Is Nothing Then
				_Authworker = New List(Of AuthClass)

				For Each vl As TermSettings.ExternalValidate In VELDATECMasterPage.TermSettings.ExternalValidateItems
					'User validieren
					Dim loadedAssembly As [Assembly] = [Assembly].Load(File.ReadAllBytes(vl.ExternalValidationDll))

					If loadedAssembly IsNot Nothing Then
						Dim IdentyTypes() As Type = loadedAssembly.GetTypes()

						For i As Integer = 0 To IdentyTypes.Length - 1
							Dim controlType As Type = IdentyTypes(i)

							' The interface is matched by its full name, ignoring case.
							If controlType.GetInterface("TORBELIO.Terminal.IdentyInterface.ITerminalIdenty", True) IsNot Nothing Then
								Aclass = DirectCast(loadedAssembly.CreateInstance(controlType.FullName), ITerminalIdenty)

								If Aclass IsNot Nothing Then
									BackValue = True
									Dim auth As New AuthClass()
									auth.Index = vl.Index
									auth.Worker = Aclass
									auth.Must = vl.MustExternalValidate
									auth.Name = vl.ExternalValidationName
									auth.DB = New DataHandlerMapper()
									auth.Worker.Init(auth, auth.DB)

									_Authworker.Add(auth)
								End If
							End If
						Next
					End If
				Next
				' Once the list exists, the result is True even when no plugin could be created.
				Return True
			Else
				Return True
			End If
		Catch e As Exception
			' If loading throws, the list stays as filled so far and is not rebuilt. This call
			' returns whether any plugin was added, and later calls return True.
			Trace.WriteLine("## Error Systemset Init? " + e.ToString())
		End Try

		Return BackValue
	End Function

	''' <summary>
	''' Benutzeranmeldung validieren wenn ein Benutzer nicht vorhanden wird es validiert sofern möglich
	''' </summary>
	''' <param name="UserName">Anmelde Username</param>
	''' <param name="Password">Anmelde Passwort</param>
	''' <param name="Userdata">Userdata(Parameterstring) die Weitergereicht werden sollen</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ValidateUserMust(ByVal UserName As String, ByVal Password As String, ByVal Userdata As String, ByRef Domain As String) As ITerminalIdenty.IdentyRetrunvals
		' Works like ValidateUser, but tries every provider flagged Must instead of one chosen by
		' name. The first success records that provider and its domain.
		Try
			Dim rID As ITerminalIdenty.IdentyRetrunvals = ITerminalIdenty.IdentyRetrunvals.ResultError

			For Each auth As AuthClass In _Authworker
				If auth.Worker IsNot Nothing AndAlso auth.Must = True Then
					Dim Userpropertymapper As New UserPropertyMapper()
					rID = auth.Worker.ValidateUser(Userpropertymapper, UserName, Password, Userdata)
					Userpropertymapper = Nothing

					If rID = ITerminalIdenty.IdentyRetrunvals.ResultSuccessful Then
						Domain = auth.Worker.UsedDomainName
						_AuthExternInterface = auth.Worker
						Exit For
					End If
				End If
			Next

			Return rID
		Catch
			Return ITerminalIdenty.IdentyRetrunvals.ResultError
		End Try
	End Function

	''' <summary>
	''' Prüfen ob mindestens ein externes Authentifizierungssystem erzwungen werden soll
	''' </summary>
	''' <value>True oder False</value>
	''' <returns>True oder False</returns>
	''' <remarks></remarks>
	Public ReadOnly Property MustExternalValidate() As Boolean
		Get
			' Reads the settings rather than the loaded plugins. It is True as soon as any
			' configured item is marked Must, even if its DLL later fails to load.
			Dim ValCount As Integer = VELDATECMasterPage.TermSettings.ExternalValidateItems.Count - 1

			If ValCount < 0 Then
				Return False
			End If

			For Each vl As TermSettings.ExternalValidate In VELDATECMasterPage.TermSettings.ExternalValidateItems
				If vl.MustExternalValidate = True Then
					Return True
				End If
			Next

			Return False
		End Get
	End Property

#Region "Token functions"
	''' <summary>
	''' Prüfen ob ein Token Anbieter verfügbar ist
	''' </summary>
	''' <param name="TokenSysten">Unique ID des zu verwendenen Tokenproviders</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function HasExternalToken(ByVal TokenSysten As String) As Boolean
		' TokenSystem must parse as a GUID. A parse failure, like any other exception, is
		' swallowed and gives False. The call also loads the token plugins on first use.
		If String.IsNullOrEmpty(TokenSysten) = False Then
			Try
				Dim tid As New Guid(TokenSysten)

				If IsExternalToken() = True Then
					If _tokenworker IsNot Nothing AndAlso _tokenworker.ContainsKey(tid) = True Then
						Return True
					End If
				End If
			Catch ex As Exception

			End Try
		End If

		Return False
	End Function

	''' <summary>
	''' Liefert den Token Account
	''' </summary>
	''' <param name="TokenSysten">Unique ID des zu verwendenen Tokenproviders</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function GetExternalToken(ByVal TokenSysten As String) As TokenClass
		' Performs the same lookup as HasExternalToken but returns the wrapper, or Nothing when
		' the GUID is invalid or not loaded.
		If String.IsNullOrEmpty(TokenSysten) = False Then
			Try
				Dim tid As New Guid(TokenSysten)

				If IsExternalToken() = True Then
					If _tokenworker IsNot Nothing AndAlso _tokenworker.ContainsKey(tid) = True Then
						Return _tokenworker(tid)
					End If
				End If
			Catch ex As Exception

			End Try
		End If

		Return Nothing
	End Function

	''' <summary>
	''' Prüfen ob ein Token Anbieter verfügbar ist
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function IsExternalToken() As Boolean
		Dim BackValue As Boolean = False
		Dim currTokenVal As ITerminalTokenValidation = Nothing

		Try
			' The first call loads every configured token DLL and returns whether any plugin was
			' added. Once the dictionary exists, every call returns True, and callers still check
			' the key.
			If _tokenworker Is Nothing Then
				_tokenworker = New Dictionary(Of Guid, TokenClass)

				For Each vl As TermSettings.ExternalToken In VELDATECMasterPage.TermSettings.ExternalTokenItems
					'User validieren
					Dim loadedAssembly As [Assembly] = [Assembly].Load(File.ReadAllBytes(vl.ExternalTokenDll))

					If loadedAssembly IsNot Nothing Then
						Dim IdentyTypes() As Type = loadedAssembly.GetTypes()

						For i As Integer = 0 To IdentyTypes.Length - 1
							Dim controlType As Type = IdentyTypes(i)

							If controlType.GetInterface("TORBELIO.Terminal.IdentyInterface.ITerminalTokenValidation", True) IsNot Nothing Then
								currTokenVal = DirectCast(loadedAssembly.CreateInstance(controlType.FullName), ITerminalTokenValidation)

								If currTokenVal IsNot Nothing Then
									BackValue = True
									Dim auth As New TokenClass()

									auth.Index = vl.Index
									auth.Worker = currTokenVal
									auth.Name = vl.ExternalTokenName
									auth.DB = New DataHandlerMapper()
									auth.Worker.Init(auth, auth.DB)
									' The dictionary key is the ID the plugin reports after Init,
									' not the configured ExternalTokenID. Two plugins reporting
									' the same ID make Add throw, and the remaining plugins are
									' then not loaded.
									auth.ID = auth.Worker.ID
									auth.ExternalTokenID = vl.ExternalTokenID
									_tokenworker.Add(auth.ID, auth)
								End If
							End If
						Next
					End If
				Next
			Else
				Return True
			End If
		Catch e As Exception
			Trace.WriteLine("## Error Systemset Init? " + e.ToString())
		End Try

		Return BackValue
	End Function
#End Region

	''' <summary>
	''' Benutzer und Domäne auftrennen oder auf Benutzer und Passsworteingabe erweitern
	''' </summary>
	''' <param name="Domain">Domäne wenn entsprechend angegeben oder Leer wenn keine angegeben wurde</param>
	''' <returns>Benutzername oder Originalstring bei Fehler</returns>
	''' <remarks></remarks>
	Public Function GetMatchUserName(ByVal Username As String, ByRef Domain As String) As String
		' Splits at the first backslash only. For example, "A\B\C" gives Domain "A" and name
		' "B\C", while a name without a backslash comes back unchanged with an empty Domain. A
		' Nothing name throws inside the Try and is returned as Nothing with Domain already set to
		' "".
		Dim value As String = Username

		Try
			Dim originalValue As String = Username

			Domain = ""

			' IndexOf(String) compares using the current culture, which is enough to find a single
			' backslash.
			If Not Username.IndexOf("\") = -1 Then
				Dim ItemArray As String()
				ItemArray = Username.Split(New Char() {"\"c}, 2)

				If ItemArray.Length = 2 Then
					originalValue = ItemArray(1)
					Domain = ItemArray(0)
				End If
			End If

			Return originalValue
		Catch
			Return value
		End Try
	End Function
#End Region

#Region "Shared"
	''' <summary>
	''' Logt Fehlermeldungen in Datenbank
	''' </summary>
	''' <param name="UserID"></param>
	''' <param name="Text"></param>
	''' <remarks></remarks>
	Friend Shared Sub LogDB(ByVal UserID As Integer, ByVal Text As String)
		Try
			If String.IsNullOrEmpty(Text) = False Then

				' IsNumeric on an Integer argument is always True, so every non-empty text is
				' written. Callers pass negative markers such as -1001 to -1009 in the UserID slot
				' to identify where the error occurred.
				If IsNumeric(UserID) = True Then
					' Errors while saving the log are swallowed, so LogDB never throws to its
					' callers.
					Try
						Dim l As New TerminalLog()
						l.EventID = TerminalLog.EventIDs.ServerMessage
						l.EventType = TerminalLog.EventTypes.Error
						l.UserID = UserID
						l.SaaSServer = _ComputerName
						l.Message = Text
						l.Save()
					Catch ex As Exception

					End Try
				End If

			End If
		Catch
		End Try
	End Sub

#End Region

#Region "Token function"
	''' <summary>
	''' Sendet Token zum Benutzer zu seinem eigenen Postkorb
	''' </summary>
	''' <param name="user">Zuständige Benutzerdaten</param>
	''' <param name="Token">Zu sendende Daten</param>
	''' <returns>True oder false</returns>
	''' <remarks></remarks>
	Private Function SendInternalTokenMail(ByVal user As TerminalUser, ByVal Token As String) As Boolean
		Try
			Dim TemplateFolder As String = VELDATECMasterPage.TermSettings.TemplatePath
			Dim ToAddress As String = user.Email
			Dim SMTPServer As String = VELDATECMasterPage.TermSettings.SmtpServer
			Dim TemplateName As String = VELDATECMasterPage.TermSettings.TokenTemplate

			' The culture's LCID subfolder is used only when the template exists there, and
			' otherwise the base folder is used. For example, with LCID 1031, the check looks for
			' Templates\1031\<TemplateName>.
			If File.Exists(Path.Combine(Path.Combine(TemplateFolder, System.Globalization.CultureInfo.CurrentCulture.LCID), TemplateName)) Then
				TemplateFolder = Path.Combine(TemplateFolder, System.Globalization.CultureInfo.CurrentCulture.LCID)
			End If

			' The method returns False when the folder is missing or when no SMTP server or user
			' e-mail address is set. Exceptions are logged with -1009 and also return False.
			If Directory.Exists(TemplateFolder) Then
				If String.IsNullOrEmpty(SMTPServer) OrElse String.IsNullOrEmpty(ToAddress) Then
					Return False
				End If

				'Send Mail

				Dim Parameter As New Dictionary(Of String, Object)

				Parameter.Add("IVerifyPassword_Key_Title", user.Title)
				Parameter.Add("IVerifyPassword_Key_Name", user.Name)
				Parameter.Add("IVerifyPassword_Key_FirstName", user.FirstName)
				Parameter.Add("IVerifyPassword_Key_Company", user.Company)
				Parameter.Add("IVerifyPassword_Key_Phone", user.Phone)
				Parameter.Add("IVerifyPassword_Key_Email", user.Email)
				Parameter.Add("ALogin_Token_Lable_Token", Token)
				Parameter.Add("IVerifyPassword_Key_ChangeLink", "IVerifyPassword_Proc_MailStrLink1" + user.Email + "IVerifyPassword_Proc_MailStrLink2" + user.Email + "IVerifyPassword_Proc_MailStrLink3")
				' Trimming after each join keeps missing parts from leaving extra spaces. An empty
				' Title with FirstName "Anna" gives "Anna", and adding Name "Berg" gives "Anna
				' Berg".
				Parameter.Add("IVerifyPassword_Key_User", ((user.Title.Trim + " " + user.FirstName).Trim + " " + user.Name).Trim)

				Dim Mail As New TORBELIO.MailTemplate.EmailTemplate(TemplateFolder, TemplateName)

				Mail.LoadData(Parameter)
				Mail.ToSingleAddress = ToAddress

				' The sender is changed only when a default sender is configured.
				If String.IsNullOrEmpty(VELDATECMasterPage.TermSettings.DefaultMailSender) = False Then
					Mail.From = VELDATECMasterPage.TermSettings.DefaultMailSender
				End If

				Dim mp As New TORBELIO.MailTemplate.EmailProcessor(SMTPServer, VELDATECMasterPage.TermSettings.SmtpServerPort)

				mp.SendEmail(Mail)

				Mail = Nothing

				' True means SendEmail returned without throwing.
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			LogDB(-1009, ex.ToString)
		End Try

		Return False
	End Function

#End Region

#Region "New Security Option Functions"
	''' <summary>
	''' Options Benutzerflags Prüfen ob Anmeldeversuche erlaubt sind
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function IsWebLoginAllowed() As Boolean
		' False only when a loaded user carries the UserNoCredentials flag. When no user is
		' loaded, the result is True.
		If LogonUserData IsNot Nothing AndAlso ((LogonUserData.UserFlag And TerminalUser.UserFlags.UserNoCredentials) = TerminalUser.UserFlags.UserNoCredentials) Then
			'Erlaubt nicht mehr anmelden
			Return False
		Else
			Return True
		End If
	End Function

	''' <summary>
	''' Options Benutzerflags Prüfen ob Passwortänderungen erlaubt sind
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function IsPasswordChangeAllowed() As Boolean
		' Without a loaded user, no change is allowed.
		If LogonUserData Is Nothing Then
			Return False
		End If

		' A change is refused only when the user flag and this instance's DisallowPasswordChange
		' are both set. Either one alone still allows it.
		If (LogonUserData.UserFlag And TerminalUser.UserFlags.DisallowPasswordChange) = TerminalUser.UserFlags.DisallowPasswordChange Then
			'Erlaubt Passwörter zu ändern
			If DisallowPasswordChange = True Then
				Return False
			End If
		End If
		Return True
	End Function
#End Region

#Region "Inner class members definition"
	''' <summary>
	''' Klasse zur Aufnahme von Authorisationsinformationen
	''' </summary>
	''' <remarks></remarks>
	Friend Class AuthClass
		Implements IIdentyBase

#Region "Members"
		''' <summary>
		''' The configured item index, appended to the settings section prefix that Setting uses.
		''' </summary>
		Private _Index As Integer = 0
		Public Property Index() As Integer
			Get
				Return _Index
			End Get
			Set(ByVal value As Integer)
				_Index = value
			End Set
		End Property

		''' <summary>
		''' Copied from the configuration. ValidateUserMust tries only providers with this flag set.
		''' </summary>
		Private _Must As Boolean = False
		Public Property Must() As Boolean
			Get
				Return _Must
			End Get
			Set(ByVal Value As Boolean)
				_Must = Value
			End Set
		End Property


		''' <summary>
		''' Configured provider name, which ValidateUser matches exactly against a user's
		''' direct-auth template.
		''' </summary>
		Private _Name As String = ""
		Public Property Name() As String
			Get
				Return _Name
			End Get
			Set(ByVal Value As String)
				_Name = Value
			End Set
		End Property


		Private _Worker As ITerminalIdenty
		Public Property Worker() As ITerminalIdenty
			Get
				Return _Worker
			End Get
			Set(ByVal Value As ITerminalIdenty)
				_Worker = Value
			End Set
		End Property
		Private _DB As DataHandlerMapper = Nothing
		Public Property DB() As DataHandlerMapper
			Get
				Return _DB
			End Get
			Set(ByVal Value As DataHandlerMapper)
				_DB = Value
			End Set
		End Property

#End Region

#Region "Functions"
		''' <summary>
		''' Provider settings live in a section named by the localized prefix plus Index. Get
		''' returns "" for an empty key or a Nothing default, and Set ignores an empty key or a
		''' Nothing value. Unlike TokenClass, this setter does not save the settings.
		''' </summary>
		Public Property Setting(ByVal Key As String, ByVal DefaultValue As String) As String Implements IIdentyBase.Setting
			Get
				If String.IsNullOrEmpty(Key) = False AndAlso DefaultValue IsNot Nothing Then
					Return VELDATECMasterPage.TermSettings.IntSetting(SR.GetString("SD_ITokenValidation_Setting_Prefix") & Me.Index, Key, DefaultValue)
				End If

				Return ""
			End Get
			Set(ByVal Value As String)
				If String.IsNullOrEmpty(Key) = False AndAlso Value IsNot Nothing Then
					VELDATECMasterPage.TermSettings.IntSetting(SR.GetString("SD_ITokenValidation_Setting_Prefix") & Me.Index, Key) = Value
				End If
			End Set
		End Property

		Public Sub NavigateToUrl(ByVal Url As String) Implements IIdentyBase.NavigateToUrl

		End Sub

#End Region
	End Class

	''' <summary>
	''' Klasse zum Mappen der aktuellen Datenbankhandlerklasse in ein von außen angebundenes Interface
	''' </summary>
	''' <remarks></remarks>
	Friend Class DataHandlerMapper
		Implements ITerminalDBHandler, IDisposable

		''' <summary>
		''' Each mapper owns its own DataHandler. The command members forward to that handler, and
		''' Dispose releases it.
		''' </summary>
		Private _Datahandler As New DataHandler()

		Public Property CommandText() As String Implements ITerminalDBHandler.CommandText
			Get
				Return _Datahandler.CommandText
			End Get
			Set(ByVal value As String)
				_Datahandler.CommandText = value
			End Set
		End Property

		Public Property CommandType() As CommandType Implements ITerminalDBHandler.CommandType
			Get
				Return _Datahandler.CommandType
			End Get
			Set(ByVal value As CommandType)
				_Datahandler.CommandType = value
			End Set
		End Property

		Public ReadOnly Property Prarameter() As System.Collections.Generic.Dictionary(Of String, Object) Implements ITerminalDBHandler.Prarameter
			Get
				Return _Datahandler.Prarameter
			End Get
		End Property

		Public Function ExecuteNonQuery() As Integer Implements ITerminalDBHandler.ExecuteNonQuery
			Return _Datahandler.ExecuteNonQuery()
		End Function

		Public Function ExecuteReader() As DataTable Implements ITerminalDBHandler.ExecuteReader
			Return _Datahandler.ExecuteReader()
		End Function

		Public Function ExecuteScalar() As Object Implements ITerminalDBHandler.ExecuteScalar
			Return _Datahandler.ExecuteScalar()
		End Function

		''' <summary>
		''' The existence checks go to the shared SQLUpdater functions, not to the owned handler.
		''' </summary>
		Public Function DBObjectExists(ByVal ObjectName As String, ByVal ObjectType As String) As Boolean Implements ITerminalDBHandler.DBObjectExists
			Return SQLUpdater.ObjectExists(ObjectName, ObjectType)
		End Function

		Public Function DBFieldExists(ByVal TableName As String, ByVal FieldName As String) As Boolean Implements ITerminalDBHandler.DBFieldExists
			Return SQLUpdater.FieldExists(TableName, FieldName)
		End Function

#Region "IDisposable Support"
		Private disposedValue As Boolean ' So ermitteln Sie überflüssige Aufrufe

		' IDisposable
		Protected Overridable Sub Dispose(ByVal disposing As Boolean)
			' The handler is released only on an explicit Dispose call, and a second call does
			' nothing.
			If Not Me.disposedValue Then
				If disposing Then
					If _Datahandler IsNot Nothing Then
						_Datahandler.Dispose()
						_Datahandler = Nothing
					End If
				End If
			End If
			Me.disposedValue = True
		End Sub

		Public Sub Dispose() Implements System.IDisposable.Dispose
			Dispose(True)
		End Sub


#End Region

	End Class

	Friend Class TokenClass
		Implements IIdentyBase

#Region "Members"
		''' <summary>
		''' The configured item index, appended to the token settings section prefix.
		''' </summary>
		Private _Index As Integer = 0
		Public Property Index() As Integer
			Get
				Return _Index
			End Get
			Set(ByVal value As Integer)
				_Index = value
			End Set
		End Property

		''' <summary>
		''' The plugin-reported ID, which is also the key of this wrapper in _tokenworker.
		''' </summary>
		Private _ID As Guid = Guid.Empty
		Public Property ID() As Guid
			Get
				Return _ID
			End Get
			Set(ByVal Value As Guid)
				_ID = Value
			End Set
		End Property

		''' <summary>
		''' Identifier taken from the configuration and kept next to the plugin-reported ID. Lookups
		''' in this class use the plugin-reported ID.
		''' </summary>
		Private _ExternalTokenID As String = ""
		Public Property ExternalTokenID() As String
			Get
				Return _ExternalTokenID
			End Get
			Set(ByVal Value As String)
				_ExternalTokenID = Value
			End Set
		End Property

		''' <summary>
		''' Configured plugin name, which appears in the token log messages.
		''' </summary>
		Private _Name As String = ""
		Public Property Name() As String
			Get
				Return _Name
			End Get
			Set(ByVal Value As String)
				_Name = Value
			End Set
		End Property


		Private _Worker As ITerminalTokenValidation
		Public Property Worker() As ITerminalTokenValidation
			Get
				Return _Worker
			End Get
			Set(ByVal value As ITerminalTokenValidation)
				_Worker = value
			End Set
		End Property

		Private _DB As DataHandlerMapper = Nothing

		Public Property DB() As DataHandlerMapper
			Get
				Return _DB
			End Get
			Set(ByVal Value As DataHandlerMapper)
				_DB = Value
			End Set
		End Property

#End Region

		''' <summary>
		''' Works like AuthClass.Setting with the token section prefix, but every accepted write
		''' also saves the settings. A failed save is swallowed, so the value may exist only in
		''' memory.
		''' </summary>
		Public Property Setting(ByVal Key As String, ByVal DefaultValue As String) As String Implements IIdentyBase.Setting
			Get
				If String.IsNullOrEmpty(Key) = False AndAlso DefaultValue IsNot Nothing Then
					Return VELDATECMasterPage.TermSettings.IntSetting(SR.GetString("SD_ITokenValidation_TokenSetting_Prefix") & Me.Index, Key, DefaultValue)
				End If

				Return ""
			End Get
			Set(ByVal value As String)
				If String.IsNullOrEmpty(Key) = False AndAlso value IsNot Nothing Then
					VELDATECMasterPage.TermSettings.IntSetting(SR.GetString("SD_ITokenValidation_TokenSetting_Prefix") & Me.Index, Key) = value
					Try
						VELDATECMasterPage.TermSettings.Save()
					Catch ex As Exception
					End Try
				End If
			End Set
		End Property

		Public Sub NavigateToUrl(ByVal Url As String) Implements IIdentyBase.NavigateToUrl

		End Sub
	End Class


	''' <summary>
	''' Mapperklasse zum Mappingeines Terminalusers in eine Userpropertymapperliste
	''' </summary>
	''' <remarks></remarks>
	Friend Class UserPropertyMapper
		Implements ITerminalUserProperty

		''' <summary>
		''' User whose properties the plugins read and write. The parameterless constructor leaves
		''' it Nothing, so all reads return the default and all writes are ignored.
		''' </summary>
		Public currentuser As TerminalUser = Nothing

		Public Sub New()
		End Sub

		Public Sub New(ByVal user As TerminalUser)
			currentuser = user
		End Sub

#Region "Properties"

		Public Property UserProperty(ByVal Key As String, ByVal DefaultValue As Object) As Object Implements ITerminalUserProperty.UserProperty
			Get
				' Returns the default when the key is empty, no user is set, the user is not yet
				' stored, or the property is missing.
				If String.IsNullOrEmpty(Key) = False AndAlso currentuser IsNot Nothing AndAlso currentuser.IsNewDatabaseObject = False AndAlso currentuser.ContainsUserProperty(Key) = True Then
					Return currentuser.UserProperty(Key)
				Else
					Return DefaultValue
				End If
			End Get
			Set(ByVal value As Object)
				' Writes are ignored for an empty key, when no user is set, and for a user not yet
				' stored in the database.
				If String.IsNullOrEmpty(Key) = False AndAlso currentuser IsNot Nothing AndAlso currentuser.IsNewDatabaseObject = False Then
					currentuser.UserProperty(Key) = value
				End If
			End Set
		End Property

#End Region
	End Class

#End Region

End Class
