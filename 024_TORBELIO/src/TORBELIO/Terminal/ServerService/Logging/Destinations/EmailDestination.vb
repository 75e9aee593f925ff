' Turns log messages into email. Each Send override builds a field dictionary through
' CreateDefaultData, fills its Message entry according to the message kind, and hands it to
' SendEmail. SendEmail loads the dictionary into an email template and sends it through an
' EmailProcessor. Method enter and exit messages produce no mail.
Imports TORBELIO.MailTemplate
Imports TORBELIO.Terminal
Imports ScriptEvents

Namespace TORBELIO.Terminal.ServerService.Logging.Destinations
Friend Class EmailDestination
    Inherits Destination
    Public EmailServer As String = "localhost"
    Public EmailServerPort As Integer = 25
    Public EmailServerUsername As String = ""
    Public EmailServerPassword As String = ""
    Public EmailTemplate As String = ""
    Public EmailTemplateFolder As String = ""
    Public EmailEnable As Boolean = False
    Public EmailFrom As String = ""
    Public EmailTo As String = ""

    Public Overrides Sub Initialize()
        MyBase.Initialize()
    End Sub

    Public Overrides Sub DeInitialize()
    End Sub

    Private Function SendEmail(ByVal Data As Dictionary(Of String, Object)) As Boolean
        Try
            ' All four conditions must hold, or nothing is sent and False is returned. False is
            ' also returned when any step throws, with the exception going to
            ' Logger.WriteEventError instead of the caller.
            If EmailEnable = True AndAlso Not Data Is Nothing AndAlso _
                            Not String.IsNullOrEmpty(EmailTemplate) AndAlso Not String.IsNullOrEmpty(EmailTemplateFolder) Then
                Dim Template As New TORBELIO.MailTemplate.EmailTemplate(EmailTemplateFolder, EmailTemplate)
                Template.LoadData(Data)
                ' From and To are overridden only when configured; otherwise the template's own
                ' values are kept.
                If Not String.IsNullOrEmpty(EmailFrom) Then Template.From = EmailFrom
                Dim Tos As String() = Nothing
                If Not String.IsNullOrEmpty(EmailTo) Then
                    ' EmailTo is a semicolon-separated list. For example, "x;;y" yields two
                    ' recipients because empty entries are dropped, while ";" yields none and
                    ' leaves To untouched.
                    Tos = EmailTo.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                    If Tos.Length > 0 Then Template.To = Tos
                End If
                Dim Email As New EmailProcessor(EmailServer, EmailServerPort)
                ' Credentials are passed only when a username is set; an empty username selects
                ' the overload that takes just the template.
                If String.IsNullOrEmpty(EmailServerUsername) Then
                    Email.SendEmail(Template)
                Else
                    Email.SendEmail(Template, EmailServerUsername, EmailServerPassword)
                End If
                Return True
            End If
        Catch ex As Exception
            Logger.WriteEventError(ex)
        End Try
        Return False
    End Function

    Private Function CreateDefaultData(ByVal Msg As LogMessage) As Dictionary(Of String, Object)
        Dim Data As New Dictionary(Of String, Object)
        Try
            ' Message starts empty and each Send method overwrites it. If reading any field
            ' throws, the error is logged and the entries set so far are still returned.
            Data("Level") = Msg.Level.ToString
            Data("Name") = Msg.Name
            Data("Message") = ""
            Data("MachineName") = Msg.MachineName
            Data("AppName") = Msg.AppName
            Data("AppDomainFriendlyName") = Msg.AppDomainFriendlyName
            Data("UTCTime") = Msg.TimeUTC
            Data("OSPlatform") = Msg.OSPlatform
            Data("OSVersion") = Msg.OSVersion
            Data("Stack") = Msg.StackTrace
            Data("UserDomainName") = Msg.UserDomainName
            Data("UserName") = Msg.Username
            Data("UserInteractive") = Msg.UserInteractive
            Data("RuntimeVersion") = Msg.RuntimeVersion
        Catch ex As Exception
            Logger.WriteEventError(ex)
        End Try
        Return Data
    End Function

    ''' <summary>
    ''' Method entry and exit messages send no email.
    ''' </summary>
    Public Overrides Sub EnterMethod(ByVal EMM As EnterMethodMessage)
    End Sub
    Public Overrides Sub ExitMethod(ByVal EMM As ExitMethodMessage)
    End Sub

    Public Overrides Sub SendError(ByVal EM As ErrorMessage)
        Dim Data As Dictionary(Of String, Object) = CreateDefaultData(EM)
        If Not Data Is Nothing Then
            ' An attached exception takes priority, and its full ToString text, including type,
            ' message and stack trace, replaces the plain message.
            If EM.Exception Is Nothing Then
                Data("Message") = EM.Message
            Else
                Data("Message") = EM.Exception.ToString
            End If
            SendEmail(Data)
        End If
    End Sub

    Public Overrides Sub SendString(ByVal SM As StringMessage)
        Dim Data As Dictionary(Of String, Object) = CreateDefaultData(SM)
        If Not Data Is Nothing Then
            Data("Message") = SM.Message
            SendEmail(Data)
        End If
    End Sub

    Public Overrides Sub SendValue(ByVal VM As ValueMessage)
        Dim Data As Dictionary(Of String, Object) = CreateDefaultData(VM)
        If Not Data Is Nothing Then
            If VM.Value Is Nothing Then
                Data("Message") = VM.Message
            Else
                ' With a value present, the body is the value's text on one line and the message
                ' on the next. For example, value 42 and message "count" give "42", a newline,
                ' "count" and a newline.
                Dim Builder As New Text.StringBuilder
                Builder.AppendLine(VM.Value.ToString)
                Builder.AppendLine(VM.Message)
                Data("Message") = Builder.ToString
            End If
            SendEmail(Data)
        End If
    End Sub

    Public Overrides Sub SendObject(ByVal OM As ObjectMessage)
        Dim Data As Dictionary(Of String, Object) = CreateDefaultData(OM)
        If Not Data Is Nothing Then
            ' The body is the message object's own ToString rendering rather than one of its
            ' fields.
            Data("Message") = OM.ToString
            SendEmail(Data)
        End If
    End Sub
End Class
End Namespace
