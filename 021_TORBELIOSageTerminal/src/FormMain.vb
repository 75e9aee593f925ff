''' <summary>
''' The log window of the configure modes; in time mode it asks for the initials to use as the
''' account and hands them on with StartProcess.
''' </summary>
Public Class FormMain
    Inherits Form

    Public Delegate Sub DoLogDelegate(ByVal Text As String)
    Public Event StartProcess(ByVal SilentConfigureServer As String)

    Friend WithEvents ButtonClose As New Button With {.Text = "Close", .Dock = DockStyle.Bottom, .Visible = False}
    Friend WithEvents ButtonStart As New Button With {.Text = "Start", .Dock = DockStyle.Bottom}
    Private ReadOnly TextInitials As New TextBox With {.Dock = DockStyle.Top}
    Private ReadOnly TextLog As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}

    Public Property TheTimeMode As Boolean

    Public Sub New()
        Text = My.Resources.MessageCloseAppTitle
        Width = 640
        Height = 400
        Controls.AddRange(New Control() {TextLog, TextInitials, ButtonStart, ButtonClose})
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        TextInitials.Visible = TheTimeMode
        ButtonStart.Visible = TheTimeMode
        MyBase.OnLoad(e)
    End Sub

    Public Sub DoLog(ByVal Text As String)
        TextLog.AppendText(Text & Environment.NewLine)
    End Sub

    Private Sub ButtonStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonStart.Click
        RaiseEvent StartProcess(TextInitials.Text.Trim())
    End Sub

    Private Sub ButtonClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonClose.Click
        Close()
    End Sub
End Class
