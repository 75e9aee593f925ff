Imports System.Text

''' <summary>
''' Base32 (RFC 4648 alphabet A-Z, 2-7) for licence keys. Decoded data is a binary string: one
''' character per byte.
''' </summary>
Friend Module Base32Codec
    Private Const Alphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"

    Friend Function RemoveDashes(ByVal Text As String) As String
        Return Text.Replace("-", "")
    End Function

    ''' <summary>The decoded bytes as a binary string; "" when a character is not Base32.</summary>
    Friend Function Base32Dec(ByVal Text As String) As String
        Dim Result As New StringBuilder
        Dim Buffer As Integer = 0
        Dim Bits As Integer = 0
        For Each C As Char In Text.TrimEnd("="c).ToUpperInvariant()
            Dim Value As Integer = Alphabet.IndexOf(C)
            If Value < 0 Then Return ""
            Buffer = (Buffer << 5) Or Value
            Bits += 5
            If Bits >= 8 Then
                Bits -= 8
                Result.Append(ChrW((Buffer >> Bits) And &HFF))
            End If
        Next
        Return Result.ToString()
    End Function

    Friend Function BinStrToHexStr(ByVal Data As String) As String
        Dim Result As New StringBuilder
        For Each C As Char In Data
            Result.Append(AscW(C).ToString("X2"))
        Next
        Return Result.ToString()
    End Function
End Module
