' Stand-in for the licence key hasher that 019_Licensing's Activation calls: the algorithm that
' signs and decodes licence keys is not in the repository. This stand-in refuses every key:
' VerifyKey is always False and DecodeKeyValue always 0 (no period, no licence count).
' Compiled into 019_Licensing/src/Licensing.vbproj.
Friend Module KeyHasher
    Friend Function VerifyKey(ByVal Key As String, ByVal Licensee As Object, ByVal Machine As String) As Boolean
        Return False
    End Function

    Friend Function DecodeKeyValue(ByVal Key As String, ByVal Licensee As Object, ByVal Machine As String) As Integer
        Return 0
    End Function
End Module
