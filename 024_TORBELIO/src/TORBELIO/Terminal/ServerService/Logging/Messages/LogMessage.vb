Namespace TORBELIO.Terminal.ServerService.Logging
''' <summary>
''' One log entry with the facts about where and when it was written.
''' </summary>
Friend MustInherit Class LogMessage
    Public Property Level As TraceLevel
    ''' <summary>The name of the logger that writes the entry.</summary>
    Public Property Name As String = ""
    Public Property Message As String = ""
    Public ReadOnly Property MachineName As String = Environment.MachineName
    Public ReadOnly Property AppName As String = Process.GetCurrentProcess().ProcessName
    Public ReadOnly Property AppDomainFriendlyName As String = AppDomain.CurrentDomain.FriendlyName
    Public ReadOnly Property TimeUTC As Date = Date.UtcNow
    Public ReadOnly Property OSPlatform As String = Environment.OSVersion.Platform.ToString
    Public ReadOnly Property OSVersion As String = Environment.OSVersion.VersionString
    Public ReadOnly Property StackTrace As String = Environment.StackTrace
    Public ReadOnly Property UserDomainName As String = Environment.UserDomainName
    Public ReadOnly Property Username As String = Environment.UserName
    Public ReadOnly Property UserInteractive As Boolean = Environment.UserInteractive
    Public ReadOnly Property RuntimeVersion As String = Environment.Version.ToString
End Class

Friend Class EnterMethodMessage
    Inherits LogMessage
End Class

Friend Class ExitMethodMessage
    Inherits LogMessage
End Class

Friend Class StringMessage
    Inherits LogMessage
End Class

Friend Class ErrorMessage
    Inherits LogMessage
    Public Property Exception As Exception
End Class

Friend Class ValueMessage
    Inherits LogMessage
    Public Property Value As Object
End Class

Friend Class ObjectMessage
    Inherits LogMessage
    Public Property Data As Object

    Public Overrides Function ToString() As String
        Return Message & If(Data Is Nothing, "", Environment.NewLine & Data.ToString)
    End Function
End Class
End Namespace
