Namespace TORBELIO.Terminal.ServerService.Logging
''' <summary>
''' One named setting of a log destination; Logger hands it to the destination's public field or
''' property of that name.
''' </summary>
Friend Class Setting
    Public ReadOnly Property Name As String
    Public ReadOnly Property Value As String

    Public Sub New(ByVal Name As String, ByVal Value As String)
        Me.Name = Name
        Me.Value = Value
    End Sub
End Class
End Namespace
