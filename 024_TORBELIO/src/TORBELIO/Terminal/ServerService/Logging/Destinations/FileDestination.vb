Imports System.IO

Namespace TORBELIO.Terminal.ServerService.Logging.Destinations
''' <summary>
''' Appends log entries to one file a day, LogPath\FileName_yyyyMMdd FileExtension. On start it
''' deletes that logger's files older than KeepDays, keeping the newest KeepCount in any case.
''' </summary>
Friend Class FileDestination
    Inherits Destination
    Public LogPath As String = ""
    Public FileName As String = "ServerService"
    Public FileExtension As String = ".log"
    Public KeepDays As Integer = 30
    Public KeepCount As Integer = 3
    Private ReadOnly writeLock As New Object

    Public Overrides Sub Initialize()
        MyBase.Initialize()
        Directory.CreateDirectory(LogPath)
        Dim files As New List(Of FileInfo)(New DirectoryInfo(LogPath).GetFiles(FileName & "_*" & FileExtension))
        files.Sort(Function(a, b) b.LastWriteTime.CompareTo(a.LastWriteTime))
        For i As Integer = KeepCount To files.Count - 1
            If files(i).LastWriteTime < Date.Now.AddDays(-KeepDays) Then files(i).Delete()
        Next
    End Sub

    Public Overrides Sub DeInitialize()
    End Sub

    Private Sub Write(ByVal Msg As LogMessage, ByVal Text As String)
        Dim line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2} {3}", Msg.TimeUTC.ToLocalTime, Msg.Level, Msg.Name, Text)
        SyncLock writeLock
            File.AppendAllText(Path.Combine(LogPath, FileName & "_" & Date.Now.ToString("yyyyMMdd") & FileExtension), line & Environment.NewLine)
        End SyncLock
    End Sub

    Public Overrides Sub EnterMethod(ByVal EMM As EnterMethodMessage)
        Write(EMM, "> " & EMM.Message)
    End Sub
    Public Overrides Sub ExitMethod(ByVal EMM As ExitMethodMessage)
        Write(EMM, "< " & EMM.Message)
    End Sub
    Public Overrides Sub SendError(ByVal EM As ErrorMessage)
        Write(EM, If(EM.Exception Is Nothing, EM.Message, EM.Message & Environment.NewLine & EM.Exception.ToString))
    End Sub
    Public Overrides Sub SendString(ByVal SM As StringMessage)
        Write(SM, SM.Message)
    End Sub
    Public Overrides Sub SendValue(ByVal VM As ValueMessage)
        Write(VM, VM.Message & " " & Convert.ToString(VM.Value))
    End Sub
    Public Overrides Sub SendObject(ByVal OM As ObjectMessage)
        Write(OM, OM.ToString)
    End Sub
End Class
End Namespace
