''' <summary>
''' Window showing an application's help file along one side of the screen, next to the start
''' screen that owns it.
''' </summary>
Public Class HelpScreen
    Inherits Form
    Implements IHelpScreen

    Private ReadOnly oBrowser As New WebBrowser With {.Dock = DockStyle.Fill}

    Public Sub New()
        Controls.Add(oBrowser)
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
    End Sub

    ''' <summary>
    ''' Side is the screen edge the window keeps to (Right, else Left), a third of the working area
    ''' wide and its full height; Sizable lets the user resize it.
    ''' </summary>
    Public Sub init(ByVal File As String, ByVal AppName As String, ByVal oOwner As Form, ByVal Side As AnchorStyles, ByVal Sizable As Boolean)
        Text = AppName
        Owner = oOwner
        Dim area As Rectangle = Screen.FromControl(oOwner).WorkingArea
        Dim iLeft As Integer = If((Side And AnchorStyles.Right) = AnchorStyles.Right, area.Right - area.Width \ 3, area.Left)
        Bounds = New Rectangle(iLeft, area.Top, area.Width \ 3, area.Height)
        FormBorderStyle = If(Sizable, FormBorderStyle.SizableToolWindow, FormBorderStyle.FixedToolWindow)
        oBrowser.Navigate(File)
    End Sub

    Private Sub CloseHelp() Implements IHelpScreen.Close
        Close()
    End Sub
End Class
