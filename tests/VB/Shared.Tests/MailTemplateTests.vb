Imports System.IO
Imports Stubs.Smtp
Imports TORBELIO.MailTemplate
Imports Xunit

Public Class MailTemplateTests
    <Fact>
    Public Sub TemplateFilledAndSentToSmtpServer()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "SendPassword.xml"), "<EmailTemplate><From>portal@example.org</From><Subject>Password for %User Name%</Subject><Body Html=""true"">Dear %Name%, your password is %Password%.</Body></EmailTemplate>")
        Using Sink As New SmtpSink()
            Dim Template As New EmailTemplate(Folder, "SendPassword.xml")
            Template.LoadData(New Dictionary(Of String, Object) From {{"User Name", "jdoe"}, {"Name", "Doe"}, {"Password", "s3cret"}})
            Template.ToSingleAddress = "jdoe@example.org"
            Call New EmailProcessor("127.0.0.1", Sink.Port).SendEmail(Template)
            Dim Mail As ReceivedMail = Assert.Single(Sink.Mails)
            Assert.Equal("portal@example.org", Mail.From)
            Assert.Equal({"jdoe@example.org"}, Mail.Recipients)
            Assert.Contains("Subject: Password for jdoe", Mail.Data)
            Assert.Contains("Dear Doe, your password is s3cret.", Mail.Data)
        End Using
        Directory.Delete(Folder, True)
    End Sub
End Class
