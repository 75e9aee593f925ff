Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace App.Scripts
	Friend Class StringCipher

		Friend Shared Function Encrypt(ByVal value As String) As String
			If String.IsNullOrEmpty(value) Then
				Return ""
			End If
			Dim iv() As Byte = {8, 7, 6, 5, 4, 3, 2, 1}

			Dim ret As String
			Try
				Dim key() As Byte = {1, 2, 3, 4, 5, 6, 7, 8}
				Dim plainBytes() As Byte = Encoding.UTF8.GetBytes(value)
				Dim des As New DESCryptoServiceProvider
				Using memory As New MemoryStream
					Dim cryptoStream As New CryptoStream(memory, des.CreateEncryptor(key, iv), CryptoStreamMode.Write)
					cryptoStream.Write(plainBytes, 0, plainBytes.Length)
					cryptoStream.FlushFinalBlock()
					ret = Convert.ToBase64String(memory.ToArray)
				End Using
			Catch ex As Exception
				ret = ""
			End Try
			Return ret
		End Function

		Friend Shared Function Decrypt(ByVal value As String) As String
			If String.IsNullOrEmpty(value) Then
				Return ""
			End If
			Dim iv() As Byte = {8, 7, 6, 5, 4, 3, 2, 1}
			Dim ret As String
			Dim cipherBytes() As Byte = New Byte() {}

			Try
				Dim key() As Byte = {1, 2, 3, 4, 5, 6, 7, 8}
				Dim des As New DESCryptoServiceProvider

				cipherBytes = Convert.FromBase64String(value.Trim)

				Using memory As New MemoryStream
					Dim cryptoStream As New CryptoStream(memory, des.CreateDecryptor(key, iv), CryptoStreamMode.Write)
					cryptoStream.Write(cipherBytes, 0, cipherBytes.Length)
					cryptoStream.FlushFinalBlock()
					ret = Encoding.UTF8.GetString(memory.ToArray)
				End Using
			Catch ex As Exception
				ret = ""
			End Try
			Return ret
		End Function
	End Class
End Namespace
