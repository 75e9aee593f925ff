Imports System.Runtime.InteropServices

Namespace TORBELIO.Terminal.ServerService
Friend NotInheritable Class NativeMethods
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function GetShortPathName(ByVal longPath As String, ByVal shortPath As Text.StringBuilder, ByVal bufferSize As Integer) As Integer
    End Function

    ''' <summary>
    ''' The 8.3 form of a path. Only Windows file systems keep such names; elsewhere, or when a
    ''' path has none, the path itself is returned.
    ''' </summary>
    Friend Shared Function GetShortPath(ByVal LongPath As String) As String
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return LongPath
        Dim buffer As New Text.StringBuilder(260)
        Dim length As Integer = GetShortPathName(LongPath, buffer, buffer.Capacity)
        Return If(length > 0, buffer.ToString, LongPath)
    End Function
End Class
End Namespace
