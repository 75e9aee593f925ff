Imports TORBELIO.Terminal.ScriptInterfaces

Namespace ScriptEvents
''' <summary>
''' The server services handed to a script, bound to the request and the script it runs for.
''' </summary>
Friend Class Scriptrunner
    Implements IServerServices

    Private ReadOnly context As ClientContext
    Private ReadOnly scriptName As String

    Friend Sub New(ByVal context As ClientContext, ByVal scriptName As String)
        Me.context = context
        Me.scriptName = scriptName
    End Sub
End Class
End Namespace
