Imports TORBELIO.Terminal.ScriptInterfaces

Namespace ScriptEvents
''' <summary>
''' The data of the access a script runs for; access ID 0 when it runs for none.
''' </summary>
Friend Class UserData
    Implements IUserData

    Private ReadOnly accessID As Integer

    Friend Sub New(ByVal accessID As Integer)
        Me.accessID = accessID
    End Sub
End Class
End Namespace
