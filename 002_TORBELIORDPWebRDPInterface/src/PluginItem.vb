''' <summary>
''' Holds only ids. Dispose releases nothing; it only sets the flag.
''' </summary>
Public Class PluginItem
    Implements IDisposable
    Public Property ServiceID As Guid
    Public Property AccessID As Integer
    Public Property PlugInID As Guid

#Region "IDisposable Support"
    Private disposedValue As Boolean

    ''' <summary>
    ''' Repeated calls are ignored.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Me.disposedValue Then
            Exit Sub
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
