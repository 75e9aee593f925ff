Namespace ScriptEvents
''' <summary>
''' A script request from a client: the script, the user and the client's address.
''' </summary>
Friend Class ClientContext
    Inherits EventArgs

    Public Property ScriptID As Integer
    Public Property UserName As String
    Public Property ClientAddress As System.Net.IPAddress
End Class
End Namespace
