Imports TORBELIO.INI

''' <summary>
''' NorraVia.ini beside the program, read once when created; a missing file gives every default.
''' </summary>
Public Class IniFile
    Private ReadOnly oIni As IniData

    Public Sub New()
        oIni = IniData.Load(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(IniFile).Assembly.Location), "NorraVia.ini"))
    End Sub

    Public Function IniReadValue(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        If oIni Is Nothing Then
            Return DefaultValue
        End If
        Return oIni(Section)(Key, DefaultValue)
    End Function
End Class
