''' <summary>
''' Decrypts the user-pool logons (ServiceItem.StartSession); 002's Friend twin of the TextMaker that
''' encrypts them in the WebMapper (025), with the same placeholder keys.
''' </summary>
Friend Class TextMaker
    Friend Shared Function SetData(ByVal strText As String) As String
        If Not String.IsNullOrEmpty(strText) Then
            Dim Key() As Byte = {1, 2, 3, 4, 5, 6, 7, 8} ' placeholder
            Dim bytesKey() As Byte = {8, 7, 6, 5, 4, 3, 2, 1} ' placeholder
            Try
                Dim bytesText() As Byte = Convert.FromBase64String(strText)
                If bytesText.Length > 0 Then
                    Using msDecrypt As New IO.MemoryStream()
                        Dim csDecrypt As New Security.Cryptography.CryptoStream(msDecrypt, New Security.Cryptography.DESCryptoServiceProvider().CreateDecryptor(bytesKey, Key), Security.Cryptography.CryptoStreamMode.Write)
                        csDecrypt.Write(bytesText, 0, bytesText.Length)
                        csDecrypt.FlushFinalBlock()
                        Return Text.Encoding.UTF8.GetString(msDecrypt.ToArray())
                    End Using
                End If
            Catch ex As Exception
                GlobalFunc.CentralError(ex)
            End Try
        End If
        Return ""
    End Function
End Class
