Imports App.Scripts

Namespace TORBELIO.Terminal.TerminalData
''' <summary>
''' Holds one terminal user record in memory. The two constructors fill the fields either with
''' defaults or from a result row, and the properties expose them. Save writes them back to TD_User,
''' and shared functions load users by ID, name, setup GUID or user-defined values. LogonUser checks
''' a password against a loaded user and keeps the retry counter and lock date current.
''' GetServerAppData and GetServerLogonData fetch the user's applications and sessions for a client.
''' Named per-user properties are loaded into a dictionary on first access.
''' </summary>
Public Class TerminalUser
    Private _company As String
    Private _createdByUser As String
    Private _dateToken As DateTime
    Private _dayEndHour As Integer
    Private _dayEndMinute As Integer
    Private _dayStartHour As Integer
    Private _dayStartMinute As Integer
    Private _email As String
    Private _enabled As Boolean
    Private _endAtDate As DateTime
    Private _firstName As String
    Private _id As Integer
    ''' <summary>
    ''' Decides whether Save inserts or updates. It is True after the parameterless constructor. It
    ''' becomes False only once a row has been read completely or a Save has finished without an
    ''' exception.
    ''' </summary>
    Private _isNewDatabaseObject As Boolean
    Private _lastToken As String
    Private _logonCounter As Integer
    Private _maxLogonCount As Integer
    Private _maxSessionTime As Integer
    Private _name As String
    Private _needToken As Boolean
    Private _tokenSystem As String
    Private _noWeekEnd As Boolean
    Private _numberUser As String
    ''' <summary>
    ''' Holds the stored form of the password, as read from the row or as built by the Password
    ''' setter. Save writes this field directly, while the Password getter decrypts it when it
    ''' carries the TD_H_1 marker.
    ''' </summary>
    Private _password As String
    Private _phone As String
    ''' <summary>
    ''' A fresh GUID for every new object. It is replaced by the row value on load and by NewSetupID
    ''' in CopyUser, and CreateBySetupID uses it as its lookup key.
    ''' </summary>
    Private _setupID As System.Guid
    Private _startAtDate As DateTime
    Private _title As String
    Private _usePoolUser As Boolean
    Private _userDef01String As String
    Private _userDef02String As String
    Private _userDef03String As String
    Private _userDef04String As String
    Private _userDef01Integer As Integer
    Private _userDef02Integer As Integer
    Private _userDef03Integer As Integer
    Private _userDef04Integer As Integer
    Private _userFlag As UserFlags
    ''' <summary>
    ''' _besID, _language and _templateID get their defaults only here. The parameterless
    ''' constructor never assigns them, and the row constructor overwrites them from the row.
    ''' </summary>
    Private _besID As Integer = 0
    Private _language As Integer = 0
    Private _templateID As Integer = 0
    Private _useDirectAuthTemplate As String
    ''' <summary>
    ''' Serves two roles. Zero or a positive number counts failed password attempts, and -1 marks
    ''' the account as locked; UserIsLocked and LogonUser read it in both senses.
    ''' </summary>
    Private _userIsLockedValue As Integer = 0
    ''' <summary>
    ''' Time the lock started or was last renewed. LogonUser adds LockMinutes to it to decide
    ''' whether a lock is still in force.
    ''' </summary>
    Private _userLockDate As DateTime = DateTime.Now
    ''' <summary>
    ''' Cache of named per-user properties keyed by property name. Nothing means not loaded yet, and
    ''' LoadUserPropertys fills it on first use.
    ''' </summary>
    Private _userProperties As Dictionary(Of String, TerminalUserProperty) = Nothing
    Private _htmlStarterPage As String
    ''' <summary>
    ''' Assigned by the database, either read from the row on load or taken from the INSERT's result
    ''' in Save. There is no setter, so it stays Guid.Empty on an object that was never saved.
    ''' </summary>
    Private _webID As Guid
    Private _lastLogon As DateTime
    Private _lastLogonIP As String = ""
    Private _lastClientVersion As String = ""
    Private _clientTemplateFolder As String = ""
    Private _clientOutputName As String = ""
    Private _orginLastLogonUser As String = ""
    Private _orginLastLogonDomain As String = ""
    Private _scriptStarterPage As String = ""
    Private _msgBoxTemplate As String = ""
    Private _clientScriptTemplate As String = ""
    ''' <summary>
    ''' Backing integers for ClientUpdateFlags, ClientFlagsValue/ClientFlagsEnum and
    ''' ClientOptionsValue/ClientOptionsEnum. The typed properties only cast to and from these
    ''' values.
    ''' </summary>
    Private _clientUpdateFlags As Integer = 0
    Private _msgBoxTemplateCounter As Integer = 0
    Private _alternateLocalDetectUrl As String = ""
    Private _alternateLocalTestResult As String = ""
    Private _clientFlags As Integer = 0
    Private _clientOptions As Integer = 0
    Private _clientPlugIns As String = ""

    ''' <summary>
    ''' Builds an unsaved user with defaults: valid from now for ten years, a daily window of 00:00
    ''' to 23:59, and MaxSessionTime and MaxLogonCount at -1. It also gets a new SetupID, client and
    ''' web logon allowed in UserFlag, and an empty WebID. _enabled is not assigned, so a new user
    ''' starts with the Boolean default False until Enabled is set.
    ''' </summary>
    Public Sub New()

        Me._isNewDatabaseObject = True
        Me._id = 0
        Me._numberUser = ""
        Me._password = ""
        Me._title = ""
        Me._name = ""
        Me._firstName = ""
        Me._company = ""
        Me._startAtDate = DateTime.Now
        ' EndAtDate lies ten years after StartAtDate, apart from the ticks between the two
        ' DateTime.Now calls.
        Me._endAtDate = DateTime.Now.AddYears(10)
        Me._maxSessionTime = -1
        Me._dayStartHour = 0
        Me._dayStartMinute = 0
        Me._dayEndHour = 23
        Me._dayEndMinute = 59
        Me._noWeekEnd = False
        Me._setupID = System.Guid.NewGuid
        Me._logonCounter = 0
        Me._usePoolUser = False
        Me._maxLogonCount = -1
        Me._createdByUser = ""
        Me._phone = ""
        Me._email = ""
        Me._needToken = False
        Me._lastToken = ""
        Me._tokenSystem = ""
        Me._dateToken = DateTime.Now
        Me._userDef01Integer = 0
        Me._userDef02Integer = 0
        Me._userDef03Integer = 0
        Me._userDef04Integer = 0
        Me._userDef01String = ""
        Me._userDef02String = ""
        Me._userDef03String = ""
        Me._userDef04String = ""
        Me._useDirectAuthTemplate = ""
        Me._userProperties = Nothing
        ' The flags combine to 4 Or 8 = 12, so a fresh user may log on both by client and by web
        ' and holds no admin bits.
        Me._userFlag = UserFlags.AllowClientLogon Or UserFlags.AllowWebLogon

        Me._userIsLockedValue = 0
        Me._userLockDate = DateTime.Now
        Me._htmlStarterPage = ""

        Me._webID = Guid.Empty
        ' A fixed early date is kept until LogonUser or a loaded row supplies a real logon time.
        Me._lastLogon = New Date(1970, 1, 1)

        Me._lastLogonIP = ""
        Me._lastClientVersion = ""
        Me._clientTemplateFolder = ""
        Me._clientOutputName = ""
        Me._orginLastLogonUser = ""
        Me._orginLastLogonDomain = ""
        Me._scriptStarterPage = ""


        Me._clientOptions = 0
        Me._clientFlags = 0
        Me._clientPlugIns = ""

        Me._msgBoxTemplate = ""
        Me._clientScriptTemplate = ""

        Me._clientUpdateFlags = 0
        Me._msgBoxTemplateCounter = 0
        Me._alternateLocalDetectUrl = ""

        Me._alternateLocalTestResult = ""

    End Sub
    ''' <summary>
    ''' Loads a user from one row of a user result set. Every field first gets the same default as
    ''' in the parameterless constructor and is then overwritten column by column. A missing column
    ''' or a DBNull makes a cast throw; the exception is traced and rethrown, so no half-loaded
    ''' object reaches a caller.
    ''' </summary>
    Public Sub New(ByVal reader As DataRow)
        Try
            Me._isNewDatabaseObject = True
            Me._id = 0
            Me._numberUser = ""
            Me._password = ""
            Me._title = ""
            Me._name = ""
            Me._firstName = ""
            Me._company = ""
            Me._startAtDate = DateTime.Now
            Me._endAtDate = DateTime.Now.AddYears(10)
            Me._maxSessionTime = -1
            Me._dayStartHour = 0
            Me._dayStartMinute = 0
            Me._dayEndHour = 23
            Me._dayEndMinute = 59
            Me._noWeekEnd = False
            Me._setupID = System.Guid.NewGuid
            Me._logonCounter = 0
            Me._usePoolUser = False
            Me._maxLogonCount = -1
            Me._createdByUser = ""
            Me._phone = ""
            Me._email = ""
            Me._needToken = False
            Me._lastToken = ""
            Me._tokenSystem = ""
            Me._dateToken = DateTime.Now
            Me._userDef01Integer = 0
            Me._userDef02Integer = 0
            Me._userDef03Integer = 0
            Me._userDef04Integer = 0
            Me._userDef01String = ""
            Me._userDef02String = ""
            Me._userDef03String = ""
            Me._userDef04String = ""
            Me._userFlag = UserFlags.AllowClientLogon Or UserFlags.AllowWebLogon
            Me._userProperties = Nothing
            Me._userIsLockedValue = 0
            Me._userLockDate = DateTime.Now
            Me._lastLogon = New Date(1970, 1, 1)
            Me._lastLogonIP = ""
            Me._lastClientVersion = ""
            Me._clientTemplateFolder = ""
            Me._clientOutputName = ""
            Me._orginLastLogonUser = ""
            Me._orginLastLogonDomain = ""
            Me._scriptStarterPage = ""
            Me._clientOptions = 0
            Me._clientFlags = 0
            Me._clientPlugIns = ""
            Me._msgBoxTemplate = ""
            Me._clientScriptTemplate = ""
            Me._clientUpdateFlags = 0
            Me._msgBoxTemplateCounter = 0
            Me._alternateLocalDetectUrl = ""

            ' Each conversion is strict: CStr, CInt and CBool on DBNull raise
            ' InvalidCastException. Every column listed below must therefore be present and
            ' non-null in the row.
            Me._id = CInt(reader("ID"))
            Me._setupID = DirectCast(reader("SetupID"), Guid)
            Me._numberUser = CStr(reader("NumberUser"))
            Me._password = CStr(reader("Password"))
            Me._enabled = CBool(reader("Enabled"))
            Me._title = CStr(reader("Title"))
            Me._name = CStr(reader("Name"))
            Me._firstName = CStr(reader("FirstName"))
            Me._company = CStr(reader("Company"))
            ' StartAtDate, EndAtDate and DateToken go through CStr before CDate, which turns the
            ' value into text and parses it back with the current culture. UserLockDate and
            ' LastLogon are converted directly.
            Me._startAtDate = CDate(CStr(reader("StartAtDate")))
            Me._endAtDate = CDate(CStr(reader("EndAtDate")))
            Me._maxSessionTime = CInt(reader("MaxSessionTime"))
            Me._dayStartHour = CInt(reader("DayStartHour"))
            Me._dayStartMinute = CInt(reader("DayStartMinute"))
            Me._dayEndHour = CInt(reader("DayEndHour"))
            Me._dayEndMinute = CInt(reader("DayEndMinute"))
            Me._noWeekEnd = CBool(reader("NoWeekEnd"))
            Me._logonCounter = CInt(reader("LogonCounter"))
            Me._maxLogonCount = CInt(reader("MaxLogonCount"))
            Me._createdByUser = CStr(reader("CreatedByUser"))
            Me._phone = CStr(reader("Phone"))
            Me._email = CStr(reader("Email"))
            Me._usePoolUser = CBool(reader("UsePoolUser"))
            Me._needToken = CBool(reader("NeedToken"))
            Me._lastToken = CStr(reader("LastToken"))
            Me._tokenSystem = CStr(reader("TokenSystem"))
            Me._dateToken = CDate(CStr(reader("DateToken")))
            ' Flag is stored as an integer and cast to UserFlags without checking. Bits not
            ' defined in the enum are kept and written back unchanged by Save.
            Me._userFlag = CType(CInt(reader("Flag")), UserFlags)
            Me._besID = CInt(reader("BESID"))
            Me._language = CInt(reader("Language"))
            Me._userDef01Integer = CInt(reader("UserDef01Integer"))
            Me._userDef02Integer = CInt(reader("UserDef02Integer"))
            Me._userDef03Integer = CInt(reader("UserDef03Integer"))
            Me._userDef04Integer = CInt(reader("UserDef04Integer"))
            Me._userDef01String = CStr(reader("UserDef01String"))
            Me._userDef02String = CStr(reader("UserDef02String"))
            Me._userDef03String = CStr(reader("UserDef03String"))
            Me._userDef04String = CStr(reader("UserDef04String"))
            Me._templateID = CInt(reader("TemplateID"))
            Me._useDirectAuthTemplate = CStr(reader("UseDirectAuthTemplate"))

            Me._userIsLockedValue = CInt(reader("UserIsLockedValue"))
            Me._userLockDate = CDate(reader("UserLockDate"))
            Me._htmlStarterPage = CStr(reader("HtmlStarterPage"))

            ' WebID must come back from the row as a Guid; CType does no text parsing for a boxed
            ' Guid.
            Me._webID = CType(reader("WebID"), Guid)
            Me._lastLogon = CDate(reader("LastLogon"))

            Me._lastLogonIP = CStr(reader("LastLogonIP"))
            Me._lastClientVersion = CStr(reader("LastClientVersion"))
            Me._clientTemplateFolder = CStr(reader("ClientTemplateFolder"))
            Me._clientOutputName = CStr(reader("ClientOutputName"))
            Me._orginLastLogonUser = CStr(reader("OrginLastLogonUser"))
            Me._orginLastLogonDomain = CStr(reader("OrginLastLogonDomain"))

            Me._scriptStarterPage = CStr(reader("ScriptStarterPage"))
            Me._clientOptions = CInt(reader("ClientOptions"))
            Me._clientFlags = CInt(reader("ClientFlags"))
            Me._clientPlugIns = CStr(reader("ClientPlugIns"))

            Me._msgBoxTemplate = CStr(reader("MsgBoxTemplate"))
            Me._clientScriptTemplate = CStr(reader("ClientScriptTemplate"))

            Me._clientUpdateFlags = CInt(reader("ClientUpdateFlags"))
            Me._msgBoxTemplateCounter = CInt(reader("MsgBoxTemplateCounter"))
            Me._alternateLocalDetectUrl = CStr(reader("AlternateLocalDetectUrl"))


            Me._alternateLocalTestResult = CStr(reader("AlternateLocalTestResult"))

            ' Only reached when every column converted, so an object with IsNewDatabaseObject
            ' False always holds a full row and its next Save issues an UPDATE.
            Me._isNewDatabaseObject = False
        Catch ex As Exception
            ' Failures are traced with a localized caption prefix and rethrown. Create, GetByName
            ' and the GetList functions catch them there and pass them to Connection.LogException.
            Trace.WriteLine(TORBELIO.Terminal.TerminalData.Language.TD_Caption(26) & ex.ToString)
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Makes a field-by-field copy through reflection, including ID, SetupID, IsNewDatabaseObject
    ''' and the stored password form. Saved as is, the copy would therefore update the source user's
    ''' row. CopyUser resets those fields before saving.
    ''' </summary>
    Public Function Clone() As TerminalUser
        Dim CLoned As New TerminalUser
        ' Instance, Public and NonPublic together return every instance field declared on
        ' TerminalUser, so a field added to the class later is copied as well.
        For Each myField As System.Reflection.FieldInfo In GetType(TerminalUser).GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            myField.SetValue(CLoned, myField.GetValue(Me))
        Next
        ' The copy reads its own properties on first use instead of sharing this user's.
        CLoned._userProperties = Nothing
        Return CLoned
    End Function
    ''' <summary>
    ''' Result codes of LogonUser. The three LogonUser overloads here return only OK, UserDisabled,
    ''' UserLocked and WrongUserOrPassword, never Error or NoCredentials.
    ''' </summary>
    Public Enum LogonReturns
        [Error] = 0
        OK = 1
        UserDisabled = 2
        UserLocked = 3
        WrongUserOrPassword = 4
        NoCredentials = 5
    End Enum
    ''' <summary>
    ''' Decides in GetServerLogonData whether a free pool account is reserved for a row. Only
    ''' ClientLogon takes one; WebLogon leaves the pool untouched.
    ''' </summary>
    Public Enum LogonDataModes
        ClientLogon = 0
        WebLogon = 1
    End Enum
    ''' <summary>
    ''' Looks the user up by NumberUser and hands over to the object overload. A blank or
    ''' whitespace-only name returns WrongUserOrPassword without a query, but a Nothing name throws
    ''' on Trim. The lookup uses the untrimmed name, and an unknown name gets the same answer as a
    ''' wrong password.
    ''' </summary>
    Public Shared Function LogonUser(ByVal UserName As String, ByVal Password As String, ByVal MaxRetry As Integer, ByVal LockMinutes As Integer, ByVal LastLogonIP As String, ByVal LastClientVersion As String) As LogonReturns
        Try
            If String.IsNullOrEmpty(UserName.Trim) Then Return LogonReturns.WrongUserOrPassword
            Dim cuser As TerminalUser = GetByName(UserName)
            If cuser Is Nothing Then Return LogonReturns.WrongUserOrPassword
            Return LogonUser(cuser, Password, MaxRetry, LockMinutes, LastLogonIP, LastClientVersion)
        Catch ex As Exception
            Trace.WriteLine(TORBELIO.Terminal.TerminalData.Language.TD_Caption(26) & ex.ToString)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Loads by ID through Create and then checks like the name overload. IDs of zero or below get
    ''' WrongUserOrPassword before any query, and an ID without a row gets the same.
    ''' </summary>
    Public Shared Function LogonUser(ByVal ID As Integer, ByVal Password As String, ByVal MaxRetry As Integer, ByVal LockMinutes As Integer, ByVal LastLogonIP As String, ByVal LastClientVersion As String) As LogonReturns
        Try
            If ID <= 0 Then Return LogonReturns.WrongUserOrPassword
            Dim cuser As TerminalUser = Create(ID)
            If cuser Is Nothing Then Return LogonReturns.WrongUserOrPassword
            Return LogonUser(cuser, Password, MaxRetry, LockMinutes, LastLogonIP, LastClientVersion)
        Catch ex As Exception
            Trace.WriteLine(TORBELIO.Terminal.TerminalData.Language.TD_Caption(26) & ex.ToString)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Checks a password for an already loaded user and maintains its lock state. UserIsLockedValue
    ''' counts failed attempts and becomes -1 once MaxRetry is reached. LockMinutes -1 keeps a lock
    ''' until it is cleared elsewhere, a positive value lets it expire after that many minutes, and
    ''' 0 turns counting off. Every state change is saved at once; exceptions are traced and
    ''' rethrown.
    ''' </summary>
    Public Shared Function LogonUser(ByVal cuser As TerminalUser, ByVal Password As String, ByVal MaxRetry As Integer, ByVal LockMinutes As Integer, ByVal LastLogonIP As String, ByVal LastClientVersion As String) As LogonReturns
        Try
            If cuser Is Nothing Then Return LogonReturns.WrongUserOrPassword
            ' Disabled users are rejected before the lock or the password is looked at. They
            ' neither add to the retry counter nor renew a lock.
            If Not cuser.Enabled Then Return LogonReturns.UserDisabled

            Select Case cuser.UserIsLocked
                Case True

                    ' For a locked user, -1 ends here. A positive value ends here while
                    ' UserLockDate plus LockMinutes is still ahead: locked at 10:00 with
                    ' LockMinutes 15 blocks until 10:15. Zero, values below -1 and expired locks
                    ' fall through to the password check.
                    Select Case LockMinutes
                        Case -1 'Permanent lock - Keine OnLine Deaktivierung möglich
                            Return LogonReturns.UserLocked
                        Case Is > 0
                            If cuser.UserLockDate.AddMinutes(LockMinutes) > DateTime.Now Then Return LogonReturns.UserLocked
                    End Select

                    ' Both sides are trimmed and compared case-sensitively, because ignoreCase is
                    ' False. cuser.Password yields the decrypted value, so the input is compared
                    ' as plain text. A Nothing Password throws on Trim and ends in the Catch.
                    If String.Compare(cuser.Password.Trim, Password.Trim, False) = 0 Then
                        ' True at this point, since the outer case already required the lock. It
                        ' clears the lock and writes a UserUnlocked information entry to
                        ' TerminalLog before the logon data is updated.
                        If cuser.UserIsLocked = True Then
                            cuser.UserIsLockedValue = 0
                            Dim CL As New TerminalLog
                            CL.EventID = TerminalLog.EventIDs.UserUnlocked
                            CL.EventType = TerminalLog.EventTypes.Information
                            CL.SaaSServer = Connection.ComputerName
                            CL.UserID = cuser.ID
                            CL.Message = TORBELIO.Terminal.TerminalData.Language.TD_Caption(27)
                            CL.Save()
                        End If

                        cuser.LastLogon = DateTime.Now
                        cuser.LastLogonIP = LastLogonIP
                        ' On this path an empty LastClientVersion keeps the stored value. The
                        ' unlocked path below overwrites it even with an empty string.
                        If Not String.IsNullOrEmpty(LastClientVersion) Then
                            cuser.LastClientVersion = LastClientVersion
                        End If
                        cuser.LogonCounter += 1

                        ' One Save stores the cleared lock, LastLogon, LastLogonIP, the client
                        ' version and the incremented LogonCounter together.
                        cuser.Save()
                        Return LogonReturns.OK
                    Else
                        ' A wrong password for a locked user. With LockMinutes 0 nothing changes.
                        ' Otherwise UserLockDate is reset to now, so the lock period restarts:
                        ' with LockMinutes 15, a lock from 10:00 and a wrong try at 10:20, the
                        ' user stays locked until 10:35.
                        Select Case LockMinutes
                            Case 0
                                Return LogonReturns.WrongUserOrPassword
                            Case Else
                                cuser.UserLockDate = DateTime.Now
                                cuser.Save()
                                Return LogonReturns.UserLocked
                        End Select
                    End If

                Case Else
                    ' A successful logon of an unlocked user resets the failed-attempt count to 0
                    ' and writes LastClientVersion even when it is empty.
                    If String.Compare(cuser.Password.Trim, Password.Trim, False) = 0 Then
                        cuser.LastLogon = DateTime.Now
                        cuser.LastLogonIP = LastLogonIP
                        cuser.LastClientVersion = LastClientVersion
                        cuser.UserIsLockedValue = 0
                        cuser.LogonCounter += 1
                        cuser.Save()
                        Return LogonReturns.OK
                    ElseIf Not LockMinutes = 0 Then
                        ' The lock is set when the count after this attempt reaches MaxRetry. With
                        ' MaxRetry 3 the value goes 0, 1, 2, and the third wrong password sets -1.
                        ' A MaxRetry of 0 or 1 locks on the first failure.
                        If cuser.UserIsLockedValue + 1 >= MaxRetry Then
                            ' The attempt that triggers the lock still returns
                            ' WrongUserOrPassword; only later calls see UserLocked. The user is
                            ' saved before the warning entry is written to TerminalLog.
                            cuser.UserIsLockedValue = -1
                            cuser.UserLockDate = DateTime.Now
                            cuser.Save()

                            Dim CL As New TerminalLog

                            CL.EventID = TerminalLog.EventIDs.UserLocked

                            CL.EventType = TerminalLog.EventTypes.Warning
                            CL.SaaSServer = Connection.ComputerName
                            CL.UserID = cuser.ID
                            CL.Message = TORBELIO.Terminal.TerminalData.Language.TD_Caption(28)
                            CL.Save()

                            Return LogonReturns.WrongUserOrPassword
                        Else
                            ' Below the threshold the counter is only incremented and saved.
                            cuser.UserIsLockedValue += 1
                            cuser.Save()
                            Return LogonReturns.WrongUserOrPassword
                        End If
                    Else
                        Return LogonReturns.WrongUserOrPassword
                    End If
            End Select
        Catch ex As Exception
            Trace.WriteLine(TORBELIO.Terminal.TerminalData.Language.TD_Caption(26) & ex.ToString)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Finds the first TS_User row whose UserDef01Integer and UserDef01String both match. No match
    ''' or any exception gives Nothing; exceptions go to Connection.LogException and are not thrown.
    ''' </summary>
    Public Shared Function CreateByUserDef01(ByVal UserDef01Integer As Integer, ByVal UserDef01Str As String) As TerminalUser
        Dim retVal As TerminalUser = Nothing
        Dim Data As DataTable = Nothing
        Dim db As New DataHandler
        Try
            db.CommandText = "select * from TS_User where UserDef01Integer = @UserDef01Integer AND UserDef01String = @UserDef01String"
            db.Prarameter.Add("@UserDef01Integer", UserDef01Integer)
            db.Prarameter.Add("@UserDef01String", UserDef01Str)
            Data = db.ExecuteReader()
            If Not Data Is Nothing Then
                If Data.Rows.Count > 0 Then retVal = New TerminalUser(Data.Rows(0))
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            ' The DataHandler is disposed in Finally on every path, including the Nothing result
            ' after a logged exception. The other query functions below keep the same pattern.
            db.Dispose()
            db = Nothing
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Creates a new user from this one under NewUserNumber and duplicates its server access
    ''' entries and application assignments. It returns Nothing without writing anything when the
    ''' number is empty or GetByName already finds it. The copy keeps every other field, including
    ''' the stored password form and the flags.
    ''' </summary>
    Public Function CopyUser(ByVal NewUserNumber As String) As TerminalUser
        If String.IsNullOrEmpty(NewUserNumber) Then Return Nothing
        If UserNumberExists(NewUserNumber) = True Then Return Nothing
        ' Clone copies ID, SetupID and IsNewDatabaseObject, so all three are reset below.
        ' Otherwise Save would run an UPDATE against this user's row instead of inserting a new
        ' one.
        Dim CLoned As TerminalUser = Me.Clone
        CLoned.NumberUser = NewUserNumber
        CLoned.IsNewDatabaseObject = True
        CLoned.ID = 0
        CLoned.NewSetupID()
        ' The copy must be saved first, because the INSERT fills CLoned.ID and the child rows
        ' below use it as UserID.
        CLoned.Save()
        ' Access entries are read for the source user's ID. Each clone is saved before its
        ' applications are copied, since the saved clone's new ID becomes their AccessListID.
        Dim TerminalAllowServerUsers As TerminalAllowServerUserCollection = TerminalAllowServerUser.GetListByUserID(Me.ID)
        If Not TerminalAllowServerUsers Is Nothing AndAlso TerminalAllowServerUsers.Count > 0 Then
            Dim NewTerminalAllowServerUsers As New List(Of TerminalAllowServerUser)
            Dim CurTerminalAllowServerUser As TerminalAllowServerUser
            For Each CurTerminalAllowServerUser In TerminalAllowServerUsers
                Dim NewTerminalAllowServerUser As TerminalAllowServerUser = CurTerminalAllowServerUser.Clone
                NewTerminalAllowServerUser.UserID = CLoned.ID
                NewTerminalAllowServerUser.IsNewDatabaseObject = True
                NewTerminalAllowServerUser.ID = 0
                NewTerminalAllowServerUser.Save()
                Dim CurTerminalUserApps As TerminalUserApps
                ' Application assignments are fetched per source access entry, so each copy lands
                ' under the matching new access entry of the new user.
                For Each CurTerminalUserApps In TerminalUserApps.GetListByUserAndAccessListIDWithAppData(Me.ID, CurTerminalAllowServerUser.ID)
                    Dim CurTerminalUserAppsClone As TerminalUserApps = CurTerminalUserApps.Clone
                    CurTerminalUserAppsClone.AccessListID = NewTerminalAllowServerUser.ID
                    CurTerminalUserAppsClone.UserID = CLoned.ID
                    CurTerminalUserAppsClone.IsNewDatabaseObject = True
                    CurTerminalUserAppsClone.ID = 0
                    CurTerminalUserAppsClone.Save()
                Next
            Next
        End If
        Return CLoned
    End Function
    ''' <summary>
    ''' A non-empty number counts as existing when GetByName finds a TV_User row for it. GetByName
    ''' returns Nothing after a logged error, so a failed query also reports False.
    ''' </summary>
    Public Shared Function UserNumberExists(ByVal UserNumber As String) As Boolean
        If String.IsNullOrEmpty(UserNumber) Then Return False
        Dim cuser As TerminalUser = GetByName(UserNumber)
        If cuser Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Loads a user by ID from TV_User. It returns Nothing when no row matches or when the query or
    ''' the row conversion fails; failures go to Connection.LogException.
    ''' </summary>
    Public Shared Function Create(ByVal iD As Integer) As TerminalUser
        Dim retVal As TerminalUser = Nothing
        Dim Data As DataTable = Nothing
        Dim db As New DataHandler
        Try
            db.CommandText = "SELECT * FROM TV_User WHERE ID = @ID"
            db.Prarameter.Add("@ID", iD)
            Data = db.ExecuteReader()
            If Not Data Is Nothing Then
                If Data.Rows.Count > 0 Then retVal = New TerminalUser(Data.Rows(0))
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            db.Dispose()
            db = Nothing
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Looks a user up by SetupID in TS_User and returns the first matching row or Nothing, with
    ''' the same error handling as Create.
    ''' </summary>
    Public Shared Function CreateBySetupID(ByVal NewSetupiD As Guid) As TerminalUser
        Dim retVal As TerminalUser = Nothing
        Dim Data As DataTable = Nothing
        Dim db As New DataHandler
        Try
            db.CommandText = "select * from TS_User where SetupiD = @SetupiD"
            db.Prarameter.Add("@SetupiD", NewSetupiD)
            Data = db.ExecuteReader()
            If Not Data Is Nothing Then
                If Data.Rows.Count > 0 Then retVal = New TerminalUser(Data.Rows(0))
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            db.Dispose()
            db = Nothing
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Deletes the TS_User row, then the user's properties through
    ''' TerminalUserProperty.DeleteByUserID, and returns the affected row count of the first
    ''' statement. Property rows are removed even when no user row matched. On any exception the
    ''' error is logged and 0 is returned.
    ''' </summary>
    Public Shared Function Delete(ByVal iD As Integer) As Integer
        Dim db As New DataHandler
        Try
            db.CommandText = "DELETE FROM TS_User WHERE ID = @ID"
            db.Prarameter.Add("@ID", iD)
            Dim RC As Integer = db.ExecuteNonQuery()
            TerminalUserProperty.DeleteByUserID(iD)
            Return RC
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            db.Dispose()
            db = Nothing
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Both overloads hand this user's ID to TerminalScript. The second one narrows the result to a
    ''' single event ID.
    ''' </summary>
    Public Function GetScriptsForUser() As TerminalScriptCollection
        Return TerminalScript.GetScriptsForUser(Me.ID)
    End Function
    Public Function GetScriptsForUser(ByVal EventID As Integer) As TerminalScript
        Return TerminalScript.GetScriptsForUser(Me.ID, EventID)
    End Function
    ''' <summary>
    ''' Finds a user by NumberUser in TV_User and returns the first row or Nothing. LogonUser and
    ''' UserNumberExists depend on it.
    ''' </summary>
    Public Shared Function GetByName(ByVal Name As String) As TerminalUser
        Dim retVal As TerminalUser = Nothing
        Dim Data As DataTable = Nothing
        Dim db As New DataHandler
        Try
            db.CommandText = "select * from TV_User where NumberUser = @NumberUser"
            db.Prarameter.Add("@NumberUser", Name)
            Data = db.ExecuteReader()
            If Not Data Is Nothing Then
                If Data.Rows.Count > 0 Then retVal = New TerminalUser(Data.Rows(0))
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            db.Dispose()
            db = Nothing
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Counts the IDs in vs_User. Integer.MaxValue is returned when the scalar is Nothing or
    ''' anything fails, so an unknown count compares as larger than any real one. DirectCast needs a
    ''' boxed Integer; a DBNull or another numeric type raises and also ends in MaxValue.
    ''' </summary>
    Public Shared Function GetListUser() As Integer
        Dim retVal As Integer = Integer.MaxValue
        Dim db As New DataHandler

        Try
            db.CommandType = CommandType.Text
            db.CommandText = "select count(ID) from vs_User"
            Dim myCount As Object = db.ExecuteScalar()
            If myCount Is Nothing Then Exit Try
            retVal = DirectCast(myCount, Integer)
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            db.Dispose()
            db = Nothing
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Returns every TV_User row as a TerminalUser in a collection that is never Nothing. If one
    ''' row fails to convert, the exception ends the loop. Users added before it stay in the
    ''' returned collection, and the remaining rows are dropped after logging.
    ''' </summary>
    Public Shared Function GetList() As TerminalUserCollection
        Dim retVal As New TerminalUserCollection
        Dim Data As DataTable = Nothing
        Dim db As New DataHandler
        Try
            db.CommandText = "select * from TV_User"
            Data = db.ExecuteReader()
            If Not Data Is Nothing Then
                If Data.Rows.Count > 0 Then
                    Dim row As DataRow
                    For Each row In Data.Rows
                        ' Add returns an index that is not needed; the local only receives it.
                        Dim dummy As Integer = retVal.Add(New TerminalUser(row))
                    Next
                End If
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            db.Dispose()
            db = Nothing
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Same as GetList, limited to users whose CreatedByUser equals ByUser.
    ''' </summary>
    Public Shared Function GetList(ByVal ByUser As String) As TerminalUserCollection
        Dim retVal As New TerminalUserCollection
        Dim Data As DataTable = Nothing
        Dim db As New DataHandler
        Try
            db.CommandText = "select * from TV_User where CreatedByUser = @CreatedByUser"
            db.Prarameter.Add("@CreatedByUser", ByUser)
            Data = db.ExecuteReader()
            If Not Data Is Nothing Then
                If Data.Rows.Count > 0 Then
                    Dim row As DataRow
                    For Each row In Data.Rows
                        Dim dummy As Integer = retVal.Add(New TerminalUser(row))
                    Next
                End If
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            db.Dispose()
            db = Nothing
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Enabled users except the one with the given ID. An ID that matches no row excludes nobody,
    ''' so all enabled users come back.
    ''' </summary>
    Public Shared Function GetListEnableWithOut(ByVal ID As Integer) As TerminalUserCollection
        Dim retVal As New TerminalUserCollection
        Dim Data As DataTable = Nothing
        Dim db As New DataHandler
        Try
            db.CommandText = "select * from TV_User where Enabled=1 and ID <> @ID"
            db.Prarameter.Add("@ID", ID)
            Data = db.ExecuteReader()
            If Not Data Is Nothing Then
                If Data.Rows.Count > 0 Then
                    Dim row As DataRow
                    For Each row In Data.Rows
                        retVal.Add(New TerminalUser(row))
                    Next
                End If
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            db.Dispose()
            db = Nothing
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' All users with Enabled = 1, with the same partial-result behaviour on a failing row as
    ''' GetList.
    ''' </summary>
    Public Shared Function GetListEnable() As TerminalUserCollection
        Dim retVal As New TerminalUserCollection
        Dim Data As DataTable = Nothing
        Dim db As New DataHandler
        Try
            db.CommandText = "select * from TV_User where Enabled=1"
            Data = db.ExecuteReader()
            If Not Data Is Nothing Then
                If Data.Rows.Count > 0 Then
                    Dim row As DataRow
                    For Each row In Data.Rows
                        retVal.Add(New TerminalUser(row))
                    Next
                End If
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            db.Dispose()
            db = Nothing
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Filters on the IsTemplate column of TV_User, not on the IsTemplate bit of UserFlag in
    ''' memory.
    ''' </summary>
    Public Shared Function GetListTemplates() As TerminalUserCollection
        Dim retVal As New TerminalUserCollection
        Dim Data As DataTable = Nothing
        Dim db As New DataHandler
        Try
            db.CommandText = "select * from TV_User where IsTemplate = 1"
            Data = db.ExecuteReader()
            If Not Data Is Nothing Then
                If Data.Rows.Count > 0 Then
                    Dim row As DataRow
                    For Each row In Data.Rows
                        Dim dummy As Integer = retVal.Add(New TerminalUser(row))
                    Next
                End If
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            db.Dispose()
            db = Nothing
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Removes a named property from the database and from the cache. It returns False for unsaved
    ''' users, empty names and names not present. The lookup is case-sensitive, because the
    ''' dictionary uses the default string comparer.
    ''' </summary>
    Public Function DeleteUserProperty(ByVal Name As String) As Boolean
        If Me._isNewDatabaseObject Then Return False
        If String.IsNullOrEmpty(Name) Then Return False
        LoadUserPropertys()
        Dim Prop As TerminalUserProperty = Nothing
        If Me._userProperties.TryGetValue(Name, Prop) Then
            ' The database row is deleted first, by the property's own ID; the cache entry is
            ' removed afterwards.
            TerminalUserProperty.Delete(Prop.ID)
            Dim dummy As Boolean = Me._userProperties.Remove(Name)
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' True only for saved users whose property cache holds the name. The first call loads the
    ''' cache from the database.
    ''' </summary>
    Public Function ContainsUserProperty(ByVal Name As String) As Boolean
        If Me._isNewDatabaseObject Then Return False
        If String.IsNullOrEmpty(Name) Then Return False
        LoadUserPropertys()
        Return Me._userProperties.ContainsKey(Name)
    End Function
    ''' <summary>
    ''' Default property, so user("Name") reads or writes a named property. Reading returns Nothing
    ''' for unsaved users, empty names and unknown names, so a Nothing result cannot be told apart
    ''' from a missing entry. Writing is ignored for unsaved users, Nothing values and empty names.
    ''' Otherwise an existing entry is updated and saved, or a new TerminalUserProperty is created,
    ''' saved and cached.
    ''' </summary>
    Default Public Property UserProperty(ByVal Name As String) As Object
        Get
            ' The empty branches act as guards: an unsaved user or an empty name falls through to
            ' Return Nothing.
            If Me._isNewDatabaseObject Then
            ElseIf String.IsNullOrEmpty(Name) Then
            Else
                LoadUserPropertys()
                If Me._userProperties.ContainsKey(Name) Then
                    Return Me._userProperties.Item(Name).Value
                End If
            End If
            Return Nothing
        End Get
        Set(ByVal Value As Object)

            ' Assigning Nothing does not delete a property; only DeleteUserProperty does that.
            If Me._isNewDatabaseObject Then
            ElseIf Value Is Nothing Then
            ElseIf String.IsNullOrEmpty(Name) Then
            Else

                LoadUserPropertys()
                If Me._userProperties.ContainsKey(Name) Then
                    Dim Prop As TerminalUserProperty = Me._userProperties.Item(Name)
                    Prop.Value = Value
                    Prop.Save()
                Else
                    ' A new property is bound to this user's current _id, which is why unsaved
                    ' users, whose ID is still 0, are refused above.
                    Dim Prop As New TerminalUserProperty
                    Prop.UserID = Me._id
                    Prop.PropertyName = Name
                    Prop.Value = Value
                    Prop.Save()
                    Me._userProperties.Add(Name, Prop)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Fills the cache once per object. Later calls do nothing until _userProperties is Nothing
    ''' again, which only Clone sets, so changes made through other TerminalUser objects are not
    ''' seen. When the list holds several entries with the same PropertyName, the first one wins and
    ''' the rest are skipped, so Add cannot throw on a duplicate key.
    ''' </summary>
    Private Sub LoadUserPropertys()
        If Me._userProperties Is Nothing Then
            Me._userProperties = New Dictionary(Of String, TerminalUserProperty)
            Dim PropList As TerminalUserPropertyCollection = TerminalUserProperty.GetListByUser(Me._id)
            If Not PropList Is Nothing Then
                Dim CurProp As TerminalUserProperty
                For Each CurProp In PropList
                    If Not Me._userProperties.ContainsKey(CurProp.PropertyName) Then
                        Me._userProperties.Add(CurProp.PropertyName, CurProp)
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Enabled users created by ByUser, with the same error handling as GetList.
    ''' </summary>
    Public Shared Function GetListEnable(ByVal ByUser As String) As TerminalUserCollection
        Dim retVal As New TerminalUserCollection
        Dim Data As DataTable = Nothing
        Dim db As New DataHandler
        Try
            db.CommandText = "select * from TV_User where Enabled=1 and CreatedByUser = @CreatedByUser"
            db.Prarameter.Add("@CreatedByUser", ByUser)
            Data = db.ExecuteReader()
            If Not Data Is Nothing Then
                If Data.Rows.Count > 0 Then
                    Dim row As DataRow
                    For Each row In Data.Rows
                        retVal.Add(New TerminalUser(row))
                    Next
                End If
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            db.Dispose()
            db = Nothing
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Returns the user's applications as a table named Application, with icon bytes filled in from
    ''' IconPath. This overload passes an empty UserData and so gets the unfiltered list.
    ''' </summary>
    Public Function GetServerAppData(ByVal IconPath As String) As DataTable
        Return GetServerAppData(IconPath, String.Empty)
    End Function
    ''' <summary>
    ''' For ID 0 or less no query runs and an empty Application table is returned. An empty UserData
    ''' selects spGetUserServerApps2; any other value selects spGetUserFilteredServerApps2 with
    ''' UserData as the filter.
    ''' </summary>
    Public Function GetServerAppData(ByVal IconPath As String, ByVal UserData As String) As DataTable
        Dim retVal As New DataTable("Application")
        If Me.ID > 0 Then
            Dim db As New DataHandler
            Try
                If String.IsNullOrEmpty(UserData) Then
                    db.CommandText = "spGetUserServerApps2"
                    db.Prarameter.Add("@userID", Me.ID)
                Else
                    db.CommandText = "spGetUserFilteredServerApps2"
                    db.Prarameter.Add("@userID", Me.ID)
                    db.Prarameter.Add("@UserData", UserData)
                End If

                retVal = db.ExecuteReader
                If Not retVal Is Nothing AndAlso retVal.Rows.Count > 0 Then
                    retVal.TableName = "Application"
                    Dim LoadIcons As DataColumn
                    Dim RowIDX As Integer

                    ' The ApplicationIconData column is added as Byte() when the procedure does
                    ' not return it. The loop below can then treat it as null for every row.
                    If Not retVal.Columns.Contains("ApplicationIconData") Then
                        LoadIcons = retVal.Columns.Add("ApplicationIconData", GetType(Byte()))
                    End If
                    For RowIDX = 0 To retVal.Rows.Count - 1
                        Dim newRow As DataRow = retVal.Rows(RowIDX)
                        ' Only rows without icon bytes are touched. The icon file name is combined
                        ' with IconPath, and its bytes are loaded when the file exists; otherwise
                        ' the column stays null. Path.Combine returns the second part alone when
                        ' ApplicationIcon is an absolute path.
                        If newRow.IsNull("ApplicationIconData") OrElse CType(newRow("ApplicationIconData"), Byte()).Length = 0 Then
                            newRow.BeginEdit()
                            If Not newRow.IsNull("ApplicationIcon") Then
                                If Not String.IsNullOrEmpty(CStr(newRow("ApplicationIcon"))) Then
                                    Dim FFN As String = System.IO.Path.Combine(IconPath, CStr(newRow("ApplicationIcon")))
                                    If System.IO.File.Exists(FFN) Then
                                        newRow("ApplicationIconData") = IO.File.ReadAllBytes(FFN)
                                    End If
                                End If
                            End If
                            newRow.EndEdit()
                        End If
                        newRow = Nothing
                    Next

                    ' Exit Try passes the table with its loaded icons to the Return after the
                    ' block, after Finally has disposed the handler.
                    Exit Try
                End If
                ' Reached only when the procedure returned no rows; the table name is set before
                ' returning it.
                retVal.TableName = "Application"
                Return retVal
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                db.Dispose()
                db = Nothing
            End Try
        End If
        Return retVal
    End Function
    ''' <summary>
    ''' The four public overloads fill in defaults for the private worker. Without a ClientVersion,
    ''' version 1.0 is used, which is below 2.8 and gets the older column layout. Without UserData,
    ''' an empty string is sent as WTS_ID_String.
    ''' </summary>
    Public Function GetServerLogonData(ByVal SessionID As Guid, ByVal Mode As LogonDataModes) As DataTable
        Return GetServerLogonData(SessionID, "", False, New Version(1, 0), Mode)
    End Function
    Public Function GetServerLogonData(ByVal SessionID As Guid, ByVal ClientVersion As Version, ByVal Mode As LogonDataModes) As DataTable
        Return GetServerLogonData(SessionID, "", False, ClientVersion, Mode)
    End Function
    Public Function GetServerLogonData(ByVal SessionID As Guid, ByVal UserData As String, ByVal Mode As LogonDataModes) As DataTable
        Return GetServerLogonData(SessionID, UserData, True, New Version(1, 0), Mode)
    End Function
    Public Function GetServerLogonData(ByVal SessionID As Guid, ByVal UserData As String, ByVal ClientVersion As Version, ByVal Mode As LogonDataModes) As DataTable
        Return GetServerLogonData(SessionID, UserData, True, ClientVersion, Mode)
    End Function
    ''' <summary>
    ''' Fetches the servers and sessions the user may open through spGetUserServerLogon2 and adds
    ''' client-side columns. It assigns pool accounts in ClientLogon mode and records the NT user
    ''' per server access entry. Finally it trims the client-logon columns by client version. For ID
    ''' 0 or less an empty Sessions table is returned without a query.
    ''' </summary>
    Private Function GetServerLogonData(ByVal logonSessionID As Guid,
                                        ByVal wtsUserData As String,
                                        ByVal useUserData As Boolean,
                                        ByVal clientVersion As Version,
                                        ByVal dataMode As LogonDataModes) As DataTable
        Dim retVal As New DataTable("Sessions")
        If Me.ID > 0 Then
            Dim db As New DataHandler
            Try

                db.CommandText = "spGetUserServerLogon2"
                db.Prarameter.Add("@userID", Me.ID)
                db.Prarameter.Add("@WTS_ID_String", wtsUserData)
                retVal = db.ExecuteReader
                Dim ColFlags As Integer = 0
                ' ColFlags becomes 1 for clients at version 2.8 or later. 2.8.0 and 3.0 qualify;
                ' 2.7.9 and the default 1.0 of the short overloads do not. It decides below which
                ' client-logon values are copied and which columns are removed.
                If clientVersion.CompareTo(New Version(2, 8)) >= 0 Then
                    ColFlags += 1
                End If
                If Not retVal Is Nothing Then
                    retVal.TableName = "Sessions"
                    ' These thirteen columns are added without a check, so the procedure's result
                    ' must not contain any of them already. DataColumnCollection.Add throws on a
                    ' duplicate name, and the whole call then ends in the Catch.
                    Dim ClientLogonID As DataColumn = retVal.Columns.Add("ClientLogonID", GetType(Guid))
                    Dim OverrideAppName As DataColumn = retVal.Columns.Add("OverrideAppName", GetType(String))
                    Dim OverrideStartupMode As DataColumn = retVal.Columns.Add("OverrideStartupMode", GetType(Integer))
                    Dim OverrideAppPath As DataColumn = retVal.Columns.Add("OverrideAppPath", GetType(String))
                    retVal.Columns.Add("OverrideAppArguments", GetType(String))
                    Dim OverrideWindowState As DataColumn = retVal.Columns.Add("OverrideWindowState", GetType(Integer))
                    Dim OverrideWorkingDirectory As DataColumn = retVal.Columns.Add("OverrideWorkingDirectory", GetType(String))
                    Dim OverrideServerName As DataColumn = retVal.Columns.Add("OverrideServerName", GetType(String))
                    retVal.Columns.Add("TerminalUserPoolID", GetType(Integer))
                    Dim LoadBalancingValue As DataColumn = retVal.Columns.Add("LoadBalancingValue", GetType(Integer))
                    Dim OverrideDomain As DataColumn = retVal.Columns.Add("OverrideDomain", GetType(String))
                    Dim ServerPoolCount As DataColumn = retVal.Columns.Add("ServerPoolCount", GetType(Integer))
                    Dim ClientLogonOptions As DataColumn = retVal.Columns.Add("ClientLogonOptions", GetType(Integer))
                    Dim RowIDX As Integer
                    ' With no rows, the same column trimming as after the loop is applied before
                    ' returning. When ClientLogonMode is present, the other removed columns must
                    ' be present too, since Remove throws for an unknown name.
                    If Not retVal.Rows.Count > 0 Then
                        If retVal.Columns.Contains("ClientLogonMode") Then
                            ' Clients below 2.8 lose OverrideHidden, WorkflowKey and WorkflowIV in
                            ' addition to the four ClientLogon columns. Newer clients keep those
                            ' three, and only the ClientLogon columns are dropped.
                            If ColFlags = 0 Then
                                retVal.Columns.Remove("ClientLogonMode")
                                retVal.Columns.Remove("ClientLogonKey")
                                retVal.Columns.Remove("ClientLogonIV")
                                retVal.Columns.Remove("ClientLogonUserID")
                                retVal.Columns.Remove("OverrideHidden")
                                retVal.Columns.Remove("WorkflowKey")
                                retVal.Columns.Remove("WorkflowIV")
                            Else
                                retVal.Columns.Remove("ClientLogonMode")
                                retVal.Columns.Remove("ClientLogonKey")
                                retVal.Columns.Remove("ClientLogonIV")
                                retVal.Columns.Remove("ClientLogonUserID")
                            End If
                        End If
                        Return retVal
                    End If

                    For RowIDX = 0 To retVal.Rows.Count - 1
                        Dim newRow As DataRow = retVal.Rows(RowIDX)
                        newRow.BeginEdit()
                        ' ServerPoolCount is derived from UseOwnPool: 2 when the row uses its own
                        ' pool, 1 otherwise. UseOwnPool must be a non-null column of the result,
                        ' or CType throws.
                        If CType(newRow("UseOwnPool"), Boolean) = True Then
                            newRow("ServerPoolCount") = 2
                        Else
                            newRow("ServerPoolCount") = 1

                        End If
                        ' Each row starts with startup mode 0, an empty override name and the
                        ' caller's session ID. The pool branch below may change the first two.
                        newRow("OverrideStartupMode") = 0
                        newRow("OverrideAppName") = ""
                        newRow("ClientLogonID") = logonSessionID

                        If retVal.Columns.Contains("ClientLogonMode") Then
                            If ColFlags > 0 Then
                                ' For clients of version 2.8 or later and rows with
                                ' ClientLogonMode 1, ClientLogonKey, ClientLogonIV and
                                ' ClientLogonUserID are copied into WorkflowMode,
                                ' OverrideMaximizedWindow and OverrideUserID. The ClientLogon
                                ' columns are removed at the end, so the client receives these
                                ' values only under the new names.
                                If newRow("ClientLogonMode") = 1 Then
                                    newRow("WorkflowMode") = newRow("ClientLogonKey")
                                    newRow("OverrideMaximizedWindow") = newRow("ClientLogonIV")
                                    newRow("OverrideUserID") = newRow("ClientLogonUserID")

                                End If
                            End If
                        End If
                        ' Rows with UsePool 1 need an account from the server's pool. When the
                        ' result has a TerminalUserID column and LoginParameter carries the
                        ' OwnUser bit, the locked variant is used with the server's
                        ' PoolLogOffTimeOutMin, and the account is bound to this user below.
                        ' Otherwise any unused account of the server is offered.
                        If newRow("UsePool") = 1 Then
                            Dim AvalUsers As TerminalUserPoolCollection
                            Dim IsOwnPool As Boolean = False
                            If retVal.Columns.Contains("TerminalUserID") Then

                                If (CInt(newRow("LoginParameter")) And LoginParameters.OwnUser) = LoginParameters.OwnUser Then
                                    AvalUsers = TerminalUserPool.GetUnUsedListByServerLocked(CType(newRow("ServerID"), Integer), TerminalServer.GetByID(CType(newRow("ServerID"), Integer)).PoolLogOffTimeOutMin)
                                    IsOwnPool = True
                                Else
                                    AvalUsers = TerminalUserPool.GetUnUsedListByServer(CType(newRow("ServerID"), Integer))
                                End If
                            Else
                                AvalUsers = TerminalUserPool.GetUnUsedListByServer(CType(newRow("ServerID"), Integer))
                            End If

                            ' With no free account, the NT credentials are blanked,
                            ' OverrideStartupMode is set to 1, OverrideAppName carries a warning
                            ' text and TerminalUserPoolID is 0.
                            If AvalUsers.Count = 0 Then
                                newRow("NTUser") = ""
                                newRow("NTDomain") = ""
                                newRow("NTPassword") = ""
                                newRow("OverrideStartupMode") = 1
                                newRow("OverrideAppName") = TORBELIO.Terminal.TerminalData.Language.TD_Warning3
                                newRow("TerminalUserPoolID") = 0
                            Else
                                ' Only ClientLogon reserves the first free account. Its counter is
                                ' incremented and its credentials and ID are copied into the row;
                                ' for an own pool it is also bound to this user, the current time
                                ' and the session ID before being saved. WebLogon does nothing
                                ' here, so the row keeps the NT values from the procedure and
                                ' TerminalUserPoolID stays null.
                                Select Case dataMode

                                    Case LogonDataModes.ClientLogon
                                        AvalUsers.Item(0).IncrementCounter()
                                        newRow("NTUser") = AvalUsers.Item(0).User
                                        newRow("NTDomain") = AvalUsers.Item(0).Domain
                                        newRow("NTPassword") = AvalUsers.Item(0).Password
                                        newRow("TerminalUserPoolID") = AvalUsers.Item(0).ID
                                        If IsOwnPool Then
                                            AvalUsers.Item(0).UsedByUser = Me.ID
                                            AvalUsers.Item(0).LastUse = DateTime.Now
                                            AvalUsers.Item(0).SessionID = logonSessionID
                                        End If
                                        AvalUsers.Item(0).Save()
                                    Case LogonDataModes.WebLogon

                                End Select

                            End If
                        End If
                        ' When the row belongs to an access entry, that entry records the NT user
                        ' now in the row. This may be the pool account just assigned or the blank
                        ' name set above.
                        If newRow("AllowServerUserID") > 0 Then
                            TerminalAllowServerUser.UpdateLastUser(CType(newRow("AllowServerUserID"), Integer), CType(newRow("NTUser"), String))
                        End If

                        newRow.EndEdit()
                        newRow = Nothing
                    Next
                    ' After all rows are processed, the client-logon columns are removed by the
                    ' same rule as in the empty case.
                    If retVal.Columns.Contains("ClientLogonMode") Then
                        If ColFlags = 0 Then
                            retVal.Columns.Remove("ClientLogonMode")
                            retVal.Columns.Remove("ClientLogonKey")
                            retVal.Columns.Remove("ClientLogonIV")
                            retVal.Columns.Remove("ClientLogonUserID")
                            retVal.Columns.Remove("OverrideHidden")
                            retVal.Columns.Remove("WorkflowKey")
                            retVal.Columns.Remove("WorkflowIV")
                        Else
                            retVal.Columns.Remove("ClientLogonMode")
                            retVal.Columns.Remove("ClientLogonKey")
                            retVal.Columns.Remove("ClientLogonIV")
                            retVal.Columns.Remove("ClientLogonUserID")
                        End If
                    End If
                    ' Exit Try hands the filled table to the Return after the block once Finally
                    ' has disposed the handler.
                    Exit Try
                End If
                ' Reached only when the procedure returned Nothing, which is then returned as
                ' well.
                Return retVal
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                db.Dispose()
                db = Nothing
            End Try
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Writes all fields to TD_User. New objects get an INSERT that also selects the generated ID
    ''' and WebID through SCOPE_IDENTITY(); existing ones get an UPDATE by ID. LastToken and
    ''' DateToken are in neither column list, so only SaveToken stores them. Failures go to
    ''' Connection.LogException and are not rethrown, and IsNewDatabaseObject then keeps its old
    ''' value.
    ''' </summary>
    Public Overridable Sub Save()
        Dim tmpReader As DataTable = Nothing
        Dim db As New DataHandler

        Try

            If IsNewDatabaseObject Then
                db.Prarameter.Add("@LastToken", LastToken)
                db.Prarameter.Add("@DateToken", DateToken)
                db.CommandText = "INSERT INTO TD_User (" &
                    "SetupID, NumberUser, Password, Enabled, Title, Name, FirstName, Company, Phone, Email, StartAtDate, CreatedByUser, EndAtDate, MaxSessionTime, DayStartHour, " &
                    "DayStartMinute, DayEndHour, DayEndMinute, NoWeekEnd, LogonCounter, MaxLogonCount, UsePoolUser, NeedToken, Flag, BESID, Language, UserDef01Integer, " &
                    "UserDef02Integer, UserDef03Integer, UserDef04Integer, UserDef01String, UserDef02String, UserDef03String, UserDef04String, TemplateID, UseDirectAuthTemplate, TokenSystem, UserIsLockedValue, UserLockDate, HtmlStarterPage, LastLogon, LastClientVersion, LastLogonIP, ClientTemplateFolder, ClientOutputName, OrginLastLogonUser, OrginLastLogonDomain, ScriptStarterPage, MsgBoxTemplate, ClientScriptTemplate, ClientUpdateFlags, MsgBoxTemplateCounter,ClientOptions,ClientFlags,AlternateLocalDetectUrl,AlternateLocalTestResult,ClientPlugIns) VALUES (" &
                    "@SetupID, @NumberUser, @Password, @Enabled, @Title, @Name, @FirstName, @Company, @Phone, @Email, @StartAtDate, @CreatedByUser, @EndAtDate, @MaxSessionTime, @DayStartHour, " &
                    "@DayStartMinute, @DayEndHour, @DayEndMinute, @NoWeekEnd, @LogonCounter, @MaxLogonCount, @UsePoolUser, @NeedToken, @Flag, @BESID, @Language, @UserDef01Integer, " &
                    "@UserDef02Integer, @UserDef03Integer, @UserDef04Integer, @UserDef01String, @UserDef02String, @UserDef03String, @UserDef04String, @TemplateID, @UseDirectAuthTemplate, @TokenSystem, @UserIsLockedValue, @UserLockDate, @HtmlStarterPage, @LastLogon, @LastClientVersion, @LastLogonIP, @ClientTemplateFolder, @ClientOutputName, @OrginLastLogonUser, @OrginLastLogonDomain, @ScriptStarterPage, @MsgBoxTemplate, @ClientScriptTemplate, @ClientUpdateFlags, @MsgBoxTemplateCounter,@ClientOptions,@ClientFlags,@AlternateLocalDetectUrl,@AlternateLocalTestResult,@ClientPlugIns) SELECT ID, WebID FROM TD_User WHERE ID = SCOPE_IDENTITY()"
            Else
                db.Prarameter.Add("@ID", ID)


                db.CommandText = "UPDATE TD_User SET " &
                    "SetupID = @SetupID, " &
                    "NumberUser = @NumberUser, " &
                    "Password = @Password, " &
                    "Enabled = @Enabled, " &
                    "Title = @Title, " &
                    "Name = @Name, " &
                    "FirstName = @FirstName, " &
                    "Company = @Company, " &
                    "Phone = @Phone, " &
                    "Email = @Email, " &
                    "StartAtDate = @StartAtDate, " &
                    "CreatedByUser = @CreatedByUser, " &
                    "EndAtDate = @EndAtDate, " &
                    "MaxSessionTime = @MaxSessionTime, " &
                    "DayStartHour = @DayStartHour, " &
                    "DayStartMinute = @DayStartMinute, " &
                    "DayEndHour = @DayEndHour, " &
                    "DayEndMinute = @DayEndMinute, " &
                    "NoWeekEnd = @NoWeekEnd, " &
                    "LogonCounter = @LogonCounter, " &
                    "MaxLogonCount = @MaxLogonCount, " &
                    "UsePoolUser = @UsePoolUser, " &
                    "NeedToken = @NeedToken, " &
                    "Flag = @Flag, " &
                    "BESID = @BESID, " &
                    "Language = @Language, " &
                    "UserDef01Integer = @UserDef01Integer, " &
                    "UserDef02Integer = @UserDef02Integer, " &
                    "UserDef03Integer = @UserDef03Integer, " &
                    "UserDef04Integer = @UserDef04Integer, " &
                    "UserDef01String = @UserDef01String, " &
                    "UserDef02String = @UserDef02String, " &
                    "UserDef03String = @UserDef03String, " &
                    "UserDef04String = @UserDef04String, " &
                    "TemplateID = @TemplateID, " &
                    "UseDirectAuthTemplate = @UseDirectAuthTemplate, " &
                    "TokenSystem = @TokenSystem, " &
                    "UserIsLockedValue = @UserIsLockedValue, " &
                    "UserLockDate = @UserLockDate, " &
                    "HtmlStarterPage = @HtmlStarterPage, " &
                    "LastLogon = @LastLogon, " &
                    "LastClientVersion = @LastClientVersion, " &
                    "LastLogonIP = @LastLogonIP, " &
                    "ClientTemplateFolder = @ClientTemplateFolder, " &
                    "ClientOutputName = @ClientOutputName, " &
                    "OrginLastLogonUser = @OrginLastLogonUser, " &
                    "OrginLastLogonDomain = @OrginLastLogonDomain, " &
                    "ScriptStarterPage = @ScriptStarterPage, " &
                    "MsgBoxTemplate = @MsgBoxTemplate," &
                    "ClientScriptTemplate = @ClientScriptTemplate," &
                    "ClientUpdateFlags = @ClientUpdateFlags," &
                    "MsgBoxTemplateCounter = @MsgBoxTemplateCounter," &
                    "ClientOptions = @ClientOptions," &
                    "ClientFlags = @ClientFlags," &
                    "AlternateLocalDetectUrl = @AlternateLocalDetectUrl," &
                    "ClientPlugIns = @ClientPlugIns," &
                    "AlternateLocalTestResult = @AlternateLocalTestResult " &
                    "WHERE (ID = @ID)"

            End If
            ' These parameters serve both statements and are added after the branch; only the
            ' UPDATE also gets @ID above.
            db.Prarameter.Add("@SetupID", SetupID)
            db.Prarameter.Add("@NumberUser", NumberUser)
            ' The raw _password field is sent, not the Password property. The stored form, marked
            ' and encrypted when set through the setter, is written back rather than the decrypted
            ' text.
            db.Prarameter.Add("@Password", _password)
            db.Prarameter.Add("@Enabled", Enabled)
            db.Prarameter.Add("@Title", Title)
            db.Prarameter.Add("@Name", Name)
            db.Prarameter.Add("@FirstName", FirstName)
            db.Prarameter.Add("@Company", Company)
            db.Prarameter.Add("@Phone", Phone)
            db.Prarameter.Add("@Email", Email)
            db.Prarameter.Add("@StartAtDate", StartAtDate)
            db.Prarameter.Add("@CreatedByUser", CreatedByUser)
            db.Prarameter.Add("@EndAtDate", EndAtDate)
            db.Prarameter.Add("@MaxSessionTime", MaxSessionTime)
            db.Prarameter.Add("@DayStartHour", DayStartHour)
            db.Prarameter.Add("@DayStartMinute", DayStartMinute)
            db.Prarameter.Add("@DayEndHour", DayEndHour)
            db.Prarameter.Add("@DayEndMinute", DayEndMinute)
            db.Prarameter.Add("@NoWeekEnd", NoWeekEnd)
            db.Prarameter.Add("@LogonCounter", LogonCounter)
            db.Prarameter.Add("@MaxLogonCount", MaxLogonCount)
            db.Prarameter.Add("@UsePoolUser", UsePoolUser)
            db.Prarameter.Add("@NeedToken", NeedToken)
            ' UserFlag is stored as its integer value, matching the CInt read in the row
            ' constructor.
            db.Prarameter.Add("@Flag", CType(UserFlag, Integer))
            db.Prarameter.Add("@BESID", BESID)
            db.Prarameter.Add("@Language", Language)
            db.Prarameter.Add("@UserDef01Integer", UserDef01Integer)
            db.Prarameter.Add("@UserDef02Integer", UserDef02Integer)
            db.Prarameter.Add("@UserDef03Integer", UserDef03Integer)
            db.Prarameter.Add("@UserDef04Integer", UserDef04Integer)
            db.Prarameter.Add("@UserDef01String", UserDef01String)
            db.Prarameter.Add("@UserDef02String", UserDef02String)
            db.Prarameter.Add("@UserDef03String", UserDef03String)
            db.Prarameter.Add("@UserDef04String", UserDef04String)
            db.Prarameter.Add("@TemplateID", TemplateID)
            db.Prarameter.Add("@UseDirectAuthTemplate", UseDirectAuthTemplate)
            db.Prarameter.Add("@TokenSystem", TokenSystem)
            db.Prarameter.Add("@UserIsLockedValue", UserIsLockedValue)
            db.Prarameter.Add("@UserLockDate", UserLockDate)
            db.Prarameter.Add("@HtmlStarterPage", HtmlStarterPage)
            db.Prarameter.Add("@LastLogon", LastLogon)
            db.Prarameter.Add("@LastClientVersion", LastClientVersion)
            db.Prarameter.Add("@LastLogonIP", LastLogonIP)
            db.Prarameter.Add("@ClientTemplateFolder", ClientTemplateFolder)
            db.Prarameter.Add("@ClientOutputName", ClientOutputName)
            db.Prarameter.Add("@OrginLastLogonUser", OrginLastLogonUser)
            db.Prarameter.Add("@OrginLastLogonDomain", OrginLastLogonDomain)
            db.Prarameter.Add("@ScriptStarterPage", ScriptStarterPage)
            db.Prarameter.Add("@MsgBoxTemplate", MsgBoxTemplate)
            db.Prarameter.Add("@ClientScriptTemplate", ClientScriptTemplate)
            db.Prarameter.Add("@ClientUpdateFlags", _clientUpdateFlags)
            db.Prarameter.Add("@ClientFlags", _clientFlags)
            db.Prarameter.Add("@ClientOptions", _clientOptions)
            db.Prarameter.Add("@ClientPlugIns", _clientPlugIns)
            db.Prarameter.Add("@MsgBoxTemplateCounter", MsgBoxTemplateCounter)
            db.Prarameter.Add("@AlternateLocalDetectUrl", AlternateLocalDetectUrl)


            db.Prarameter.Add("@AlternateLocalTestResult", _alternateLocalTestResult)
            ' ExecuteReader is used for both statements, so the INSERT's trailing SELECT can
            ' return the new row. An UPDATE returns no rows, and ID then stays as it is.
            tmpReader = db.ExecuteReader()
            If Not tmpReader Is Nothing AndAlso tmpReader.Rows.Count > 0 Then
                Me._id = Convert.ToInt32(tmpReader.Rows(0)("ID"))
                ' WebID is taken from the result only for an insert; an existing row keeps the
                ' value loaded with it.
                If Me.IsNewDatabaseObject Then
                    Me._webID = CType(tmpReader.Rows(0)("WebID"), Guid)
                End If
            End If

            ' Set only after the statement ran without an exception, so a second Save after a
            ' successful insert issues an UPDATE.
            Me.IsNewDatabaseObject = False
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            db.Dispose()
            db = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Writes LastToken and the current time as DateToken directly to TD_User for a saved user, and
    ''' returns True when a row changed. Unsaved users get False without a query. The in-memory
    ''' LastToken and DateToken are not changed, so this object keeps its old values until it is
    ''' reloaded.
    ''' </summary>
    Public Function SaveToken(ByVal Token As String) As Boolean
        Dim retVal As Boolean = False
        If Me.IsNewDatabaseObject = False Then
            Dim db As New DataHandler
            Try

                db.CommandText = "UPDATE TD_User SET " &
                    "LastToken = @LastToken, " &
                    "DateToken = @DateToken " &
                    "WHERE (ID = @ID)"

                db.Prarameter.Add("@LastToken", Token)
                db.Prarameter.Add("@DateToken", Date.Now)
                db.Prarameter.Add("@ID", ID)
                If db.ExecuteNonQuery > 0 Then
                    retVal = True
                End If
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                db.Dispose()
                db = Nothing
            End Try
        End If

        Return retVal
    End Function
    ''' <summary>
    ''' Bit flags stored in the Flag column. Each member is a distinct power of two, so members
    ''' combine with Or and are tested with And: IsAdmin Or AllowClientLogon gives 5.
    ''' </summary>
    <Flags()>
    Public Enum UserFlags
        None = 0
        IsAdmin = 1
        IsMandantAdmin = 2
        AllowClientLogon = 4
        AllowWebLogon = 8
        DisallowPasswordChange = 16
        DisallowPasswordRequest = 32
        AllowMultiSessions = 64
        ExitOnCloseAccess = 128
        MinimizeOnSessionStart = 256
        DisallowClientDownload = 512
        UseDebugMode = 1024
        DownloadWithPassword = 2048
        AllwaysIncludeLogon = 4096
        IsTemplate = 8192
        PasswordAlreadyChanged = 16384
        ChangeWebPassword = 32768
        UserNoCredentials = 65536
        VPNLogout = 131072
        UseAssistent = 262144
        Active = 524288
        IsLocalUser = 1048576
    End Enum

    ''' <summary>
    ''' True only when UserIsLockedValue is -1. A count of failed attempts, however high, is not a
    ''' lock by itself.
    ''' </summary>
    Public ReadOnly Property UserIsLocked() As Boolean
        Get
            Return IIf(_userIsLockedValue = -1, True, False)
        End Get
    End Property

    Public Property UserIsLockedValue() As Integer
        Get
            Return _userIsLockedValue
        End Get
        Set(value As Integer)
            _userIsLockedValue = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the same field as UserIsLockedValue, so it gives -1 rather than a count while the user
    ''' is locked.
    ''' </summary>
    Public ReadOnly Property UserPassRetryCount() As Integer
        Get
            Return _userIsLockedValue
        End Get
    End Property

    Public Property UserLockDate() As Date
        Get
            Return _userLockDate
        End Get
        Set(value As Date)
            _userLockDate = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only; the value comes from the database when a row is loaded or inserted.
    ''' </summary>
    Public ReadOnly Property WebID() As Guid
        Get
            Return _webID
        End Get
    End Property

    Public Property BESID() As Integer
        Get
            Return _besID
        End Get
        Set(ByVal Value As Integer)
            _besID = Value
        End Set
    End Property

    Public Overridable Property Company() As String
        Get
            Return _company
        End Get
        Set(ByVal Value As String)
            _company = Value
        End Set
    End Property

    Public Overridable Property CreatedByUser() As String
        Get
            Return _createdByUser
        End Get
        Set(ByVal Value As String)
            _createdByUser = Value
        End Set
    End Property

    Public Overridable Property HtmlStarterPage() As String
        Get
            Return _htmlStarterPage
        End Get
        Set(ByVal Value As String)
            _htmlStarterPage = Value
        End Set
    End Property

    Public Overridable Property ScriptStarterPage() As String
        Get
            Return _scriptStarterPage
        End Get
        Set(ByVal Value As String)
            _scriptStarterPage = Value
        End Set
    End Property

    Public Overridable Property DateToken() As DateTime
        Get
            Return _dateToken
        End Get
        Set(ByVal Value As DateTime)
            _dateToken = Value
        End Set
    End Property

    Public Overridable Property DayEndHour() As Integer
        Get
            Return _dayEndHour
        End Get
        Set(ByVal Value As Integer)
            _dayEndHour = Value
        End Set
    End Property

    Public Overridable Property DayEndMinute() As Integer
        Get
            Return _dayEndMinute
        End Get
        Set(ByVal Value As Integer)
            _dayEndMinute = Value
        End Set
    End Property

    Public Overridable Property DayStartHour() As Integer
        Get
            Return _dayStartHour
        End Get
        Set(ByVal Value As Integer)
            _dayStartHour = Value
        End Set
    End Property

    Public Overridable Property DayStartMinute() As Integer
        Get
            Return _dayStartMinute
        End Get
        Set(ByVal Value As Integer)
            _dayStartMinute = Value
        End Set
    End Property

    Public Overridable Property Email() As String
        Get
            Return _email
        End Get
        Set(ByVal Value As String)
            _email = Value
        End Set
    End Property

    Public Overridable Property Enabled() As Boolean
        Get
            Return _enabled
        End Get
        Set(ByVal Value As Boolean)
            _enabled = Value
        End Set
    End Property

    Public Overridable Property EndAtDate() As DateTime
        Get
            Return _endAtDate
        End Get
        Set(ByVal Value As DateTime)
            _endAtDate = Value
        End Set
    End Property

    Public Overridable Property FirstName() As String
        Get
            Return _firstName
        End Get
        Set(ByVal Value As String)
            _firstName = Value
        End Set
    End Property

    ''' <summary>
    ''' Writable so that CopyUser can reset a clone to 0. Save overwrites it with the ID returned by
    ''' an INSERT.
    ''' </summary>
    Public Overridable Property ID() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting it to True makes the next Save insert a new row, as CopyUser does with a clone.
    ''' </summary>
    Public Overridable Property IsNewDatabaseObject() As Boolean
        Get
            Return _isNewDatabaseObject
        End Get
        Set(ByVal Value As Boolean)
            _isNewDatabaseObject = Value
        End Set
    End Property

    Public Property Language() As Integer
        Get
            Return _language
        End Get
        Set(ByVal Value As Integer)
            _language = Value
        End Set
    End Property


    Public Overridable Property LastToken() As String
        Get
            Return _lastToken
        End Get
        Set(ByVal Value As String)
            _lastToken = Value
        End Set
    End Property

    Public Overridable Property TokenSystem() As String
        Get
            Return _tokenSystem
        End Get
        Set(ByVal Value As String)
            _tokenSystem = Value
        End Set
    End Property

    ''' <summary>
    ''' Incremented by one on each successful LogonUser call and saved with it.
    ''' </summary>
    Public Overridable Property LogonCounter() As Integer
        Get
            Return _logonCounter
        End Get
        Set(ByVal Value As Integer)
            _logonCounter = Value
        End Set
    End Property

    Public Overridable Property MsgBoxTemplateCounter() As Integer
        Get
            Return _msgBoxTemplateCounter
        End Get
        Set(ByVal Value As Integer)
            _msgBoxTemplateCounter = Value
        End Set
    End Property

    Public Overridable Property AlternateLocalDetectUrl() As String
        Get
            Return _alternateLocalDetectUrl
        End Get
        Set(ByVal Value As String)
            _alternateLocalDetectUrl = Value
        End Set
    End Property

    Public Overridable Property AlternateLocalTestResult() As String
        Get
            Return _alternateLocalTestResult
        End Get
        Set(ByVal Value As String)
            _alternateLocalTestResult = Value
        End Set
    End Property

    ''' <summary>
    ''' ClientOptions defines only None, so any set bit of ClientOptionsValue appears in
    ''' ClientOptionsEnum as an unnamed value.
    ''' </summary>
    <Flags()>
    Public Enum ClientOptions
        None = 0
    End Enum
    <Flags()>
    Public Enum ClientFlags
        None = 0
        LoadLoaderOnly = 1
    End Enum
    ''' <summary>
    ''' ClientOptionsValue and ClientOptionsEnum are two views of the same _clientOptions integer,
    ''' so setting either changes both. The ClientFlags pair below works the same way on
    ''' _clientFlags.
    ''' </summary>
    Public Overridable Property ClientOptionsValue() As Integer
        Get
            Return _clientOptions
        End Get
        Set(ByVal Value As Integer)
            _clientOptions = Value
        End Set
    End Property
    Public Overridable Property ClientOptionsEnum() As ClientOptions
        Get
            Return CType(_clientOptions, ClientOptions)
        End Get
        Set(ByVal Value As ClientOptions)
            _clientOptions = CInt(Value)
        End Set
    End Property
    Public Overridable Property ClientFlagsValue() As Integer
        Get
            Return _clientFlags
        End Get
        Set(ByVal Value As Integer)
            _clientFlags = Value
        End Set
    End Property

    Public Overridable Property ClientFlagsEnum() As ClientFlags
        Get
            Return CType(_clientFlags, ClientFlags)
        End Get
        Set(ByVal Value As ClientFlags)
            _clientFlags = CInt(Value)
        End Set
    End Property
    Public Overridable Property ClientPlugIns() As String
        Get
            Return _clientPlugIns
        End Get
        Set(ByVal Value As String)
            _clientPlugIns = Value
        End Set
    End Property

    ''' <summary>
    ''' Values 1, 2 and 4 are separate bits, so they can be combined with Or even without a Flags
    ''' attribute. ClientUpdateFlags stores the combination in _clientUpdateFlags as an integer.
    ''' </summary>
    Public Enum ClientUpdatesFlags
        None = 0
        AutoUpdate = 1
        ForceUpdate = 2
        NoUpdatable = 4
    End Enum
    Public Overridable Property ClientUpdateFlags() As ClientUpdatesFlags
        Get
            Return CType(_clientUpdateFlags, ClientUpdatesFlags)
        End Get
        Set(ByVal Value As ClientUpdatesFlags)
            _clientUpdateFlags = CInt(Value)
        End Set
    End Property

    Public Overridable Property MaxLogonCount() As Integer
        Get
            Return _maxLogonCount
        End Get
        Set(ByVal Value As Integer)
            _maxLogonCount = Value
        End Set
    End Property

    Public Overridable Property MaxSessionTime() As Integer
        Get
            Return _maxSessionTime
        End Get
        Set(ByVal Value As Integer)
            _maxSessionTime = Value
        End Set
    End Property

    Public Overridable Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds a display text from title, first name and name, followed by the user number in
    ''' brackets. For the en-US culture, LCID 1033, the title is replaced: two title captions map to
    ''' two other captions, and any other title becomes the literal "Company". Outside en-US, with
    ''' Title and FirstName empty, Name "B" and number "U1", the trims remove the spaces and the
    ''' result is "B (U1)".
    ''' </summary>
    Public Overridable ReadOnly Property NameNumberUser() As String
        Get
            If System.Threading.Thread.CurrentThread.CurrentCulture.LCID = 1033 Then
                'title,firstname und name
                Dim preName As String = ""
                If Me.Title.Equals(TORBELIO.Terminal.TerminalData.Language.TD_Caption(29)) Then
                    preName = TORBELIO.Terminal.TerminalData.Language.TD_Caption(30)
                ElseIf Me.Title.Equals(TORBELIO.Terminal.TerminalData.Language.TD_Caption(31)) Then
                    preName = TORBELIO.Terminal.TerminalData.Language.TD_Caption(32)
                Else

                    preName = "Company"
                End If
                Return ((preName & " " & Me.FirstName).Trim & " " & Me.Name.Trim).Trim & " (" & Me._numberUser & ")"

            Else
                'title,firstname und name
                Return ((Me.Title & " " & Me.FirstName).Trim & " " & Me.Name.Trim).Trim & " (" & Me._numberUser & ")"

            End If

        End Get
    End Property

    ''' <summary>
    ''' Assembled like NameNumberUser but without the number. Outside en-US, Title "T", FirstName
    ''' "A" and Name " B " give "T A B".
    ''' </summary>
    Public Overridable ReadOnly Property FullName() As String
        Get
            If System.Threading.Thread.CurrentThread.CurrentCulture.LCID = 1033 Then
                'title,firstname und name
                Dim preName As String = ""
                If Me.Title.Equals(TORBELIO.Terminal.TerminalData.Language.TD_Caption(29)) Then
                    preName = TORBELIO.Terminal.TerminalData.Language.TD_Caption(30)
                ElseIf Me.Title.Equals(TORBELIO.Terminal.TerminalData.Language.TD_Caption(31)) Then
                    preName = TORBELIO.Terminal.TerminalData.Language.TD_Caption(32)
                Else

                    preName = "Company"
                End If
                Return ((preName & " " & Me.FirstName).Trim & " " & Me.Name.Trim).Trim

            Else
                'title,firstname und name
                Return ((Me.Title & " " & Me.FirstName).Trim & " " & Me.Name.Trim).Trim

            End If

        End Get
    End Property


    Public Overridable Property NeedToken() As Boolean
        Get
            Return _needToken
        End Get
        Set(ByVal Value As Boolean)
            _needToken = Value
        End Set
    End Property

    Public Overridable Property NoWeekEnd() As Boolean
        Get
            Return _noWeekEnd
        End Get
        Set(ByVal Value As Boolean)
            _noWeekEnd = Value
        End Set
    End Property

    Public Overridable Property NumberUser() As String
        Get
            Return _numberUser
        End Get
        Set(ByVal Value As String)
            _numberUser = Value
        End Set
    End Property

    Public Overridable Property OrginLastLogonUser() As String
        Get
            Return _orginLastLogonUser
        End Get
        Set(ByVal Value As String)
            _orginLastLogonUser = Value
        End Set
    End Property

    Public Overridable Property OrginLastLogonDomain() As String
        Get
            Return _orginLastLogonDomain
        End Get
        Set(ByVal Value As String)
            _orginLastLogonDomain = Value
        End Set
    End Property

    ''' <summary>
    ''' An enabled user gives "number (name)". A disabled one gets a state caption appended inside
    ''' the brackets, chosen by whether the culture is en-US.
    ''' </summary>
    Public Overridable ReadOnly Property NumberUserName() As String
        Get
            If Enabled Then
                Return Me._numberUser & " (" & Me.Name.Trim & ")"
            Else
                If System.Threading.Thread.CurrentThread.CurrentCulture.LCID = 1033 Then
                    Return Me._numberUser & " (" & Me.Name.Trim & ", " & TORBELIO.Terminal.TerminalData.Language.TD_Caption(34) & ")"

                Else
                    Return Me._numberUser & " (" & Me.Name.Trim & ", " & TORBELIO.Terminal.TerminalData.Language.TD_Caption(35) & ")"

                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Disabled users get a literal state text in brackets that starts with a space, so number "U1"
    ''' becomes "U1 ( inactive)" in en-US.
    ''' </summary>
    Public Overridable ReadOnly Property NumberUserState() As String
        Get
            If Enabled Then
                Return Me._numberUser

            Else
                If System.Threading.Thread.CurrentThread.CurrentCulture.LCID = 1033 Then
                    Return Me._numberUser & " (" & " inactive" & ")"

                Else
                    Return Me._numberUser & " (" & " inaktiv" & ")"

                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the first ten characters of the marked, encrypted form. A stored value that already
    ''' starts with the TD_H_1 marker is used as it is; any other value is encrypted first. The
    ''' resulting text must be at least ten characters long, since Substring(0, 10) throws
    ''' otherwise.
    ''' </summary>
    Public Overridable ReadOnly Property PasswordHash() As String
        Get
            If _password.StartsWith(TORBELIO.Terminal.TerminalData.Language.TD_H_1) Then
                Return _password.Substring(0, 10)
            Else
                Return (TORBELIO.Terminal.TerminalData.Language.TD_H_1 & StringCipher.Encrypt(_password)).Substring(0, 10)
            End If

        End Get
    End Property

    ''' <summary>
    ''' The getter returns plain text. A value starting with the TD_H_1 marker is decrypted from its
    ''' seventh character on, and any other value is returned as stored. The setter always stores
    ''' marker plus encrypted text, so a password set through the property is written in that form
    ''' by the next Save.
    ''' </summary>
    Public Overridable Property Password() As String
        Get
            If _password.StartsWith(TORBELIO.Terminal.TerminalData.Language.TD_H_1) Then
                Return StringCipher.Decrypt(_password.Substring(6))
            Else
                Return _password
            End If
        End Get
        Set(ByVal Value As String)
            _password = TORBELIO.Terminal.TerminalData.Language.TD_H_1 & StringCipher.Encrypt(Value)
        End Set
    End Property


    Public Overridable Property Phone() As String
        Get
            Return _phone
        End Get
        Set(ByVal Value As String)
            _phone = Value
        End Set
    End Property
    ''' <summary>
    ''' Gives the object a new SetupID. CopyUser calls it so that CreateBySetupID finds the copy
    ''' separately from its source.
    ''' </summary>
    Public Sub NewSetupID()
        Me._setupID = Guid.NewGuid
    End Sub
    Public Overridable ReadOnly Property SetupID() As Guid
        Get
            Return _setupID
        End Get

    End Property


    Public Overridable Property StartAtDate() As DateTime
        Get
            Return _startAtDate
        End Get
        Set(ByVal Value As DateTime)
            _startAtDate = Value
        End Set
    End Property
    Public Property TemplateID() As Integer
        Get
            Return _templateID
        End Get
        Set(ByVal Value As Integer)
            _templateID = Value
        End Set
    End Property

    Public Overridable Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal Value As String)
            _title = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning Nothing is ignored and keeps the previous value, so Save always receives a string.
    ''' </summary>
    Public Property UseDirectAuthTemplate() As String
        Get
            Return _useDirectAuthTemplate
        End Get
        Set(ByVal Value As String)
            If Not Value Is Nothing Then
                _useDirectAuthTemplate = Value
            End If
        End Set
    End Property

    Public Overridable Property UsePoolUser() As Boolean
        Get
            Return _usePoolUser
        End Get
        Set(ByVal Value As Boolean)
            _usePoolUser = Value
        End Set
    End Property

    ''' <summary>
    ''' Set by LogonUser on each successful password check, together with LastLogonIP.
    ''' </summary>
    Public Property LastLogon() As DateTime
        Get
            Return _lastLogon
        End Get
        Set(ByVal Value As DateTime)
            _lastLogon = Value
        End Set
    End Property

    Public Property LastClientVersion() As String
        Get
            Return _lastClientVersion
        End Get
        Set(ByVal Value As String)
            _lastClientVersion = Value
        End Set
    End Property

    Public Property LastLogonIP() As String
        Get
            Return _lastLogonIP
        End Get
        Set(ByVal Value As String)
            _lastLogonIP = Value
        End Set
    End Property

    Public Property UserDef01Integer() As Integer
        Get
            Return _userDef01Integer
        End Get
        Set(ByVal Value As Integer)
            _userDef01Integer = Value
        End Set
    End Property

    Public Property UserDef01String() As String
        Get
            Return _userDef01String
        End Get
        Set(ByVal Value As String)
            _userDef01String = Value
        End Set
    End Property

    Public Property UserDef02String() As String
        Get
            Return _userDef02String
        End Get
        Set(ByVal Value As String)
            _userDef02String = Value
        End Set
    End Property


    Public Property UserDef03String() As String
        Get
            Return _userDef03String
        End Get
        Set(ByVal Value As String)
            _userDef03String = Value
        End Set
    End Property

    Public Property UserDef04String() As String
        Get
            Return _userDef04String
        End Get
        Set(ByVal Value As String)
            _userDef04String = Value
        End Set
    End Property

    Public Property UserDef02Integer() As Integer
        Get
            Return _userDef02Integer
        End Get
        Set(ByVal Value As Integer)
            _userDef02Integer = Value
        End Set
    End Property

    Public Property UserDef03Integer() As Integer
        Get
            Return _userDef03Integer
        End Get
        Set(ByVal Value As Integer)
            _userDef03Integer = Value
        End Set
    End Property

    Public Property UserDef04Integer() As Integer
        Get
            Return _userDef04Integer
        End Get
        Set(ByVal Value As Integer)
            _userDef04Integer = Value
        End Set
    End Property

    Public Property UserFlag() As UserFlags
        Get
            Return _userFlag
        End Get
        Set(ByVal Value As UserFlags)
            _userFlag = Value
        End Set
    End Property

    Public Property ClientTemplateFolder() As String
        Get
            Return _clientTemplateFolder
        End Get
        Set(ByVal Value As String)
            _clientTemplateFolder = Value
        End Set
    End Property

    Public Property ClientOutputName() As String
        Get
            Return _clientOutputName
        End Get
        Set(ByVal Value As String)
            _clientOutputName = Value
        End Set
    End Property

    Public Property MsgBoxTemplate() As String
        Get
            Return _msgBoxTemplate
        End Get
        Set(ByVal Value As String)
            _msgBoxTemplate = Value
        End Set
    End Property


    Public Property ClientScriptTemplate() As String
        Get
            Return _clientScriptTemplate
        End Get
        Set(ByVal Value As String)
            _clientScriptTemplate = Value
        End Set
    End Property
End Class
End Namespace
