Imports System.ServiceProcess
Imports System.Windows.Forms
Imports TORBELIO.Terminal.ServerService

Namespace ScriptEvents
''' <summary>
''' The Windows service that hosts ScriptEventService: Init on start, DeInit on stop. Started
''' interactively, Main shows FormDebug instead, whose Load starts the service.
''' </summary>
Friend Class ServerServiceHost
    Inherits ServiceBase

    Private service As ScriptEventService

    Friend Sub New()
        ServiceName = "TORBELIO.Terminal.ServerService"
    End Sub

    Friend Shared Sub Main(ByVal args() As String)
        If StartedInteractively() Then
            Application.Run(New FormDebug)
        Else
            ServiceBase.Run(New ServiceBase() {New ServerServiceHost})
        End If
    End Sub

    ''' <summary>
    ''' Interactive where the desktop says so. Mono reports no desktop, so there the service host
    ''' decides: mono-service hands ServiceBase its RunService callback before it calls Main.
    ''' </summary>
    Private Shared Function StartedInteractively() As Boolean
        If Environment.UserInteractive Then Return True
        Dim hostCallback As Reflection.FieldInfo = GetType(ServiceBase).GetField("RunService", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Return hostCallback IsNot Nothing AndAlso hostCallback.GetValue(Nothing) Is Nothing
    End Function

    Protected Overrides Sub OnStart(ByVal args() As String)
        service = New ScriptEventService
        service.Init(args)
    End Sub

    Protected Overrides Sub OnStop()
        If service IsNot Nothing Then service.DeInit()
        service = Nothing
    End Sub
End Class
End Namespace
