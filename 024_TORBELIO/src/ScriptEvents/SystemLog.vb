Namespace ScriptEvents
''' <summary>
''' Writes to the Application event log under the service's source (Mono: MONO_EVENTLOG_TYPE).
''' Where the event log can't be written, the entry goes to the trace listeners.
''' </summary>
Friend NotInheritable Class SystemLog
    Private Const Source As String = "TORBELIO.Terminal.ServerService"

    Friend Shared Sub WriteInfo(ByVal Title As String, ByVal Text As String)
        WriteEntry(Title & ": " & Text, EventLogEntryType.Information)
    End Sub

    Friend Shared Sub LogException(ByVal Text As String, ByVal ex As Exception)
        WriteEntry(Text & Environment.NewLine & ex.ToString, EventLogEntryType.Error)
    End Sub

    Friend Shared Sub WriteEntry(ByVal Text As String, ByVal EntryType As EventLogEntryType)
        Try
            If Not EventLog.SourceExists(Source) Then EventLog.CreateEventSource(Source, "Application")
            EventLog.WriteEntry(Source, Text, EntryType)
        Catch ex As Exception
            Trace.WriteLine(Text)
        End Try
    End Sub
End Class
End Namespace
