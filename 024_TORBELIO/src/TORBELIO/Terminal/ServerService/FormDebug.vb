' Debug form that starts a ScriptEventService on load and stops it on close by simulating clicks
' on its two buttons, so manual and automatic use share one start and stop path.
Imports ScriptEvents

Namespace TORBELIO.Terminal.ServerService
Public Class FormDebug
    Dim Service As ScriptEventService

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' The Nothing check stops repeated clicks from creating a second service while one is
        ' running.
        If Service Is Nothing Then
            Service = New ScriptEventService
            Dim temp As Boolean = Service.Init(New String() {})
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If Not Service Is Nothing Then
            Service.DeInit()
            ' Clearing the field after DeInit lets Button1 start a fresh service later.
            Service = Nothing
        End If
    End Sub

    Private Sub FormDebug_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Button1.PerformClick()
    End Sub

    Private Sub FormDebug_FormClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.FormClosed
        Button2.PerformClick()
    End Sub
End Class
End Namespace
