Imports TORBELIO.Terminal.ScriptInterfaces
Imports System.DirectoryServices
Imports ScriptEvents

Namespace TORBELIO.Terminal.ServerService
Public Class UserManager
#Region " Implements IUserManager "
    Implements IUserManager
    ''' <summary>
    ''' Read at the moment each directory entry is created, so changing AdminUserName or
    ''' AdminPassword affects only later calls.
    ''' </summary>
    Private m_UserName As String = ""
    ''' <summary>
    ''' Paired with m_UserName as the credential pair given to every WinNT container entry in this
    ''' class. Like the user name, it is read when the entry is created, not when the instance is
    ''' built.
    ''' </summary>
    Private m_Password As String = ""
    ''' <summary>
    ''' Friend field, set only by the constructor in this class. The directory methods take their
    ''' container from their own argument through GetDomainName, not from this field.
    ''' </summary>
    Friend _domain As String = ""
    ''' <summary>
    ''' Owned by this instance. It is set only by LogonUser and released by LogonUser, LogoffUser or
    ''' Dispose.
    ''' </summary>
    Private objWindowsAccountImpersonation As LogonSession = Nothing

    ''' <summary>
    ''' A Nothing DomainName leaves _domain at its initial "".
    ''' </summary>
    Friend Sub New(ByVal DomainName As String)
        ' Only Nothing is filtered out. An empty or whitespace-only name is stored unchanged.
        If Not DomainName Is Nothing Then
            _domain = DomainName
        End If
    End Sub

    ''' <summary>
    ''' Stored without any check, Nothing included. Each method opens a fresh DirectoryEntry, so a
    ''' new value takes effect at the very next directory call.
    ''' </summary>
    Friend Property AdminUserName() As String
        Get
            Return m_UserName
        End Get
        Set(ByVal Value As String)
            m_UserName = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, like AdminUserName, and read afresh by each directory method when it opens
    ''' its container entry.
    ''' </summary>
    Friend Property AdminPassword() As String
        Get
            Return m_Password
        End Get
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property

    ''' <summary>
    ''' Has no Implements clause, so callers reach it through UserManager rather than IUserManager.
    ''' Success is reported as True. An empty domain or name, a duplicate account and any other COM
    ''' failure all surface as exceptions, so no path through the method returns False.
    ''' </summary>
    Public Function CreateUser(ByVal DomainOrComputer As String, ByVal UserName As String, ByVal Password As String) As Boolean
        ' Resolves Nothing or "" to the current user's domain, or the machine name when that is
        ' empty, and "." to the machine name, before the WinNT path is built.
        DomainOrComputer = GetDomainName(DomainOrComputer)
        ' GetDomainName returns Nothing or "" only when its fallbacks are empty, so this check
        ' normally passes after the defaulting above.
        If Not String.IsNullOrEmpty(DomainOrComputer) Then
            If Not String.IsNullOrEmpty(UserName) Then
                Dim entIDirectory As DirectoryEntry = New DirectoryEntry(String.Format("WinNT://{0}", DomainOrComputer), m_UserName, m_Password)
                If Not entIDirectory Is Nothing Then
                    ' Children.Add only builds the entry in memory; the account does not exist in
                    ' the directory until CommitChanges succeeds.
                    Dim entIAccount As DirectoryEntry = entIDirectory.Children.Add(UserName, "user")
                    ' The password is set on the uncommitted entry, before CommitChanges, and is
                    ' applied as part of that same commit.
                    Dim objRet As Object = entIAccount.Invoke("SetPassword", New Object() {Password})
                    Try
                        entIAccount.CommitChanges()
                    Catch COMEx As Runtime.InteropServices.COMException
                        ' The code maps COM error -2147022672 to an "already exists"
                        ' ArgumentException; every other COM error propagates as it is.
                        Select Case COMEx.ErrorCode
                            Case -2147022672
                                Throw New ArgumentException("UserNameAlreadyExists", "UserName")
                            Case Else
                                Throw COMEx
                        End Select
                    End Try
                    ' Reached only after CommitChanges returned. When the commit throws, control
                    ' leaves before these Dispose calls.
                    entIAccount.Dispose()
                    entIAccount = Nothing

                End If
                entIDirectory.Dispose()
                entIDirectory = Nothing
                ' Returned once both entries are disposed. Because every failure throws, a caller
                ' can treat True as "the account now exists".
                Return True
            Else
                ' An empty UserName reports the same "InvalidDomainName" message as an empty
                ' domain.
                Throw New ArgumentException("InvalidDomainName")
            End If
        Else
            Throw New ArgumentException("InvalidDomainName")
        End If
    End Function

    ''' <summary>
    ''' Looks the user up by name and class "user", then removes it. A missing user throws
    ''' ArgumentException("UserNotFound"), both from the mapped COM error and from a null lookup
    ''' result.
    ''' </summary>
    Public Function DeleteUser(ByVal DomainOrComputer As String, ByVal UserName As String) As Boolean
        ' Same defaulting as CreateUser: Nothing, "" and "." resolve to the local domain or
        ' machine before the lookup.
        DomainOrComputer = GetDomainName(DomainOrComputer)
        If Not String.IsNullOrEmpty(DomainOrComputer) Then
            If Not String.IsNullOrEmpty(UserName) Then
                Dim entIDirectory As DirectoryEntry = New DirectoryEntry(String.Format("WinNT://{0}", DomainOrComputer), m_UserName, m_Password)
                If Not entIDirectory Is Nothing Then
                    Dim entIAccount As DirectoryEntry = Nothing
                    Try
                        ' Find signals a missing entry by throwing; the code maps -2147022675 to
                        ' not-found and rethrows any other COM error.
                        entIAccount = entIDirectory.Children.Find(UserName, "user")
                    Catch COMEx As Runtime.InteropServices.COMException
                        Select Case COMEx.ErrorCode
                            Case -2147022675
                                Throw New ArgumentException("UserNotFound", "UserName")
                            Case Else
                                Throw COMEx
                        End Select
                    End Try
                    ' Find reports a missing name by throwing. This Nothing branch is a second
                    ' guard that raises the same "UserNotFound" exception.
                    If Not entIAccount Is Nothing Then
                        ' Children.Remove deletes the entry directly in the directory; no
                        ' CommitChanges is needed.
                        entIDirectory.Children.Remove(entIAccount)
                        entIAccount.Dispose()
                        entIAccount = Nothing
                    Else
                        Throw New ArgumentException("UserNotFound", "UserName")
                    End If
                    entIDirectory.Dispose()
                    entIDirectory = Nothing
                    ' A missing user never reaches this line, so True means Children.Remove
                    ' returned without error.
                    Return True
                End If
            Else
                Throw New ArgumentException("InvalidDomainName")
            End If
        Else
            Throw New ArgumentException("InvalidDomainName")
        End If
        Return Nothing
    End Function

    Private Function GetDomainName(ByVal Value As String) As String
        ' Covers both Nothing and "". Whitespace such as " " is not empty and passes straight
        ' through to the last branch.
        If String.IsNullOrEmpty(Value) Then
            If Not String.IsNullOrEmpty(Environment.UserDomainName) Then
                Return Environment.UserDomainName
            Else
                Return Environment.MachineName
            End If
        Else
            ' String.Equals(String) is an exact ordinal match against a single dot. ".\" or " ."
            ' are returned unchanged and end up in the path as written.
            If Value.Equals(".") Then
                Return Environment.MachineName
            Else
                Return Value
            End If
        End If
    End Function

    ''' <summary>
    ''' Does nothing when no session is held, so it may be called any number of times.
    ''' </summary>
    Public Sub LogoffUser() Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.LogoffUser
        If Not objWindowsAccountImpersonation Is Nothing Then
            objWindowsAccountImpersonation.Dispose()
            objWindowsAccountImpersonation = Nothing
        End If
    End Sub

    Private Shared Function UserSplit(ByVal Value As String) As String()
        If Not String.IsNullOrEmpty(Value) Then
            Return Value.Split(CType("\/", Char()), 2, StringSplitOptions.RemoveEmptyEntries)
        Else
            Return New String() {}
        End If
    End Function

    ''' <summary>
    ''' Unlike the directory methods, DomainOrComputer is passed to DoLogon as given, without
    ''' GetDomainName, so Nothing or "" throws here and "." is not turned into the machine name.
    ''' </summary>
    Public Function LogonUser(ByVal DomainOrComputer As String, ByVal UserName As String, ByVal PassWord As String) As Boolean Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.LogonUser
        ' Both argument checks run before any existing session is touched, so a rejected call
        ' leaves the current session in place.
        If String.IsNullOrEmpty(DomainOrComputer) Then
            Throw New ArgumentException("InvalidDomainName", "DomainOrComputer")
        End If
        If String.IsNullOrEmpty(UserName) Then
            Throw New ArgumentException("InvalidUserName", "UserName")
        End If
        ' Only one logon session is held at a time, so an existing one is disposed before the new
        ' one replaces it.
        If Not objWindowsAccountImpersonation Is Nothing Then
            objWindowsAccountImpersonation.Dispose()
            objWindowsAccountImpersonation = Nothing
        End If
        ' A fresh LogonSession is created for every call. DoLogon's Boolean is returned directly
        ' as this method's result.
        objWindowsAccountImpersonation = New LogonSession
        ' The new session stays stored even when DoLogon returns False or throws; it is released
        ' by the next LogonUser, LogoffUser or Dispose.
        Return objWindowsAccountImpersonation.DoLogon(DomainOrComputer, UserName, PassWord)
    End Function
#End Region
#Region " Implements IDisposable "
    ''' <summary>
    ''' Set by the first Dispose(Boolean) call of either kind. Once set, later calls skip the
    ''' release step.
    ''' </summary>
    Private disposed As Boolean


    ''' <summary>
    ''' Only the logon session is released. The disposed flag makes a second call do nothing
    ''' further.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            ' With disposing False nothing is released, yet the flag is still set below. A later
            ' Dispose() then finds the flag set and does not release the session either.
            If disposing Then
                If Not Me.objWindowsAccountImpersonation Is Nothing Then
                    Me.objWindowsAccountImpersonation.Dispose()
                    Me.objWindowsAccountImpersonation = Nothing
                End If
            End If
        End If
        ' Set outside both checks, so it records the first call whatever its disposing argument
        ' was.
        Me.disposed = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Stops the garbage collector from running a finalizer for this instance, since the
        ' session has already been released above.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#Region "Group and Users Management"
    ''' <summary>
    ''' All three arguments are tested in one condition after defaulting. An empty GroupName or
    ''' UserName therefore gives the same "InvalidDomainName" message as an empty domain.
    ''' </summary>
    Public Function AddUserToGroup( ByVal DomainOrComputer As String,  ByVal GroupName As String, ByVal UserName As String) As Boolean Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.AddUserToGroup
        ' Nothing, "" and "." resolve through GetDomainName, so group and user are searched in the
        ' local domain or machine by default.
        DomainOrComputer = GetDomainName(DomainOrComputer)
        If Not String.IsNullOrEmpty(DomainOrComputer) AndAlso Not String.IsNullOrEmpty(GroupName) AndAlso Not String.IsNullOrEmpty(UserName) Then
            Dim entIDirectory As DirectoryEntry = _
                  New DirectoryEntry(String.Format("WinNT://{0}", DomainOrComputer), m_UserName, m_Password)
            If Not entIDirectory Is Nothing Then
                Dim entIGroup As DirectoryEntry = Nothing
                Try
                    ' The group is looked up before the user, so when both are missing the caller
                    ' gets GroupNotFound. Both are searched in the same container, so the user
                    ' must live in DomainOrComputer.
                    entIGroup = entIDirectory.Children.Find(GroupName, "group")
                Catch COMEx As Runtime.InteropServices.COMException
                    Select Case COMEx.ErrorCode
                        Case -2147022675
                            Throw New ArgumentException("GroupNotFound", "GroupName")
                        Case Else
                            Throw COMEx
                    End Select
                End Try
                Dim entIUser As DirectoryEntry = Nothing
                Try
                    ' Searched in the same container as the group and filtered on class "user", so
                    ' a group with the same name is not matched.
                    entIUser = entIDirectory.Children.Find(UserName, "user")
                Catch COMEx As Runtime.InteropServices.COMException
                    Select Case COMEx.ErrorCode
                        Case -2147022675
                            Throw New ArgumentException("UserNotFound", "UserName")
                        Case Else
                            Throw COMEx
                    End Select
                End Try
                ' Find throws for missing names, so these Nothing branches repeat the lookup
                ' exceptions. They apply only when Find returns without a result.
                If Not entIGroup Is Nothing Then
                    If Not entIUser Is Nothing Then
                        Try
                            ' Membership is added by the user's ADsPath, not by its name; the
                            ' group is then committed.
                            Dim objRet As Object = entIGroup.Invoke("add", New Object() {entIUser.Path})
                            ' The membership change made by the add call is stored in the
                            ' directory by this commit on the group entry.
                            entIGroup.CommitChanges()
                        Catch COMEx As Runtime.InteropServices.COMException
                            ' A not-found error raised by the add itself is reported as
                            ' GroupNotFound as well, the same as a failed group lookup.
                            Select Case COMEx.ErrorCode
                                   'Group nicht gefunden
                                Case -2147022675
                                    Throw New ArgumentException("GroupNotFound", "GroupName")
                                Case Else
                                    Throw COMEx
                            End Select
                        End Try
                        ' Disposal runs only on the success path, after the commit. It covers the
                        ' user, then the group, then the container.
                        entIUser.Dispose()
                        entIUser = Nothing
                        entIGroup.Dispose()
                        entIDirectory.Dispose()
                        Return True
                    Else
                        Throw New ArgumentException("UserNotFound", "UserName")
                    End If
                Else
                    Throw New ArgumentException("GroupNotFound", "GroupName")
                End If
            End If
        Else
            Throw New ArgumentException("InvalidDomainName")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns False only when the lookup fails with the not-found code -2147022675. Other COM
    ''' errors propagate. An empty domain is defaulted by GetDomainName; an empty ComputerName
    ''' throws ArgumentException("InvalidComputerName").
    ''' </summary>
    Public Function ComputerExists( ByVal Domain As String,  ByVal ComputerName As String) As Boolean Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.ComputerExists
        Domain = GetDomainName(Domain)
        If Not String.IsNullOrEmpty(Domain) AndAlso Not String.IsNullOrEmpty(ComputerName) Then
            Dim entIDirectory As DirectoryEntry = _
                  New DirectoryEntry(String.Format("WinNT://{0}", Domain), m_UserName, m_Password)
            If Not entIDirectory Is Nothing Then
                Dim entIComputer As DirectoryEntry = Nothing
                Try
                    ' Filtered on class "computer", so a user or group with the same name does not
                    ' count as an existing computer.
                    entIComputer = entIDirectory.Children.Find(ComputerName, "computer")
                Catch COMEx As Runtime.InteropServices.COMException
                    Select Case COMEx.ErrorCode
                        Case -2147022675
                            ' Leaves from inside the Catch, before the Dispose calls that follow
                            ' the Try.
                            Return False
                        Case Else
                            Throw COMEx
                    End Select
                End Try
                If Not entIComputer Is Nothing Then
                    entIComputer.Dispose()
                    entIComputer = Nothing
                End If
                entIDirectory.Dispose()
                entIDirectory = Nothing
                ' True whenever Find returned without throwing.
                Return True
            End If
        Else
            ' GetDomainName normally fills Domain, so this branch is reached mostly for an empty
            ' ComputerName. Either way the message names the computer.
            Throw New ArgumentException("InvalidComputerName")
        End If
        Return False
    End Function

    ''' <summary>
    ''' Domain is used as given, without GetDomainName. An empty Domain or ComputerName throws
    ''' ArgumentException("InvalidComputerName"). The code maps -2147022672 to
    ''' ComputerAlreadyExists.
    ''' </summary>
    Public Function CreateComputer( ByVal Domain As String,  ByVal ComputerName As String) As Boolean Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.CreateComputer
        If Not String.IsNullOrEmpty(Domain) Then
            If Not String.IsNullOrEmpty(ComputerName) Then
                Dim entIDirectory As DirectoryEntry = _
                      New DirectoryEntry(String.Format("WinNT://{0}", Domain), m_UserName, m_Password)
                If Not entIDirectory Is Nothing Then
                    ' Builds the computer entry in memory only. It exists in the directory once
                    ' the CommitChanges below succeeds.
                    Dim entIComputer As DirectoryEntry = entIDirectory.Children.Add(ComputerName, "computer")
                    Try
                        entIComputer.CommitChanges()
                    Catch COMEx As Runtime.InteropServices.COMException
                        Select Case COMEx.ErrorCode
                            Case -2147022672
                                Throw New ArgumentException("ComputerAlreadyExists", "ComputerName")
                            Case Else
                                Throw COMEx
                        End Select
                    End Try
                    entIComputer.Dispose()
                    entIComputer = Nothing
                End If
                entIDirectory.Dispose()
                entIDirectory = Nothing
                ' Every failure throws, so True is the only value this method returns.
                Return True
            Else
                Throw New ArgumentException("InvalidComputerName")
            End If
        Else
            Throw New ArgumentException("InvalidComputerName")
        End If
    End Function

    ''' <summary>
    ''' Same add-then-commit order as CreateUser. A group that already exists is reported as
    ''' GroupAlreadyExists; every other COM error propagates.
    ''' </summary>
    Public Function CreateGroup( ByVal DomainOrComputer As String,  ByVal GroupName As String) As Boolean Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.CreateGroup
        ' Nothing, "" and "." are resolved by GetDomainName, as in CreateUser, before the
        ' container path is built.
        DomainOrComputer = GetDomainName(DomainOrComputer)
        If Not String.IsNullOrEmpty(DomainOrComputer) Then
            If Not String.IsNullOrEmpty(GroupName) Then
                Dim entIDirectory As DirectoryEntry = _
                      New DirectoryEntry(String.Format("WinNT://{0}", DomainOrComputer), m_UserName, m_Password)
                If Not entIDirectory Is Nothing Then
                    ' Added as a child of the resolved container with the WinNT class "group".
                    ' Nothing is written until CommitChanges below.
                    Dim entIGroup As DirectoryEntry = entIDirectory.Children.Add(GroupName, "group")
                    Try
                        entIGroup.CommitChanges()
                    Catch COMEx As Runtime.InteropServices.COMException
                        Select Case COMEx.ErrorCode
                            Case -2147022672
                                Throw New ArgumentException("GroupAlreadyExists", "GroupName")
                            Case Else
                                Throw COMEx
                        End Select
                    End Try
                    entIGroup.Dispose()
                    entIGroup = Nothing
                End If
                entIDirectory.Dispose()
                entIDirectory = Nothing
                ' Returned after the group and container entries are disposed. All failures throw
                ' instead of returning False.
                Return True
            Else
                Throw New ArgumentException("InvalidDomainName")
            End If
        Else
            Throw New ArgumentException("InvalidDomainName")
        End If
    End Function

    ''' <summary>
    ''' Domain is used as given, without GetDomainName, so "." and "" are not resolved to the local
    ''' machine or the current domain.
    ''' </summary>
    Public Function DeleteComputer( ByVal Domain As String,  ByVal ComputerName As String) As Boolean Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.DeleteComputer
        If Not String.IsNullOrEmpty(Domain) Then
            If Not String.IsNullOrEmpty(ComputerName) Then
                Dim entIDirectory As DirectoryEntry = _
                      New DirectoryEntry(String.Format("WinNT://{0}", Domain), m_UserName, m_Password)
                If Not entIDirectory Is Nothing Then
                    Dim entIComputer As DirectoryEntry = Nothing
                    Try
                        ' Filtered on class "computer", so only a computer entry with this name is
                        ' removed. A user or group of the same name is left alone.
                        entIComputer = entIDirectory.Children.Find(ComputerName, "computer")
                    Catch COMEx As Runtime.InteropServices.COMException
                        Select Case COMEx.ErrorCode
                            Case -2147022675
                                ' A missing computer is reported with the message "UserNotFound"
                                ' and parameter name "UserName", the same values DeleteUser uses.
                                Throw New ArgumentException("UserNotFound", "UserName")
                            Case Else
                                Throw COMEx
                        End Select
                    End Try
                    If Not entIComputer Is Nothing Then
                        ' Children.Remove deletes the entry in the directory itself, so no
                        ' CommitChanges follows.
                        entIDirectory.Children.Remove(entIComputer)
                        entIComputer.Dispose()
                        entIComputer = Nothing
                    Else
                        Throw New ArgumentException("UserNotFound", "UserName")
                    End If
                    entIDirectory.Dispose()
                    entIDirectory = Nothing
                    Return True
                End If
            Else
                Throw New ArgumentException("InvalidDomainName")
            End If
        Else
            Throw New ArgumentException("InvalidDomainName")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks the group up by name and class, then removes it from the container. A missing group
    ''' throws ArgumentException("GroupNotFound").
    ''' </summary>
    Public Function DeleteGroup( ByVal DomainOrComputer As String,  ByVal GroupName As String) As Boolean Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.DeleteGroup
        ' Nothing, "" and "." resolve through GetDomainName before the group is looked up.
        DomainOrComputer = GetDomainName(DomainOrComputer)
        If Not String.IsNullOrEmpty(DomainOrComputer) Then
            If Not String.IsNullOrEmpty(GroupName) Then
                Dim entIDirectory As DirectoryEntry = _
                      New DirectoryEntry(String.Format("WinNT://{0}", DomainOrComputer), m_UserName, m_Password)
                If Not entIDirectory Is Nothing Then
                    Dim entIGroup As DirectoryEntry = Nothing
                    Try
                        ' Filtered on class "group", so a user with the same name is neither
                        ' matched nor removed.
                        entIGroup = entIDirectory.Children.Find(GroupName, "group")
                    Catch COMEx As Runtime.InteropServices.COMException
                        Select Case COMEx.ErrorCode
                            Case -2147022675
                                ' A missing group gives the message "GroupNotFound" here and in
                                ' the Nothing branch below alike.
                                Throw New ArgumentException("GroupNotFound", "UserName")
                            Case Else
                                Throw COMEx
                        End Select
                    End Try
                    If Not entIGroup Is Nothing Then
                        entIDirectory.Children.Remove(entIGroup)
                        entIGroup.Dispose()
                        entIGroup = Nothing
                    Else
                        Throw New ArgumentException("GroupNotFound", "UserName")
                    End If
                    entIDirectory.Dispose()
                    entIDirectory = Nothing
                    ' Reached only after Children.Remove returned. A missing group throws rather
                    ' than returning False.
                    Return True
                End If
            Else
                Throw New ArgumentException("InvalidDomainName")
            End If
        Else
            Throw New ArgumentException("InvalidDomainName")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Domain passes through GetDomainName inside GetProperty. Unlike in CreateComputer and
    ''' DeleteComputer, an empty Domain or "." is resolved here.
    ''' </summary>
    Public Function GetComputerProperty( ByVal Domain As String,  ByVal ComputerName As String,  ByVal PropertyName As String) As Object Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.GetComputerProperty
        ' Each wrapper only fixes the base class; all argument checks, defaulting and error
        ' mapping happen in GetProperty or SetProperty.
        Return GetProperty(Domain, ComputerName, IUserManager.BaseClasses.Computer, PropertyName)
    End Function

    Public Function GetGroupProperty( ByVal DomainOrComputer As String, ByVal GroupName As String, ByVal PropertyName As String) As Object Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.GetGroupProperty
        Return GetProperty(DomainOrComputer, GroupName, IUserManager.BaseClasses.Group, PropertyName)
    End Function

    Public Function GetUserProperty( ByVal DomainOrComputer As String, ByVal UserName As String,  ByVal PropertyName As String) As Object Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.GetUserProperty
        Return GetProperty(DomainOrComputer, UserName, IUserManager.BaseClasses.User, PropertyName)
    End Function

    ''' <summary>
    ''' Returns False only for the not-found code -2147022675; any other COM error propagates. Empty
    ''' arguments throw instead of returning False.
    ''' </summary>
    Public Function GroupExists( ByVal DomainOrComputer As String,  ByVal GroupName As String) As Boolean Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.GroupExists
        ' Nothing, "" and "." are resolved by GetDomainName, so the check runs against the local
        ' domain or machine by default.
        DomainOrComputer = GetDomainName(DomainOrComputer)
        If Not String.IsNullOrEmpty(DomainOrComputer) Then
            If Not String.IsNullOrEmpty(GroupName) Then
                Dim entIDirectory As DirectoryEntry = _
                      New DirectoryEntry(String.Format("WinNT://{0}", DomainOrComputer), m_UserName, m_Password)
                If Not entIDirectory Is Nothing Then
                    Dim entIGroup As DirectoryEntry = Nothing
                    Try
                        ' Filtered on class "group", so a user with this name does not make the
                        ' method return True.
                        entIGroup = entIDirectory.Children.Find(GroupName, "group")
                    Catch COMEx As Runtime.InteropServices.COMException
                        Select Case COMEx.ErrorCode
                            Case -2147022675
                                ' Leaves from inside the Catch, before the Dispose calls that
                                ' follow the Try.
                                Return False
                            Case Else
                                Throw COMEx
                        End Select
                    End Try
                    If Not entIGroup Is Nothing Then
                        entIGroup.Dispose()
                        entIGroup = Nothing
                    End If
                    entIDirectory.Dispose()
                    entIDirectory = Nothing
                    ' True whenever Find returned without throwing.
                    Return True
                End If
            Else
                Throw New ArgumentException("InvalidDomainName")
            End If
        Else
            Throw New ArgumentException("InvalidDomainName")
        End If
        Return False
    End Function

    ''' <summary>
    ''' Checks run in this order: domain, group, user, then the group lookup and the user lookup.
    ''' The first failure decides which exception the caller sees.
    ''' </summary>
    Public Function RemoveUserFromGroup( ByVal DomainOrComputer As String,  ByVal GroupName As String, ByVal UserName As String) As Boolean Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.RemoveUserFromGroup
        ' Nothing, "" and "." resolve through GetDomainName before any of the name checks below.
        DomainOrComputer = GetDomainName(DomainOrComputer)
        If Not String.IsNullOrEmpty(DomainOrComputer) Then
            If Not String.IsNullOrEmpty(GroupName) Then
                If Not String.IsNullOrEmpty(UserName) Then
                    Dim entIDirectory As DirectoryEntry = _
                          New DirectoryEntry(String.Format("WinNT://{0}", DomainOrComputer), m_UserName, m_Password)
                    If Not entIDirectory Is Nothing Then
                        Dim entIGroup As DirectoryEntry = Nothing
                        Try
                            ' The group is looked up first, so when both group and user are
                            ' missing the caller gets GroupNotFound.
                            entIGroup = entIDirectory.Children.Find(GroupName, "group")
                        Catch COMEx As Runtime.InteropServices.COMException
                            Select Case COMEx.ErrorCode
                                Case -2147022675
                                    Throw New ArgumentException("GroupNotFound", "GroupName")
                                Case Else
                                    Throw COMEx
                            End Select
                        End Try
                        Dim entIUser As DirectoryEntry = Nothing
                        Try
                            entIUser = entIDirectory.Children.Find(UserName, "user")
                        Catch COMEx As Runtime.InteropServices.COMException
                            Select Case COMEx.ErrorCode
                                Case -2147022675
                                    Throw New ArgumentException("UserNotFound", "UserName")
                                Case Else
                                    Throw COMEx
                            End Select
                        End Try
                        If Not entIGroup Is Nothing Then
                            If Not entIUser Is Nothing Then
                                Try
                                    ' The member is removed by its ADsPath string, and the group
                                    ' is then committed.
                                    entIGroup.Invoke("Remove", New Object() {entIUser.Path.ToString})
                                    ' Stores the member removal in the directory; Invoke("Remove")
                                    ' alone only changes the group entry.
                                    entIGroup.CommitChanges()

                                Catch COMEx As Runtime.InteropServices.COMException
                                    Select Case COMEx.ErrorCode
                                        Case -2147022675
                                            ' A not-found error from Remove or the commit is
                                            ' reported as GroupNotFound, the same mapping
                                            ' AddUserToGroup uses.
                                            Throw New ArgumentException("GroupNotFound", "GroupName")
                                        Case Else
                                            Throw COMEx
                                    End Select
                                End Try
                                entIUser.Dispose()
                                entIUser = Nothing
                                entIGroup.Dispose()
                                entIDirectory.Dispose()
                                ' Returned after user, group and container are disposed. Every
                                ' failure path throws instead.
                                Return True
                            Else
                                Throw New ArgumentException("UserNotFound", "UserName")
                            End If
                        Else
                            Throw New ArgumentException("GroupNotFound", "GroupName")
                        End If
                    End If
                Else
                    Throw New ArgumentException("InvalidDomainName")
                End If
            Else
                Throw New ArgumentException("InvalidDomainName")
            End If
        Else
            Throw New ArgumentException("InvalidDomainName")
        End If
        Return Nothing
    End Function

    Public Function RemoveUserPrivilege(ByVal DomainOrComputer As String, ByVal UserName As String, ByVal PrivilegeName As String) As Boolean Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.RemoveUserPrivilege
        Return True
    End Function

    ''' <summary>
    ''' Domain is defaulted by GetDomainName inside SetProperty, unlike in CreateComputer and
    ''' DeleteComputer.
    ''' </summary>
    Public Function SetComputerProperty( ByVal Domain As String,  ByVal ComputerName As String,  ByVal PropertyName As String,  ByVal PropertyValue As Object) As Boolean Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.SetComputerProperty
        Return SetProperty(Domain, ComputerName, IUserManager.BaseClasses.Computer, PropertyName, PropertyValue)
    End Function

    Public Function SetGroupProperty( ByVal DomainOrComputer As String,  ByVal GroupName As String,  ByVal PropertyName As String,  ByVal PropertyValue As Object) As Boolean Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.SetGroupProperty
        Return SetProperty(DomainOrComputer, GroupName, IUserManager.BaseClasses.Group, PropertyName, PropertyValue)
    End Function

    Public Function SetUserPrivilege( ByVal DomainOrComputer As String,  ByVal UserName As String,  ByVal PrivilegeName As String) As Boolean Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.SetUserPrivilege
        Return True
    End Function

    Public Function SetUserProperty( ByVal DomainOrComputer As String,  ByVal UserName As String,  ByVal PropertyName As String, ByVal PropertyValue As Object) As Boolean Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.SetUserProperty
        Return SetProperty(DomainOrComputer, UserName, IUserManager.BaseClasses.User, PropertyName, PropertyValue)
    End Function

    ''' <summary>
    ''' Returns False only for the not-found code -2147022675; any other COM error propagates. Empty
    ''' arguments throw instead of returning False.
    ''' </summary>
    Public Function UserExists( ByVal DomainOrComputer As String, ByVal UserName As String) As Boolean Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.UserExists
        ' Nothing, "" and "." are resolved by GetDomainName before the lookup.
        DomainOrComputer = GetDomainName(DomainOrComputer)
        If Not String.IsNullOrEmpty(DomainOrComputer) Then
            If Not String.IsNullOrEmpty(UserName) Then
                Dim entIDirectory As DirectoryEntry = _
                      New DirectoryEntry(String.Format("WinNT://{0}", DomainOrComputer), m_UserName, m_Password)
                If Not entIDirectory Is Nothing Then
                    Dim entIAccount As DirectoryEntry = Nothing
                    Try
                        ' Filtered on class "user", so a group with the same name is not reported
                        ' as an existing user.
                        entIAccount = entIDirectory.Children.Find(UserName, "user")
                    Catch COMEx As Runtime.InteropServices.COMException
                        Select Case COMEx.ErrorCode
                            Case -2147022675
                                ' On this not-found path the container is disposed before
                                ' returning False. The matching paths in GroupExists and
                                ' ComputerExists return without that call.
                                entIDirectory.Dispose()
                                Return False
                            Case Else
                                Throw COMEx
                        End Select
                    End Try
                    If Not entIAccount Is Nothing Then
                        entIAccount.Dispose()
                        entIAccount = Nothing
                    End If
                    entIDirectory.Dispose()
                    entIDirectory = Nothing
                    ' True whenever Find returned without throwing.
                    Return True
                End If
            Else
                Throw New ArgumentException("InvalidDomainName")
            End If
        Else
            Throw New ArgumentException("InvalidDomainName")
        End If
        Return False
    End Function

