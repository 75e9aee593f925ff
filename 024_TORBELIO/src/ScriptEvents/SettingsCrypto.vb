Imports System.Security.Cryptography
Imports System.Text

Namespace ScriptEvents
''' <summary>
''' Protects the credentials kept in the settings file for this machine (DPAPI, machine scope).
''' </summary>
Friend NotInheritable Class SettingsCrypto
    Friend Shared Function Encrypt(ByVal Text As String) As String
        Return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(Text), Nothing, DataProtectionScope.LocalMachine))
    End Function

    Friend Shared Function Decrypt(ByVal Text As String) As String
        Return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(Text), Nothing, DataProtectionScope.LocalMachine))
    End Function
End Class
End Namespace
