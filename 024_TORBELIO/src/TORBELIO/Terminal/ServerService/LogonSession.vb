Imports System.Runtime.InteropServices
Imports System.Security.Principal

Namespace TORBELIO.Terminal.ServerService
''' <summary>
''' Logs a Windows account on and impersonates it until disposed (advapi32 LogonUser; Windows
''' only).
''' </summary>
Friend Class LogonSession
    Implements IDisposable

    Private token As IntPtr = IntPtr.Zero
    Private context As WindowsImpersonationContext

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function LogonUser(ByVal user As String, ByVal domain As String, ByVal password As String, ByVal logonType As Integer, ByVal logonProvider As Integer, ByRef token As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CloseHandle(ByVal handle As IntPtr) As Boolean
    End Function

    Friend Function DoLogon(ByVal Domain As String, ByVal UserName As String, ByVal Password As String) As Boolean
        ' 2 = interactive logon, 0 = default provider.
        If Not LogonUser(UserName, Domain, Password, 2, 0, token) Then Return False
        context = WindowsIdentity.Impersonate(token)
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If context IsNot Nothing Then context.Undo()
        context = Nothing
        If token <> IntPtr.Zero Then CloseHandle(token)
        token = IntPtr.Zero
    End Sub
End Class
End Namespace
