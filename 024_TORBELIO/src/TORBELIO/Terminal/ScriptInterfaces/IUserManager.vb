Namespace TORBELIO.Terminal.ScriptInterfaces
''' <summary>
''' The account directory functions that a script reaches through the UserManager object.
''' </summary>
Public Interface IUserManager
    Inherits IDisposable

    Enum BaseClasses
        User
        Group
        Computer
    End Enum

    Sub LogoffUser()
    Function LogonUser(ByVal DomainOrComputer As String, ByVal UserName As String, ByVal PassWord As String) As Boolean
    Function AddUserToGroup(ByVal DomainOrComputer As String, ByVal GroupName As String, ByVal UserName As String) As Boolean
    Function ComputerExists(ByVal Domain As String, ByVal ComputerName As String) As Boolean
    Function CreateComputer(ByVal Domain As String, ByVal ComputerName As String) As Boolean
    Function CreateGroup(ByVal DomainOrComputer As String, ByVal GroupName As String) As Boolean
    Function DeleteComputer(ByVal Domain As String, ByVal ComputerName As String) As Boolean
    Function DeleteGroup(ByVal DomainOrComputer As String, ByVal GroupName As String) As Boolean
    Function GetComputerProperty(ByVal Domain As String, ByVal ComputerName As String, ByVal PropertyName As String) As Object
    Function GetGroupProperty(ByVal DomainOrComputer As String, ByVal GroupName As String, ByVal PropertyName As String) As Object
    Function GetUserProperty(ByVal DomainOrComputer As String, ByVal UserName As String, ByVal PropertyName As String) As Object
    Function GroupExists(ByVal DomainOrComputer As String, ByVal GroupName As String) As Boolean
    Function RemoveUserFromGroup(ByVal DomainOrComputer As String, ByVal GroupName As String, ByVal UserName As String) As Boolean
    Function RemoveUserPrivilege(ByVal DomainOrComputer As String, ByVal UserName As String, ByVal PrivilegeName As String) As Boolean
    Function SetComputerProperty(ByVal Domain As String, ByVal ComputerName As String, ByVal PropertyName As String, ByVal PropertyValue As Object) As Boolean
    Function SetGroupProperty(ByVal DomainOrComputer As String, ByVal GroupName As String, ByVal PropertyName As String, ByVal PropertyValue As Object) As Boolean
    Function SetUserPrivilege(ByVal DomainOrComputer As String, ByVal UserName As String, ByVal PrivilegeName As String) As Boolean
    Function SetUserProperty(ByVal DomainOrComputer As String, ByVal UserName As String, ByVal PropertyName As String, ByVal PropertyValue As Object) As Boolean
    Function UserExists(ByVal DomainOrComputer As String, ByVal UserName As String) As Boolean
    Function IsUserMemberofGroup(ByVal DomainOrComputer As String, ByVal GroupName As String, ByVal UserName As String) As Boolean
End Interface

''' <summary>
''' The data of the access a script runs for (the UserData object).
''' </summary>
Public Interface IUserData
End Interface

''' <summary>
''' The services of the server service that a script reaches (the Scriptrunner object).
''' </summary>
Public Interface IServerServices
End Interface
End Namespace
