Imports System.Reflection

Namespace TORBELIO.Terminal.ServerService.Logging
''' <summary>
''' A place log messages go to. Logger creates it from a DestinationHolder, sets its public fields
''' and properties from the holder's settings (unknown names are skipped) and hands it the messages
''' up to the holder's level.
''' </summary>
Friend MustInherit Class Destination
    Public Level As TraceLevel = TraceLevel.Info

    Public Overridable Sub Initialize()
    End Sub
    Public MustOverride Sub DeInitialize()
    Public MustOverride Sub EnterMethod(ByVal EMM As EnterMethodMessage)
    Public MustOverride Sub ExitMethod(ByVal EMM As ExitMethodMessage)
    Public MustOverride Sub SendError(ByVal EM As ErrorMessage)
    Public MustOverride Sub SendString(ByVal SM As StringMessage)
    Public MustOverride Sub SendValue(ByVal VM As ValueMessage)
    Public MustOverride Sub SendObject(ByVal OM As ObjectMessage)

    Friend Sub ApplySetting(ByVal item As Setting)
        Dim field As FieldInfo = Me.GetType().GetField(item.Name)
        If field IsNot Nothing Then
            field.SetValue(Me, Convert.ChangeType(item.Value, field.FieldType))
        Else
            Dim prop As PropertyInfo = Me.GetType().GetProperty(item.Name)
            If prop IsNot Nothing Then prop.SetValue(Me, Convert.ChangeType(item.Value, prop.PropertyType), Nothing)
        End If
    End Sub
End Class
End Namespace
