Imports System.Net
Imports System.Net.Mail

''' <summary>Sends filled EmailTemplates through the SMTP server it is given (port 25 unless named).</summary>
Public Class EmailProcessor
    Private ReadOnly _Server As String
    Private ReadOnly _Port As Integer

    Public Sub New(SmtpServer As String)
        Me.New(SmtpServer, 25)
    End Sub

    Public Sub New(SmtpServer As String, Port As Integer)
        _Server = SmtpServer
        _Port = Port
    End Sub

    Public Sub SendEmail(Template As EmailTemplate)
        SendEmail(Template, Nothing, Nothing)
    End Sub

    Public Sub SendEmail(Template As EmailTemplate, UserName As String, Password As String)
        Using Message As New MailMessage()
            Message.From = New MailAddress(Template.From)
            For Each Address As String In Template.To
                Message.To.Add(Address)
            Next
            Message.Subject = Template.Subject
            Message.Body = Template.Body
            Message.IsBodyHtml = Template.IsHtml
            Using Client As New SmtpClient(_Server, _Port)
                If UserName IsNot Nothing Then Client.Credentials = New NetworkCredential(UserName, Password)
                Client.Send(Message)
            End Using
        End Using
    End Sub
End Class
