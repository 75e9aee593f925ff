Imports TORBELIO.Licensing.Runtime

''' <summary>
''' Tells the days left of the trial (OK goes on), or that it has ended: then no key is entered
''' here, and the dialog never returns OK.
''' </summary>
Public Class FormLicenseDialog
    Inherits Form

    Public Enum LicenseModes
        InTrail
        Expiered
    End Enum

    Public Property DialogMode As LicenseModes

    Private ReadOnly LabelText As New Label With {.Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleCenter}
    Private ReadOnly ButtonOk As New Button With {.Text = "OK", .Dock = DockStyle.Bottom}

    Public Sub New()
        Text = My.Resources.LicenseProductName
        FormBorderStyle = FormBorderStyle.FixedDialog
        Width = 360
        Height = 160
        Controls.AddRange(New Control() {LabelText, ButtonOk})
        AcceptButton = ButtonOk
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        If DialogMode = LicenseModes.InTrail Then
            LabelText.Text = My.Resources.LicenseDaysLeft & License.TrialDaysToTimeOut().ToString & My.Resources.LicenseDaysLeftPart2
            ButtonOk.DialogResult = DialogResult.OK
        Else
            LabelText.Text = My.Resources.LicenseExpired
            ButtonOk.DialogResult = DialogResult.Cancel
        End If
        MyBase.OnLoad(e)
    End Sub
End Class