#End Region
#Region "Properties"
    ''' <summary>
    ''' Reads one property through the WinNT provider. Empty DomainOrComputer is defaulted. An empty
    ''' object name or PropertyName throws ArgumentException("InvalidDomainName"). A missing object
    ''' throws ArgumentException("UserOrGroupNotFound").
    ''' </summary>
    Public Function GetProperty(ByVal DomainOrComputer As String, ByVal UserOrGroupOrComputer As String, ByVal BaseType As IUserManager.BaseClasses, ByVal PropertyName As String) As Object
        ' Stays Nothing until InvokeGet assigns it. Only this variable is returned on the success
        ' path.
        Dim objReturnValue As Object = Nothing
        DomainOrComputer = GetDomainName(DomainOrComputer)
        If Not String.IsNullOrEmpty(DomainOrComputer) Then
            If Not String.IsNullOrEmpty(UserOrGroupOrComputer) Then
                If Not String.IsNullOrEmpty(PropertyName) Then
                    ' Filled from BaseType below. Each of the three enum members maps to exactly
                    ' one WinNT class name.
                    Dim strBaseClass As String = ""
                    ' Maps the enum to the WinNT schema class name that Children.Find filters on,
                    ' so a user and a group with the same name are told apart.
                    Select Case BaseType
                        Case IUserManager.BaseClasses.User
                            strBaseClass = "user"
                        Case IUserManager.BaseClasses.Group
                            strBaseClass = "group"
                        Case IUserManager.BaseClasses.Computer
                            strBaseClass = "computer"
                    End Select
                    Dim entIDirectory As DirectoryEntry = _
                           New DirectoryEntry(String.Format("WinNT://{0}", DomainOrComputer), m_UserName, m_Password)
                    If Not entIDirectory Is Nothing Then
                        Dim entIAccount As DirectoryEntry = Nothing
                        Try
                            ' The lookup is class-filtered. Asking with BaseType Group for a name
                            ' that only exists as a user throws "UserOrGroupNotFound".
                            entIAccount = entIDirectory.Children.Find(UserOrGroupOrComputer, strBaseClass)
                        Catch COMEx As Runtime.InteropServices.COMException
                            Select Case COMEx.ErrorCode
                                Case -2147022675
                                    Throw New ArgumentException("UserOrGroupNotFound", "UserOrGroup")
                                Case Else
                                    Throw COMEx
                            End Select
                        End Try
                        ' Find throws for missing names, so this branch applies only when it
                        ' returns Nothing. It gives the same "UserOrGroupNotFound" exception.
                        If Not entIAccount Is Nothing Then
                            ' Exceptions from InvokeGet are not caught here and reach the caller.
                            ' The returned object is passed through with the provider's own type.
                            objReturnValue = entIAccount.InvokeGet(PropertyName)
                            entIAccount.Dispose()
                            entIAccount = Nothing
                        Else
                            Throw New ArgumentException("UserOrGroupNotFound", "UserOrGroup")
                        End If
                        entIDirectory.Dispose()
                        entIDirectory = Nothing
                        ' Returned as InvokeGet produced it. A property that exists but has no
                        ' value comes back as whatever the provider returned.
                        Return objReturnValue
                    End If
                Else
                    Throw New ArgumentException("InvalidDomainName")
                End If
            Else
                Throw New ArgumentException("InvalidDomainName")
            End If
        Else
            Throw New ArgumentException("InvalidDomainName")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes one property on a user, group or computer and commits it. Empty DomainOrComputer is
    ''' defaulted by GetDomainName. An empty name or PropertyName throws
    ''' ArgumentException("InvalidDomainName"). The change is only stored by the CommitChanges
    ''' below.
    ''' </summary>
    Public Function SetProperty(ByVal DomainOrComputer As String, ByVal UserOrGroupOrComputer As String, ByVal BaseType As IUserManager.BaseClasses, ByVal PropertyName As String, ByVal PropertyValue As Object) As Boolean
        ' Nothing, "" and "." are resolved by GetDomainName, so the Set wrappers also work against
        ' the local domain or machine by default.
        DomainOrComputer = GetDomainName(DomainOrComputer)
        If Not String.IsNullOrEmpty(DomainOrComputer) Then
            If Not String.IsNullOrEmpty(UserOrGroupOrComputer) Then
                If Not String.IsNullOrEmpty(PropertyName) Then
                    Dim entIDirectory As DirectoryEntry = _
                          New DirectoryEntry(String.Format("WinNT://{0}", DomainOrComputer), m_UserName, m_Password)
                    If Not entIDirectory Is Nothing Then
                        Dim entIAccount As DirectoryEntry = Nothing
                        ' Same mapping as in GetProperty. The enum member decides which WinNT
                        ' class the lookup below accepts.
                        Dim strBaseClass As String = ""
                        Select Case BaseType
                            Case IUserManager.BaseClasses.User
                                strBaseClass = "user"
                            Case IUserManager.BaseClasses.Group
                                strBaseClass = "group"
                            Case IUserManager.BaseClasses.Computer
                                strBaseClass = "computer"
                        End Select
                        Try
                            ' A name that exists only under another class counts as missing and
                            ' throws "UserOrGroupNotFound".
                            entIAccount = entIDirectory.Children.Find(UserOrGroupOrComputer, strBaseClass)
                        Catch COMEx As Runtime.InteropServices.COMException
                            Select Case COMEx.ErrorCode
                                Case -2147022675
                                    Throw New ArgumentException("UserOrGroupNotFound", "UserName")
                                Case Else
                                    Throw COMEx
                            End Select
                        End Try
                        ' Find normally throws for a missing name, so this check is reached only
                        ' when it returns an entry or Nothing.
                        If Not entIAccount Is Nothing Then
                            If TypeOf PropertyValue Is Array Then
                                ' The value is wrapped in a one-element Object array that becomes
                                ' InvokeSet's whole argument list, so an array value reaches the
                                ' provider as a single argument rather than being spread into
                                ' several.
                                entIAccount.InvokeSet(PropertyName, New Object() {PropertyValue})
                            Else
                                entIAccount.InvokeSet(PropertyName, New Object() {PropertyValue})
                            End If
                            ' Nothing set through InvokeSet is persisted until this call; if it
                            ' throws, the entry is left uncommitted and not disposed here.
                            entIAccount.CommitChanges()
                            entIAccount.Dispose()
                            entIAccount = Nothing
                        Else
                            Throw New ArgumentException("UserOrGroupNotFound", "UserName")
                        End If
                        entIDirectory.Dispose()
                        entIDirectory = Nothing
                        ' True means CommitChanges returned without error. Every failure,
                        ' including a missing object, throws instead of returning False.
                        Return True
                    End If
                Else
                    Throw New ArgumentException("InvalidDomainName")
                End If
            Else
                Throw New ArgumentException("InvalidDomainName")
            End If
        Else
            Throw New ArgumentException("InvalidDomainName")
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads membership only: nothing is changed or committed. Lookups run group first, then user,
    ''' with the same not-found mapping as AddUserToGroup.
    ''' </summary>
    Public Function IsUserMemberofGroup(ByVal DomainOrComputer As String, ByVal GroupName As String, ByVal UserName As String) As Boolean Implements TORBELIO.Terminal.ScriptInterfaces.IUserManager.IsUserMemberofGroup
        ' Nothing, "" and "." are resolved by GetDomainName before the three name checks.
        DomainOrComputer = GetDomainName(DomainOrComputer)
        If Not String.IsNullOrEmpty(DomainOrComputer) Then
            If Not String.IsNullOrEmpty(GroupName) Then
                If Not String.IsNullOrEmpty(UserName) Then
                    Dim entIDirectory As DirectoryEntry = _
                          New DirectoryEntry(String.Format("WinNT://{0}", DomainOrComputer), m_UserName, m_Password)
                    If Not entIDirectory Is Nothing Then
                        Dim entIGroup As DirectoryEntry = Nothing
                        Try
                            entIGroup = entIDirectory.Children.Find(GroupName, "group")
                        Catch COMEx As Runtime.InteropServices.COMException
                            Select Case COMEx.ErrorCode
                                Case -2147022675
                                    Throw New ArgumentException("GroupNotFound", "GroupName")
                                Case Else
                                    Throw COMEx
                            End Select
                        End Try
                        Dim entIUser As DirectoryEntry = Nothing
                        Try
                            entIUser = entIDirectory.Children.Find(UserName, "user")
                        Catch COMEx As Runtime.InteropServices.COMException
                            Select Case COMEx.ErrorCode
                                Case -2147022675
                                    Throw New ArgumentException("UserNotFound", "UserName")
                                Case Else
                                    Throw COMEx
                            End Select
                        End Try
                        If Not entIGroup Is Nothing Then
                            If Not entIUser Is Nothing Then
                                ' IsMember receives the user's ADsPath, the same form passed to
                                ' add and Remove. Its result is converted with CBool.
                                Dim blnMember As Boolean = _
                                      CBool(entIGroup.Invoke("IsMember", New Object() {entIUser.Path}))
                                entIUser.Dispose()
                                entIUser = Nothing
                                entIGroup.Dispose()
                                entIDirectory.Dispose()
                                ' Returned only after both lookups succeeded. A missing group or
                                ' user throws instead of yielding False.
                                Return blnMember
                            Else
                                Throw New ArgumentException("UserNotFound", "UserName")
                            End If
                        Else
                            Throw New ArgumentException("GroupNotFound", "GroupName")
                        End If
                    End If
                Else
                    Throw New ArgumentException("InvalidDomainName")
                End If
            Else
                Throw New ArgumentException("InvalidDomainName")
            End If
        Else
            Throw New ArgumentException("InvalidDomainName")
        End If
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Members take the values 0, 1 and 2 in declaration order. This nested enum is a separate type
    ''' from the IUserManager.BaseClasses that GetProperty and SetProperty take.
    ''' </summary>
    Public Enum BaseClasses
        User
        Group
        Computer
    End Enum
End Class
End Namespace
