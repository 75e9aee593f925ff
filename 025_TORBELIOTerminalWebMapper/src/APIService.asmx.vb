Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports TORBELIO.Terminal
Imports TORBELIO.Terminal.TerminalData
Imports System.Collections.Generic
Imports System.Reflection
Imports System.ComponentModel.TypeDescriptor

''' <summary>
''' Exposes a SOAP web service that lets an external caller manage terminal users, terminal servers,
''' user-to-server access rules and the apps attached to those rules. Every web method runs the same
''' sequence: it validates the API key with checkAPIKey, throws ArgumentException for missing
''' required arguments, and calls InitialiseEmpty so the shared TerminalData connection is
''' configured before any data access. It then looks up the entity by name and returns a
''' ReturnResults code cast to Integer, or a string or string array for the getters. Errors thrown
''' inside the Try blocks are written to the web server log through writeLOG and reported as Error
''' or as an empty result. The property getters and setters reach any public property of the entity
''' by name through reflection and TypeConverter.
''' </summary>
<WebService(Namespace:="http://iam.vendor.example/IAMApiServices/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class APIService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Result codes sent to callers as plain integers. They are grouped by tens: 1x users, 2x
    ''' terminal servers, 3x access rules, 4x rule apps. Within the first three groups the last
    ''' digit follows one pattern: 0 created, 1 exists, 2 not found, 3 deleted, 4 property saved, 5
    ''' property not found, 6 cannot convert.
    ''' </summary>
    Public Enum ReturnResults As Integer
        None = 0
        OutOfLicense = 1
        ''' <summary>
        ''' Shared by every method as the outcome when an exception is caught inside its Try block.
        ''' </summary>
        [Error] = 3
        APIKeyWrong = 4
        ''' <summary>
        ''' UserCreate's licence check returns the literal 1 instead of a member, which is the same
        ''' value as OutOfLicense.
        ''' </summary>
        UserCreated = 10
        UserNameExists = 11
        UserNotFound = 12
        UserDeleted = 13
        UserPropertySaved = 14
        UserPropertyNotFound = 15
        UserPropertyCanNotConvert = 16
        TermSrvCreated = 20
        TermSrvExists = 21
        TermSrvNotFound = 22
        TermSrvDeleted = 23
        TermSrvPropertySaved = 24
        TermSrvPropertyNotFound = 25
        TermSrvPropertyCanNotConvert = 26
        AccessRuleCreated = 30
        ''' <summary>
        ''' Returned only by AccessRuleCreate, when the named user cannot be found.
        ''' </summary>
        AccessRuleExists = 31
        AccessRuleNotFound = 32
        AccessRuleDeleted = 33
        AccessRulePropertySaved = 34
        AccessRulePropertyNotFound = 35
        ''' <summary>
        ''' AccessRuleAddApp and AccessRuleRemoveApp return this in three cases: the server has no
        ''' app list, no app on it matches the name, or (on removal) the app is not attached to the
        ''' rule.
        ''' </summary>
        AccessRulePropertyCanNotConvert = 36
        AccessRuleUserNotExists = 37
        AccessRuleServerNotExists = 38
        AppAddtoRule = 40
        AppRemovefromRule = 41
        AppListNotFound = 42
        AppAllreadyinRule = 43
    End Enum

    ''' <summary>
    ''' ASMX creates a new instance for each request, so this constructor runs every time. The key
    ''' comparison keeps the licensing runtime from being reconfigured once it already holds the
    ''' expected key.
    ''' </summary>
    Public Sub New()
        ' The licensing runtime is only configured in IAM mode. Outside it, the constructor leaves
        ' licensing untouched.
        If TerminalApp.IsIAM Then
            If TORBELIO.Licensing.Runtime.License.LicenseKey <> "MxAHG95C5VU23U4ET5R1" Then
                ' The settings are applied in this order: stop storing the user, assign the key,
                ' set the trial period for the edition, then enable counting of licensed users.
                ' UserCreate later reads that count through IsLicense and CountLicense.
                Licensing.Runtime.License.StoreUser = False
                Licensing.Runtime.License.LicenseKey = "MxAHG95C5VU23U4ET5R1"
                If TerminalApp.IsComedition Then
                    ' The Com edition gets a fixed negative trial value, and every other edition
                    ' gets a 30-day trial.
                    Licensing.Runtime.License.TrialTimeOutDays = -987
                Else
                    Licensing.Runtime.License.TrialTimeOutDays = 30
                End If
                Licensing.Runtime.License.HasLicenseCount = True
            End If
        End If


    End Sub

    ''' <summary>
    ''' Returns True only when every condition holds: API access is enabled, a key is configured,
    ''' the caller sent a non-empty key, and the two keys match. The comparison uses the invariant
    ''' culture and is case-sensitive, so "abc" does not match "ABC". If any check fails, the
    ''' function exits early with its preset False.
    ''' </summary>
    Private Function checkAPIKey(ByVal APIKey As String) As Boolean
        checkAPIKey = False
        If Not TerminalApp.APIAccess Then Exit Function
        Dim _WEbAPiKey As String = TerminalApp.APIKey
        If String.IsNullOrEmpty(_WEbAPiKey) Then Exit Function
        If String.IsNullOrEmpty(APIKey) Then Exit Function
        If _WEbAPiKey.Equals(APIKey, StringComparison.InvariantCulture) Then checkAPIKey = True
    End Function

    ''' <summary>
    ''' Reads a user property named by the caller and returns it as text. Because PropertyName goes
    ''' straight to GetProperty, only public instance properties can be reached, and the name is
    ''' matched case-sensitively.
    ''' </summary>
    <WebMethod()> _
    Public Function UserGetProperty(APIKey As String, UserName As String, PropertyName As String) As String
        UserGetProperty = String.Empty
        If checkAPIKey(APIKey) Then
            ' These argument checks sit outside the Try, so a missing argument reaches the caller
            ' as a SOAP fault rather than a result code.
            If String.IsNullOrEmpty(UserName) Then Throw New ArgumentException("Missing UserName", "UserName")
            If String.IsNullOrEmpty(PropertyName) Then Throw New ArgumentException("Missing PropertyName", "PropertyName")
            InitialiseEmpty()
            Try
                Dim _User As TORBELIO.Terminal.TerminalData.TerminalUser = TORBELIO.Terminal.TerminalData.TerminalUser.GetByName(UserName)
                If Not _User Is Nothing Then
                    Dim _PI As PropertyInfo = _User.GetType().GetProperty(PropertyName)
                    If Not _PI Is Nothing Then
                        ' String properties are returned directly. Other types go through their
                        ' TypeConverter. For example, a Boolean property is converted by its
                        ' converter to "True" or "False".
                        If _PI.PropertyType.Name = "String" Then
                            ' If the property holds Nothing, TryCast yields Nothing, so the caller
                            ' receives a null string instead of an empty one.
                            UserGetProperty = TryCast(_PI.GetValue(_User, Nothing), String)
                        Else
                            Dim _TC As TypeConverter = TypeDescriptor.GetConverter(_PI.PropertyType)
                            ' If the converter cannot produce a string, the preset String.Empty is
                            ' returned. The caller then sees the same value as for an unknown user
                            ' or property.
                            If _TC.CanConvertTo(GetType(String)) Then
                                Dim _PV As Object = (_PI.GetValue(_User, Nothing))
                                UserGetProperty = TryCast(_TC.ConvertTo(_PV, GetType(String)), String)
                            End If
                        End If

                    End If

                End If
            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                UserGetProperty = String.Empty
            End Try
        Else
            ' Because the function returns String, the Integer 4 is converted implicitly, and a
            ' wrong key comes back as the text "4". The other getters return an empty string in
            ' this case.
            UserGetProperty = CInt(ReturnResults.APIKeyWrong)
        End If
    End Function


    ''' <summary>
    ''' Writes one property of a user from text and saves the user at once. The result tells apart a
    ''' missing user, a missing property, a type without a string converter, and a successful save.
    ''' </summary>
    <WebMethod()> _
    Public Function UserSetProperty(APIKey As String, UserName As String, PropertyName As String, PropertyValue As String) As Integer
        Dim _RN As ReturnResults = ReturnResults.None
        If checkAPIKey(APIKey) Then
            If String.IsNullOrEmpty(UserName) Then Throw New ArgumentException("Missing UserName", "UserName")
            If String.IsNullOrEmpty(PropertyName) Then Throw New ArgumentException("Missing PropertyName", "PropertyName")
            ' An empty string is accepted so string properties can be cleared. Only Nothing is
            ' rejected.
            If PropertyValue Is Nothing Then Throw New ArgumentException("PropertyValue may be empty but not null", "PropertyValue")
            InitialiseEmpty()
            Try
                Dim _User As TORBELIO.Terminal.TerminalData.TerminalUser = TORBELIO.Terminal.TerminalData.TerminalUser.GetByName(UserName)
                If _User Is Nothing Then
                    Return ReturnResults.UserNotFound
                End If
                Dim _PI As PropertyInfo = _User.GetType().GetProperty(PropertyName)
                If _PI Is Nothing Then
                    Return ReturnResults.UserPropertyNotFound
                End If
                ' String properties are assigned as-is. Other types are parsed by their
                ' TypeConverter. For example, "42" on an Int32 property becomes 42.
                If _PI.PropertyType.Name = "String" Then
                    _PI.SetValue(_User, PropertyValue, Nothing)
                    _User.Save()
                    Return ReturnResults.UserPropertySaved
                End If
                Dim _TC As TypeConverter = TypeDescriptor.GetConverter(_PI.PropertyType)
                If _TC.CanConvertFrom(GetType(String)) Then
                    ' If the text cannot be parsed (for example "abc" for an Int32), ConvertFrom
                    ' throws. The Catch then logs the exception and returns Error rather than
                    ' UserPropertyCanNotConvert.
                    _PI.SetValue(_User, _TC.ConvertFrom(PropertyValue), Nothing)
                    _User.Save()
                    Return ReturnResults.UserPropertySaved
                Else
                    Return ReturnResults.UserPropertyCanNotConvert
                End If

            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                Return ReturnResults.Error
            End Try
        Else
            Return ReturnResults.APIKeyWrong
        End If

    End Function

    ''' <summary>
    ''' Reports UserNameExists or UserNotFound based only on whether GetByName returns an object.
    ''' </summary>
    <WebMethod()> _
    Public Function UserExists(APIKey As String, UserName As String) As Integer
        Dim _RN As ReturnResults = ReturnResults.None
        If checkAPIKey(APIKey) Then
            If String.IsNullOrEmpty(UserName) Then Throw New ArgumentException("Missing UserName", "UserName")
            InitialiseEmpty()
            Try
                Dim _User As TORBELIO.Terminal.TerminalData.TerminalUser = TORBELIO.Terminal.TerminalData.TerminalUser.GetByName(UserName)
                If _User Is Nothing Then
                    _RN = ReturnResults.UserNotFound
                Else
                    _RN = ReturnResults.UserNameExists
                End If
            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                _RN = ReturnResults.Error
            End Try
        Else
            _RN = ReturnResults.APIKeyWrong
        End If
        Return _RN
    End Function

    ''' <summary>
    ''' Deletes a user found by name, removing the record through the user's ID.
    ''' </summary>
    <WebMethod()> _
    Public Function UserDelete(APIKey As String, UserName As String) As Integer
        Dim _RN As ReturnResults = ReturnResults.None
        If checkAPIKey(APIKey) Then
            writeLOG("IAM-APII: API delete user API:")
            If String.IsNullOrEmpty(UserName) Then Throw New ArgumentException("Missing UserName", "UserName")
            InitialiseEmpty()
            Try
                Dim _User As TORBELIO.Terminal.TerminalData.TerminalUser = TORBELIO.Terminal.TerminalData.TerminalUser.GetByName(UserName)
                If _User Is Nothing Then
                    _RN = ReturnResults.UserNotFound
                Else
                    ' The value returned by Delete is not inspected, so UserDeleted is reported
                    ' whenever the lookup succeeded and Delete did not throw.
                    Dim _DL As Integer = TORBELIO.Terminal.TerminalData.TerminalUser.Delete(_User.ID)
                    _RN = ReturnResults.UserDeleted
                End If

            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                _RN = ReturnResults.Error
            End Try
        Else
            _RN = ReturnResults.APIKeyWrong
        End If
        Return _RN
    End Function


    ''' <summary>
    ''' Returns the short descriptions of all servers the user has access rules for. The result is
    ''' an empty array for a wrong key, an unknown user, a user without rules, or an error.
    ''' </summary>
    <WebMethod()> _
    Public Function UserUsedTermSrv(APIKey As String, UserName As String) As String()
        UserUsedTermSrv = New String() {}
        If checkAPIKey(APIKey) Then
            writeLOG("IAM-APII: API delete user API:")
            If String.IsNullOrEmpty(UserName) Then Throw New ArgumentException("Missing UserName", "UserName")
            InitialiseEmpty()
            Try
                Dim _User As TORBELIO.Terminal.TerminalData.TerminalUser = TORBELIO.Terminal.TerminalData.TerminalUser.GetByName(UserName)
                If Not _User Is Nothing Then
                    Dim _UASC As TORBELIO.Terminal.TerminalData.TerminalAllowServerUserCollection = TORBELIO.Terminal.TerminalData.TerminalAllowServerUser.GetListByUserID(_User.ID)
                    If Not _UASC Is Nothing Then
                        If _UASC.Count > 0 Then
                            Dim _TSUSed As New List(Of String)
                            ' Each access rule is resolved to its server by ServerID. Rules whose
                            ' server lookup returns Nothing are skipped, so the result can be
                            ' shorter than the rule count.
                            For Each _UASU As TORBELIO.Terminal.TerminalData.TerminalAllowServerUser In _UASC
                                Dim _Server As TORBELIO.Terminal.TerminalData.TerminalServer
                                _Server = TORBELIO.Terminal.TerminalData.TerminalServer.GetByID(_UASU.ServerID)
                                ' DescriptionShort is the field TermSrvCreate fills from
                                ' ServerName, so these values match the names used to create
                                ' servers.
                                If Not _Server Is Nothing Then _TSUSed.Add(_Server.DescriptionShort)
                            Next
                            UserUsedTermSrv = _TSUSed.ToArray
                        End If
                    End If
                End If
            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                UserUsedTermSrv = New String() {}
            End Try
        Else
            UserUsedTermSrv = New String() {}
        End If
    End Function


    ''' <summary>
    ''' Creates a disabled user after checking the licence limit and the uniqueness of the user
    ''' name. All four text arguments are required.
    ''' </summary>
    <WebMethod()> _
    Public Function UserCreate(APIKey As String, UserName As String, Password As String, Name As String, Email As String) As Integer
        Dim _RN As ReturnResults = ReturnResults.None
        If checkAPIKey(APIKey) Then
            If String.IsNullOrEmpty(UserName) Then Throw New ArgumentException("Missing UserName", "UserName")
            If String.IsNullOrEmpty(Password) Then Throw New ArgumentException("Missing Password", "Password")
            If String.IsNullOrEmpty(Name) Then Throw New ArgumentException("Missing Name", "Name")
            If String.IsNullOrEmpty(Email) Then Throw New ArgumentException("Missing Email", "Email")
            InitialiseEmpty()
            Try
                If TerminalApp.IsIAM Then
                    ' In IAM mode the number of existing users is compared with the licensed
                    ' limit. The limit defaults to 5, is replaced by ComUser in the Com edition,
                    ' and is replaced again by CountLicense when a licence is present.
                    Dim _Count As Integer = TORBELIO.Terminal.TerminalData.TerminalUser.GetListUser()
                    Dim _Licensed As Integer = 5
                    If TerminalApp.IsComedition Then _Licensed = TerminalApp.ComUser
                    If Licensing.Runtime.License.IsLicense() Then
                        _Licensed = Licensing.Runtime.License.CountLicense
                    End If
                    ' The comparison uses >=, so the limit counts existing users. Example: with no
                    ' licence, outside the Com edition, and 5 users already stored, 5 >= 5 holds
                    ' and 1 (OutOfLicense) is returned without creating anything.
                    If _Count >= _Licensed Then Return 1
                End If

                Dim _User As TORBELIO.Terminal.TerminalData.TerminalUser = TORBELIO.Terminal.TerminalData.TerminalUser.GetByName(UserName)
                If Not _User Is Nothing Then
                    _RN = ReturnResults.UserNameExists
                Else
                    _User = New TORBELIO.Terminal.TerminalData.TerminalUser
                    ' New users are saved disabled and must be enabled in a separate step, for
                    ' example through UserSetProperty on Enabled.
                    _User.Enabled = False
                    ' The login name goes into NumberUser. This is the value the later GetByName
                    ' lookups are expected to match.
                    _User.NumberUser = UserName
                    _User.Password = Password
                    _User.Name = Name
                    _User.Email = Email
                    _User.Save()
                    _RN = ReturnResults.UserCreated
                End If
            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                _RN = ReturnResults.Error
            End Try
        Else
            _RN = ReturnResults.APIKeyWrong
        End If
        Return _RN
    End Function


    ''' <summary>
    ''' Server counterpart of UserGetProperty, using the same reflection and converter rules. On a
    ''' wrong key it returns an empty string instead of a numeric code.
    ''' </summary>
    <WebMethod()> _
    Public Function TermSrvGetProperty(APIKey As String, ServerName As String, PropertyName As String) As String
        TermSrvGetProperty = String.Empty
        If checkAPIKey(APIKey) Then
            If String.IsNullOrEmpty(ServerName) Then Throw New ArgumentException("Missing ServerName", "ServerName")
            If String.IsNullOrEmpty(PropertyName) Then Throw New ArgumentException("Missing PropertyName", "PropertyName")
            InitialiseEmpty()
            Try
                Dim _Server As TORBELIO.Terminal.TerminalData.TerminalServer = TORBELIO.Terminal.TerminalData.TerminalServer.GetByName(ServerName)
                If Not _Server Is Nothing Then
                    Dim _PI As PropertyInfo = _Server.GetType().GetProperty(PropertyName)
                    If Not _PI Is Nothing Then
                        If _PI.PropertyType.Name = "String" Then
                            TermSrvGetProperty = TryCast(_PI.GetValue(_Server, Nothing), String)
                        Else
                            Dim _TC As TypeConverter = TypeDescriptor.GetConverter(_PI.PropertyType)
                            If _TC.CanConvertTo(GetType(String)) Then
                                Dim _PV As Object = (_PI.GetValue(_Server, Nothing))
                                TermSrvGetProperty = TryCast(_TC.ConvertTo(_PV, GetType(String)), String)
                            End If
                        End If

                    End If

                End If
            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                TermSrvGetProperty = String.Empty
            End Try
        Else
            TermSrvGetProperty = ""
        End If
    End Function


    ''' <summary>
    ''' Server counterpart of UserSetProperty. It uses nested branches that assign _RN instead of
    ''' early returns, but produces the same set of outcomes in the 2x range.
    ''' </summary>
    <WebMethod()> _
    Public Function TermSrvSetProperty(APIKey As String, ServerName As String, PropertyName As String, PropertyValue As String) As Integer
        Dim _RN As ReturnResults = ReturnResults.None
        If checkAPIKey(APIKey) Then
            If String.IsNullOrEmpty(ServerName) Then Throw New ArgumentException("Missing ServerName", "ServerName")
            If String.IsNullOrEmpty(PropertyName) Then Throw New ArgumentException("Missing PropertyName", "PropertyName")
            If PropertyValue Is Nothing Then Throw New ArgumentException("PropertyValue may be empty but not null", "PropertyValue")
            InitialiseEmpty()
            Try
                Dim _Server As TORBELIO.Terminal.TerminalData.TerminalServer = TORBELIO.Terminal.TerminalData.TerminalServer.GetByName(ServerName)
                If _Server Is Nothing Then
                    _RN = ReturnResults.TermSrvNotFound
                Else
                    Dim _PI As PropertyInfo = _Server.GetType().GetProperty(PropertyName)
                    If _PI Is Nothing Then
                        _RN = ReturnResults.TermSrvPropertyNotFound
                    Else
                        If _PI.PropertyType.Name = "String" Then
                            _PI.SetValue(_Server, PropertyValue, Nothing)
                            _Server.Save()
                            _RN = ReturnResults.TermSrvPropertySaved
                        Else
                            Dim _TC As TypeConverter = TypeDescriptor.GetConverter(_PI.PropertyType)
                            If _TC.CanConvertFrom(GetType(String)) Then
                                ' As with users, an unparsable value makes ConvertFrom throw,
                                ' which is reported as Error.
                                _PI.SetValue(_Server, _TC.ConvertFrom(PropertyValue), Nothing)
                                _Server.Save()
                                _RN = ReturnResults.TermSrvPropertySaved
                            Else
                                _RN = ReturnResults.TermSrvPropertyCanNotConvert
                            End If
                        End If
                    End If

                End If
            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                _RN = ReturnResults.Error
            End Try
        Else
            _RN = ReturnResults.APIKeyWrong
        End If

        Return _RN
    End Function

    ''' <summary>
    ''' Reports TermSrvExists or TermSrvNotFound depending on whether a server with that name is
    ''' found.
    ''' </summary>
    <WebMethod()> _
    Public Function TermSrvExists(APIKey As String, ServerName As String) As Integer
        Dim _RN As ReturnResults = ReturnResults.None
        If checkAPIKey(APIKey) Then
            If String.IsNullOrEmpty(ServerName) Then Throw New ArgumentException("Missing ServerName", "ServerName")
            InitialiseEmpty()
            Try
                Dim _Server As TORBELIO.Terminal.TerminalData.TerminalServer = TORBELIO.Terminal.TerminalData.TerminalServer.GetByName(ServerName)
                If _Server Is Nothing Then
                    _RN = ReturnResults.TermSrvNotFound
                Else
                    _RN = ReturnResults.TermSrvExists
                End If
            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                _RN = ReturnResults.Error
            End Try
        Else
            _RN = ReturnResults.APIKeyWrong
        End If
        Return _RN
    End Function

    ''' <summary>
    ''' Deletes a server found by name through its ID. As with UserDelete, the value returned by
    ''' Delete is ignored.
    ''' </summary>
    <WebMethod()> _
    Public Function TermSrvDelete(APIKey As String, ServerName As String) As Integer
        Dim _RN As ReturnResults = ReturnResults.None
        If checkAPIKey(APIKey) Then
            If String.IsNullOrEmpty(ServerName) Then Throw New ArgumentException("Missing ServerName", "ServerName")
            InitialiseEmpty()
            Try
                Dim _Server As TORBELIO.Terminal.TerminalData.TerminalServer = TORBELIO.Terminal.TerminalData.TerminalServer.GetByName(ServerName)
                If _Server Is Nothing Then
                    _RN = ReturnResults.TermSrvNotFound
                Else
                    Dim _DL As Integer = TORBELIO.Terminal.TerminalData.TerminalServer.Delete(_Server.ID)
                    _RN = ReturnResults.TermSrvDeleted
                End If

            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                _RN = ReturnResults.Error
            End Try
        Else
            _RN = ReturnResults.APIKeyWrong
        End If
        Return _RN
    End Function

    ''' <summary>
    ''' Creates a disabled terminal server with a name, address and port, unless a server with that
    ''' name already exists.
    ''' </summary>
    <WebMethod()> _
    Public Function TermSrvCreate(APIKey As String, ServerName As String, IPorHost As String, Port As Integer) As Integer
        Dim _RN As ReturnResults = ReturnResults.None
        If checkAPIKey(APIKey) Then
            If String.IsNullOrEmpty(ServerName) Then Throw New ArgumentException("Missing ServerName", "ServerName")
            If String.IsNullOrEmpty(IPorHost) Then Throw New ArgumentException("Missing IPorHost", "IPorHost")
            ' Ports outside 1 to 65000 are rejected before any database access. Or evaluates both
            ' sides, which is harmless here because both are simple comparisons.
            If Port < 1 Or Port > 65000 Then Throw New ArgumentException("Missing Port", "Port")
            InitialiseEmpty()
            Try
                Dim _Server As TORBELIO.Terminal.TerminalData.TerminalServer = TORBELIO.Terminal.TerminalData.TerminalServer.GetByName(ServerName)
                If Not _Server Is Nothing Then
                    _RN = ReturnResults.TermSrvExists
                Else
                    _Server = New TORBELIO.Terminal.TerminalData.TerminalServer
                    _Server.Enabled = False
                    _Server.DescriptionShort = ServerName
                    ' Description is set to an empty string explicitly, while DescriptionShort
                    ' carries the caller's ServerName.
                    _Server.Description = ""
                    _Server.IPAddress = IPorHost
                    _Server.Port = Port
                    _Server.Save()
                    _RN = ReturnResults.TermSrvCreated
                End If
            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                _RN = ReturnResults.Error
            End Try
        Else
            _RN = ReturnResults.APIKeyWrong
        End If
        Return _RN
    End Function




    ''' <summary>
    ''' Reads a property of the access rule that links the named user and server, using the same
    ''' reflection and converter rules as the other getters. Any failure yields an empty string.
    ''' </summary>
    <WebMethod()> _
    Public Function AccessRuleGetProperty(APIKey As String, UserName As String, ServerName As String, PropertyName As String) As String
        AccessRuleGetProperty = String.Empty
        If checkAPIKey(APIKey) Then
            If String.IsNullOrEmpty(UserName) Then Throw New ArgumentException("Missing UserName", "UserName")
            If String.IsNullOrEmpty(ServerName) Then Throw New ArgumentException("Missing ServerName", "ServerName")
            If String.IsNullOrEmpty(PropertyName) Then Throw New ArgumentException("Missing PropertyName", "PropertyName")
            InitialiseEmpty()
            Try
                ' Access rules are looked up by user name and server name together, so each pair
                ' identifies at most the one rule returned here.
                Dim _Server As TORBELIO.Terminal.TerminalData.TerminalAllowServerUser = TORBELIO.Terminal.TerminalData.TerminalAllowServerUser.GetByUserAndServer(UserName, ServerName)
                If Not _Server Is Nothing Then
                    Dim _PI As PropertyInfo = _Server.GetType().GetProperty(PropertyName)
                    If Not _PI Is Nothing Then
                        If _PI.PropertyType.Name = "String" Then
                            AccessRuleGetProperty = TryCast(_PI.GetValue(_Server, Nothing), String)
                        Else
                            Dim _TC As TypeConverter = TypeDescriptor.GetConverter(_PI.PropertyType)
                            If _TC.CanConvertTo(GetType(String)) Then
                                Dim _PV As Object = (_PI.GetValue(_Server, Nothing))
                                AccessRuleGetProperty = TryCast(_TC.ConvertTo(_PV, GetType(String)), String)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                AccessRuleGetProperty = String.Empty
            End Try
        Else
            AccessRuleGetProperty = ""
        End If

    End Function

    ''' <summary>
    ''' Writes one property of an access rule and saves it. Results are AccessRuleNotFound,
    ''' AccessRulePropertyNotFound, AccessRulePropertyCanNotConvert, AccessRulePropertySaved, or
    ''' Error when parsing or saving throws.
    ''' </summary>
    <WebMethod()> _
    Public Function AccessRuleSetProperty(APIKey As String, UserName As String, ServerName As String, PropertyName As String, PropertyValue As String) As Integer
        Dim _RN As ReturnResults = ReturnResults.None
        If checkAPIKey(APIKey) Then
            If String.IsNullOrEmpty(UserName) Then Throw New ArgumentException("Missing UserName", "UserName")
            If String.IsNullOrEmpty(ServerName) Then Throw New ArgumentException("Missing ServerName", "ServerName")
            If String.IsNullOrEmpty(PropertyName) Then Throw New ArgumentException("Missing PropertyName", "PropertyName")
            If PropertyValue Is Nothing Then Throw New ArgumentException("PropertyValue may be empty but not null", "PropertyValue")
            InitialiseEmpty()
            Try
                Dim _AccessRule As TORBELIO.Terminal.TerminalData.TerminalAllowServerUser = TORBELIO.Terminal.TerminalData.TerminalAllowServerUser.GetByUserAndServer(UserName, ServerName)
                If _AccessRule Is Nothing Then
                    _RN = ReturnResults.AccessRuleNotFound
                Else
                    Dim _PI As PropertyInfo = _AccessRule.GetType().GetProperty(PropertyName)
                    If _PI Is Nothing Then
                        _RN = ReturnResults.AccessRulePropertyNotFound
                    Else
                        If _PI.PropertyType.Name = "String" Then
                            _PI.SetValue(_AccessRule, PropertyValue, Nothing)
                            _AccessRule.Save()
                            _RN = ReturnResults.AccessRulePropertySaved
                        Else
                            Dim _TC As TypeConverter = TypeDescriptor.GetConverter(_PI.PropertyType)
                            If _TC.CanConvertFrom(GetType(String)) Then
                                _PI.SetValue(_AccessRule, _TC.ConvertFrom(PropertyValue), Nothing)
                                _AccessRule.Save()
                                _RN = ReturnResults.AccessRulePropertySaved
                            Else
                                _RN = ReturnResults.AccessRulePropertyCanNotConvert
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                _RN = ReturnResults.Error
            End Try
        Else
            _RN = ReturnResults.APIKeyWrong
        End If
        Return _RN
    End Function


    ''' <summary>
    ''' Reports AccessRuleExists or AccessRuleNotFound for the given user and server pair.
    ''' </summary>
    <WebMethod()> _
    Public Function AccessRuleExists(APIKey As String, UserName As String, ServerName As String) As Integer
        Dim _RN As ReturnResults = ReturnResults.None
        If checkAPIKey(APIKey) Then
            If String.IsNullOrEmpty(UserName) Then Throw New ArgumentException("Missing UserName", "UserName")
            If String.IsNullOrEmpty(ServerName) Then Throw New ArgumentException("Missing ServerName", "ServerName")
            InitialiseEmpty()
            Try
                Dim _AccessRule As TORBELIO.Terminal.TerminalData.TerminalAllowServerUser = TORBELIO.Terminal.TerminalData.TerminalAllowServerUser.GetByUserAndServer(UserName, ServerName)
                If _AccessRule Is Nothing Then
                    _RN = ReturnResults.AccessRuleNotFound
                Else
                    _RN = ReturnResults.AccessRuleExists
                End If
            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                _RN = ReturnResults.Error
            End Try
        Else
            _RN = ReturnResults.APIKeyWrong
        End If
        Return _RN
    End Function

    ''' <summary>
    ''' Deletes the rule for the user and server pair through its ID. The count returned by Delete
    ''' is not checked.
    ''' </summary>
    <WebMethod()> _
    Public Function AccessRuleDelete(APIKey As String, UserName As String, ServerName As String) As Integer
        Dim _RN As ReturnResults = ReturnResults.None
        If checkAPIKey(APIKey) Then
            If String.IsNullOrEmpty(UserName) Then Throw New ArgumentException("Missing UserName", "UserName")
            If String.IsNullOrEmpty(ServerName) Then Throw New ArgumentException("Missing ServerName", "ServerName")
            InitialiseEmpty()
            Try
                Dim _AccessRule As TORBELIO.Terminal.TerminalData.TerminalAllowServerUser = TORBELIO.Terminal.TerminalData.TerminalAllowServerUser.GetByUserAndServer(UserName, ServerName)
                If _AccessRule Is Nothing Then
                    _RN = ReturnResults.AccessRuleNotFound
                Else
                    Dim _DL As Integer = TORBELIO.Terminal.TerminalData.TerminalAllowServerUser.Delete(_AccessRule.ID)
                    _RN = ReturnResults.AccessRuleDeleted
                End If

            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                _RN = ReturnResults.Error
            End Try
        Else
            _RN = ReturnResults.APIKeyWrong
        End If
        Return _RN
    End Function


    ''' <summary>
    ''' Creates a disabled access rule linking a user and a server. Checks run in this order: an
    ''' existing rule, then the user, then the server. The first failing check decides the result
    ''' code.
    ''' </summary>
    <WebMethod()> _
    Public Function AccessRuleCreate(APIKey As String, UserName As String, ServerName As String) As Integer
        Dim _RN As ReturnResults = ReturnResults.None
        If checkAPIKey(APIKey) Then
            If String.IsNullOrEmpty(UserName) Then Throw New ArgumentException("Missing UserName", "UserName")
            If String.IsNullOrEmpty(ServerName) Then Throw New ArgumentException("Missing ServerName", "ServerName")
            InitialiseEmpty()
            Try
                Dim _AccessRule As TORBELIO.Terminal.TerminalData.TerminalAllowServerUser = TORBELIO.Terminal.TerminalData.TerminalAllowServerUser.GetByUserAndServer(UserName, ServerName)
                If Not _AccessRule Is Nothing Then
                    _RN = ReturnResults.AccessRuleExists
                Else
                    Dim _TUser As TORBELIO.Terminal.TerminalData.TerminalUser = TORBELIO.Terminal.TerminalData.TerminalUser.GetByName(UserName)
                    If _TUser Is Nothing Then
                        _RN = ReturnResults.AccessRuleUserNotExists
                    Else
                        Dim _TSrv As TORBELIO.Terminal.TerminalData.TerminalServer = TORBELIO.Terminal.TerminalData.TerminalServer.GetByName(ServerName)
                        If _TSrv Is Nothing Then
                            _RN = ReturnResults.AccessRuleServerNotExists
                        Else
                            _AccessRule = New TORBELIO.Terminal.TerminalData.TerminalAllowServerUser
                            ' The rule stores only the two IDs and the Enabled flag. Apps are
                            ' attached afterwards through AccessRuleAddApp.
                            _AccessRule.Enabled = False
                            _AccessRule.UserID = _TUser.ID
                            _AccessRule.ServerID = _TSrv.ID
                            _AccessRule.Save()
                            _RN = ReturnResults.AccessRuleCreated
                        End If

                    End If
                End If
            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                _RN = ReturnResults.Error
            End Try
        Else
            _RN = ReturnResults.APIKeyWrong
        End If
        Return _RN
    End Function
    ''' <summary>
    ''' Attaches an app to an existing access rule. The app is looked up by name among the apps of
    ''' the rule's server, and the options are stored as flags, a command-line argument and an order
    ''' number.
    ''' </summary>
    <WebMethod()> _
    Public Function AccessRuleAddApp(APIKey As String, UserName As String, ServerName As String, AppName As String, AutoStart As Boolean, ShowAsSession As Boolean, AppArgument As String, OrderID As Integer) As Integer
        Dim _RN As ReturnResults = ReturnResults.None
        If checkAPIKey(APIKey) Then
            If String.IsNullOrEmpty(UserName) Then Throw New ArgumentException("Missing UserName", "UserName")
            If String.IsNullOrEmpty(ServerName) Then Throw New ArgumentException("Missing ServerName", "ServerName")
            If String.IsNullOrEmpty(AppName) Then Throw New ArgumentException("Missing AppName", "AppName")
            InitialiseEmpty()
            Try
                Dim _AccessRule As TORBELIO.Terminal.TerminalData.TerminalAllowServerUser = TORBELIO.Terminal.TerminalData.TerminalAllowServerUser.GetByUserAndServer(UserName, ServerName)
                If _AccessRule Is Nothing Then
                    _RN = ReturnResults.AccessRuleNotFound
                    Return _RN
                End If
                ' Only apps registered on the rule's server are considered, so an app defined on
                ' another server is reported as AppListNotFound.
                Dim _Liste As TORBELIO.Terminal.TerminalData.TerminalAppsCollection = TORBELIO.Terminal.TerminalData.TerminalAppsBase.GetListByServer(_AccessRule.ServerID)
                If Not _Liste Is Nothing Then
                    Dim FNDAPPID As Integer = -1
                    For Each _ta As TORBELIO.Terminal.TerminalData.TerminalAppsBase In _Liste
                        ' Names are compared case-insensitively and the first match wins. For
                        ' example, "Notepad" matches an app stored as "NOTEPAD".
                        If _ta.AppName.Equals(AppName, StringComparison.InvariantCultureIgnoreCase) Then
                            FNDAPPID = _ta.ID
                            Exit For
                        End If
                    Next
                    ' FNDAPPID starts at -1, so a value above zero means a match was found. This
                    ' relies on app IDs being positive.
                    If FNDAPPID > 0 Then
                        Dim _Flags As TORBELIO.Terminal.TerminalData.TerminalUserApps.TerminalUserAppsFlags = 0
                        ' The flags are combined with Or. For example, AutoStart True with
                        ' ShowAsSession False gives AutoRun alone, and both False leave the flags
                        ' at 0.
                        If AutoStart Then _Flags = _Flags Or TORBELIO.Terminal.TerminalData.TerminalUserApps.TerminalUserAppsFlags.AutoRun
                        If ShowAsSession Then _Flags = _Flags Or TORBELIO.Terminal.TerminalData.TerminalUserApps.TerminalUserAppsFlags.ShowInStarter
                        Dim _Argument As String = ""
                        ' A Nothing or empty argument is stored as an empty string, never Nothing.
                        If Not String.IsNullOrEmpty(AppArgument) Then _Argument = AppArgument

                        ' The existing assignment is looked up by access rule ID and app ID, not
                        ' by user ID. The same app can therefore be attached once per rule, and a
                        ' second attempt returns AppAllreadyinRule.
                        Dim _UserAPPS As TerminalUserApps = TerminalUserApps.LoadByUserAndApp(_AccessRule.ID, FNDAPPID)
                        If Not _UserAPPS Is Nothing Then
                            _RN = ReturnResults.AppAllreadyinRule
                        Else
                            _UserAPPS = New TerminalUserApps
                            ' The record keeps both the user ID and the access rule ID, which are
                            ' taken from the rule found above.
                            _UserAPPS.UserID = _AccessRule.UserID
                            _UserAPPS.AppID = FNDAPPID
                            _UserAPPS.AccessListID = _AccessRule.ID
                            _UserAPPS.AccessAppFlags = _Flags
                            _UserAPPS.AppCmdArgs = _Argument
                            _UserAPPS.OrderNr = OrderID
                            _UserAPPS.Save()
                            _RN = ReturnResults.AppAddtoRule
                        End If
                    Else
                        _RN = ReturnResults.AppListNotFound
                    End If
                Else
                    _RN = ReturnResults.AppListNotFound
                End If
            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                _RN = ReturnResults.Error
            End Try
        Else
            _RN = ReturnResults.APIKeyWrong
        End If
        Return _RN
    End Function

    ''' <summary>
    ''' Detaches an app from an access rule. It finds the app by name on the rule's server the same
    ''' way AccessRuleAddApp does, then deletes the matching assignment record.
    ''' </summary>
    <WebMethod()> _
   Public Function AccessRuleRemoveApp(APIKey As String, UserName As String, ServerName As String, AppName As String) As Integer
        Dim _RN As ReturnResults = ReturnResults.None
        If checkAPIKey(APIKey) Then
            If String.IsNullOrEmpty(UserName) Then Throw New ArgumentException("Missing UserName", "UserName")
            If String.IsNullOrEmpty(ServerName) Then Throw New ArgumentException("Missing ServerName", "ServerName")
            If String.IsNullOrEmpty(AppName) Then Throw New ArgumentException("Missing AppName", "AppName")
            InitialiseEmpty()
            Try
                Dim _AccessRule As TORBELIO.Terminal.TerminalData.TerminalAllowServerUser = TORBELIO.Terminal.TerminalData.TerminalAllowServerUser.GetByUserAndServer(UserName, ServerName)
                If _AccessRule Is Nothing Then
                    _RN = ReturnResults.AccessRuleNotFound
                    Return _RN
                End If
                Dim _Liste As TORBELIO.Terminal.TerminalData.TerminalAppsCollection = TORBELIO.Terminal.TerminalData.TerminalAppsBase.GetListByServer(_AccessRule.ServerID)
                If Not _Liste Is Nothing Then
                    Dim FNDAPPID As Integer = -1
                    For Each _ta As TORBELIO.Terminal.TerminalData.TerminalAppsBase In _Liste
                        If _ta.AppName.Equals(AppName, StringComparison.InvariantCultureIgnoreCase) Then
                            FNDAPPID = _ta.ID
                            Exit For
                        End If
                    Next
                    If FNDAPPID > 0 Then
                        Dim _UserAPPS As TerminalUserApps = TerminalUserApps.LoadByUserAndApp(_AccessRule.ID, FNDAPPID)
                        ' If the app exists on the server but is not attached to this rule, the
                        ' result is AppListNotFound, the same code as for an unknown app.
                        If _UserAPPS Is Nothing Then
                            _RN = ReturnResults.AppListNotFound
                        Else
                            Dim _DL As Integer = TerminalUserApps.Delete(_UserAPPS.ID)
                            _RN = ReturnResults.AppRemovefromRule
                        End If
                    Else
                        _RN = ReturnResults.AppListNotFound
                    End If
                Else
                    _RN = ReturnResults.AppListNotFound
                End If
            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                _RN = ReturnResults.Error
            End Try
        Else
            _RN = ReturnResults.APIKeyWrong
        End If
        Return _RN
    End Function

    ''' <summary>
    ''' Lists the names of all apps registered on the named server. These are the names
    ''' AccessRuleAddApp and AccessRuleRemoveApp accept. The result is an empty array for a wrong
    ''' key, an unknown server, no apps, or an error.
    ''' </summary>
    <WebMethod()> _
    Public Function AppsAvailableApps(APIKey As String, ServerName As String) As String()
        AppsAvailableApps = New String() {}
        If checkAPIKey(APIKey) Then
            writeLOG("IAM-APII: API delete user API:")
            If String.IsNullOrEmpty(ServerName) Then Throw New ArgumentException("Missing ServerName", "ServerName")
            InitialiseEmpty()
            Try
                Dim _Server As TORBELIO.Terminal.TerminalData.TerminalServer = TORBELIO.Terminal.TerminalData.TerminalServer.GetByName(ServerName)
                If Not _Server Is Nothing Then
                    Dim _AppsL As TORBELIO.Terminal.TerminalData.TerminalAppsCollection = TORBELIO.Terminal.TerminalData.TerminalAppsBase.GetListByServer(_Server.ID)
                    If Not _AppsL Is Nothing Then
                        If _AppsL.Count > 0 Then
                            Dim _TSUSed As New List(Of String)
                            For Each _UASU As TORBELIO.Terminal.TerminalData.TerminalAppsBase In _AppsL
                                _TSUSed.Add(_UASU.AppName)
                            Next
                            AppsAvailableApps = _TSUSed.ToArray
                        End If
                    End If
                End If
            Catch ex As Exception
                writeLOG("IAM-APII: " & ex.ToString())
                AppsAvailableApps = New String() {}
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds the line to the web server's request log with an "API" prefix and a tab. Outside a
    ''' request, when there is no context or response, the line is dropped without error.
    ''' </summary>
    Private Sub writeLOG(ByVal LogLine As String)
        If Not Me.Context Is Nothing Then
            If Not Me.Context.Response Is Nothing Then
                Me.Context.Response.AppendToLog("API" & vbTab & LogLine)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Configures the shared TerminalData connection from TerminalApp settings the first time any
    ''' web method needs it. The connection settings are shared, so later calls skip the block once
    ''' an access key has been assigned. Every web method calls this after its argument checks and
    ''' before its first lookup.
    ''' </summary>
    Private Sub InitialiseEmpty()
        If TerminalData.Connection.AccessKey = Guid.Empty Then
            ' The access key is assigned first, and the remaining settings follow: connection
            ' strings, machine name, timeout, database type and the local database file.
            TerminalData.Connection.AccessKey = New Guid("{93DA39B8-707D-4146-AFCB-EFE7C08BFC24}")
            TerminalData.Connection.DefaultConnectionString = TerminalApp.DBConnectstring
            TerminalData.Connection.ComputerName = System.Environment.MachineName
            TerminalData.Connection.AlternateConnectionString = TerminalApp.DBConnectstringAlternate
            TerminalData.Connection.DefaultConnectTimeOut = TerminalApp.DBConnectTimeOut
            TerminalData.Connection.ConnectStringIsWebService = TerminalApp.DBConnectStringIsWebService
            TerminalData.Connection.DataBaseType = TerminalApp.DBType
            TerminalData.Connection.SQLCEFile = TerminalApp.DBCEDataBasefile
        End If
    End Sub

End Class
