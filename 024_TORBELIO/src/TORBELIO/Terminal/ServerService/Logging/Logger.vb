Imports ScriptEvents

Namespace TORBELIO.Terminal.ServerService.Logging
''' <summary>
''' Writes log entries to the destinations described by its holders. Initialize creates them;
''' each gets the entries up to its holder's level (Error 1 ... Verbose 4).
''' </summary>
Friend Class Logger
    Public Property Name As String = ""
    Public Property Destinations As New List(Of DestinationHolder)
    Private ReadOnly active As New List(Of Destination)

    Public Sub Initialize()
        For Each holder As DestinationHolder In Destinations
            Dim item As Destination = CType(Activator.CreateInstance(Type.GetType(holder.Type, True)), Destination)
            If holder.Settings IsNot Nothing Then
                For Each setting As Setting In holder.Settings.Values
                    item.ApplySetting(setting)
                Next
            End If
            item.Level = holder.Level
            item.Initialize()
            active.Add(item)
        Next
    End Sub

    Public Sub DeInitialize()
        For Each item As Destination In active
            item.DeInitialize()
        Next
        active.Clear()
    End Sub

    Public Sub EnterMethod()
        Send(New EnterMethodMessage With {.Message = CallerName(), .Level = TraceLevel.Verbose})
    End Sub

    Public Sub ExitMethod()
        Send(New ExitMethodMessage With {.Message = CallerName(), .Level = TraceLevel.Verbose})
    End Sub

    Public Sub SendString(ByVal Text As String, ByVal Level As TraceLevel)
        Send(New StringMessage With {.Message = Text, .Level = Level})
    End Sub

    Public Sub SendError(ByVal Text As String, ByVal Level As TraceLevel)
        Send(New ErrorMessage With {.Message = Text, .Level = Level})
    End Sub

    Public Shared Sub WriteEventError(ByVal ex As Exception)
        SystemLog.LogException(GetType(Logger).FullName, ex)
    End Sub

    Private Shared Function CallerName() As String
        Dim method As Reflection.MethodBase = New StackFrame(2).GetMethod()
        Return method.DeclaringType.Name & "." & method.Name
    End Function

    Private Sub Send(ByVal message As LogMessage)
        message.Name = Name
        For Each item As Destination In active
            If message.Level > item.Level Then Continue For
            Try
                If TypeOf message Is EnterMethodMessage Then
                    item.EnterMethod(CType(message, EnterMethodMessage))
                ElseIf TypeOf message Is ExitMethodMessage Then
                    item.ExitMethod(CType(message, ExitMethodMessage))
                ElseIf TypeOf message Is ErrorMessage Then
                    item.SendError(CType(message, ErrorMessage))
                Else
                    item.SendString(CType(message, StringMessage))
                End If
            Catch ex As Exception
                WriteEventError(ex)
            End Try
        Next
    End Sub
End Class
End Namespace
