Imports Microsoft.Win32

Namespace TORBELIO.Terminal.ServerService
''' <summary>
''' Opens registry keys in a chosen view (64-bit or 32-bit) of the registry.
''' </summary>
Friend NotInheritable Class RegistryHelper
    Friend Enum RegWow64Options
        None = 0
        KEY_WOW64_64KEY = &H100
        KEY_WOW64_32KEY = &H200
    End Enum

    Friend Shared ReadOnly g_WindowsIsX64 As Boolean = Environment.Is64BitOperatingSystem

    Friend Shared Function OpenSubKey(ByVal ParentKey As RegistryKey, ByVal SubKeyName As String, ByVal Writable As Boolean, ByVal Options As RegWow64Options) As RegistryKey
        Dim view As RegistryView = RegistryView.Default
        If Options = RegWow64Options.KEY_WOW64_64KEY Then view = RegistryView.Registry64
        If Options = RegWow64Options.KEY_WOW64_32KEY Then view = RegistryView.Registry32
        Dim hive As RegistryHive = RegistryHive.LocalMachine
        If ParentKey.Name = Registry.CurrentUser.Name Then hive = RegistryHive.CurrentUser
        Return RegistryKey.OpenBaseKey(hive, view).OpenSubKey(SubKeyName, Writable)
    End Function
End Class
End Namespace
