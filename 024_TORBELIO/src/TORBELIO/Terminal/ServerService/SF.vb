Imports ScriptEvents

Namespace TORBELIO.Terminal.ServerService
''' <summary>
''' Writes a tagged line to the service's main log (the trace listeners when it has none).
''' </summary>
Friend Module SF
    Friend Sub WriteLog(ByVal Tag As String, ByVal Text As String)
        Dim log As Logging.Logger = ScriptEventService.MainLogger
        If log Is Nothing Then
            Trace.WriteLine(Tag & ": " & Text)
        Else
            log.SendString(Tag & ": " & Text, TraceLevel.Verbose)
        End If
    End Sub

    Friend Sub WriteLog(ByVal Tag As String, ByVal ex As Exception)
        Dim log As Logging.Logger = ScriptEventService.MainLogger
        If log Is Nothing Then
            Trace.WriteLine(Tag & ": " & ex.ToString)
        Else
            log.SendError(Tag & ": " & ex.ToString, TraceLevel.Error)
        End If
    End Sub
End Module
End Namespace
