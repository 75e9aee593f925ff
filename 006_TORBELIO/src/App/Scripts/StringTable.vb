Namespace App.Scripts
	Friend Class StringTable
		Friend Shared ReadOnly StringData() As Byte
		Shared Sub New()
			If StringData Is Nothing Then
				Dim executingAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
				Dim resourceStream As System.IO.Stream = executingAssembly.GetManifestResourceStream(executingAssembly.GetName.Name & executingAssembly.GetName.Name)
				StringData = PayloadDecoder.Decompress(resourceStream)
			End If
		End Sub

		Friend Shared Function GetString(ByVal index As Integer) As String
			Dim length As Integer = 0
			If (StringData(index) And &H80) = 0 Then
				length = StringData(index)
				index += 1
			Else
				If (StringData(index) And &H40) = 0 Then
					length = (StringData(index) And Not &H80) << 8
					length = length Or StringData(index + 1)
					index += 2
				Else
					length = (StringData(index) And Not &HC0) << 24
					length = length Or (CInt(StringData(index + 1)) << 16)
					length = length Or (CInt(StringData(index + 2)) << 8)
					length = length Or StringData(index + 3)
					index += 4
				End If
			End If
			If length < 1 Then
				Return String.Empty
			End If
			Dim chars((length \ 2) - 1) As Char
			Dim position As Integer = index
			Dim charIndex As Integer = 0
			Do While position < index + length
				chars(charIndex) = ChrW(StringData(position) Or (CInt(StringData(position + 1)) << 8))
				charIndex += 1
				position += 2
			Loop
			Dim retStr As String = New String(chars)
			Return String.Intern(retStr)
		End Function
	End Class
End Namespace
