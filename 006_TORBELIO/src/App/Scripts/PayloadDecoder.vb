Namespace App.Scripts
	Friend Class PayloadDecoder
		Friend Shared Function Decompress(ByVal stream As System.IO.Stream) As Byte()
			Dim flags As Byte = CByte(stream.ReadByte)
			Dim data(CInt(stream.Length - 2)) As Byte
			Dim readCount As Integer = stream.Read(data, 0, data.Length)
			If (flags And 1) <> 0 Then
				Dim des As New System.Security.Cryptography.DESCryptoServiceProvider
				Dim iv(7) As Byte
				Buffer.BlockCopy(data, 0, iv, 0, 8)
				des.IV = iv
				Dim key(7) As Byte
				Buffer.BlockCopy(data, 8, key, 0, 8)
				Dim allZero As Boolean = True
				Dim current As Byte
				Dim keyBytes As Byte()
				Do While True
					Dim index As Integer = 0
					keyBytes = key
					Do While index < keyBytes.Length
						current = keyBytes(index)
						If (current <> 0) Then
							allZero = False
							Exit Do
						End If
						index += 1
					Loop
					If allZero Then
						key = System.Reflection.Assembly.GetExecutingAssembly.GetName.GetPublicKeyToken
					End If
					Exit Do
				Loop
				des.Key = key
				data = des.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16)
			End If
			If (flags And 2) <> 0 Then
				Try
					Dim input As New System.IO.MemoryStream(data)
					Dim deflate As New System.IO.Compression.DeflateStream(input, System.IO.Compression.CompressionMode.Decompress)
					Dim output As New System.IO.MemoryStream(CInt(input.Length) * 2)
					Dim bufferSize As Integer = 1000
					Dim buffer(bufferSize - 1) As Byte
					Dim count As Integer
					Do While True
						count = deflate.Read(buffer, 0, bufferSize)
						If count > 0 Then
							output.Write(buffer, 0, count)
						End If
						If count < bufferSize Then
							Exit Do
						End If
					Loop
					data = output.ToArray
				Catch ex As Exception

				End Try
			End If
			Return data
		End Function
	End Class

End Namespace
