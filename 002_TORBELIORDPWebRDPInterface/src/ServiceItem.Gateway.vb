''' <summary>
''' The names under which the gateway (RDPWebService) reaches a ServiceItem late-bound, joined to
''' the members this version holds.
''' </summary>
Partial Friend Class ServiceItem
    ''' <summary>Set by the first-data request; polls return screen data only while it is set.</summary>
    Public Property RepeatDraw As Boolean = False
    ''' <summary>The state last reported to the client.</summary>
    Public Property BufferedConnectState As ConnectStates = ConnectStates.Disconnected
    Public Property FileStreamID As Integer = 0
    Public Property ScreenMultiLayer As Boolean = False
    Public Property TableWidth As Integer = 0
    Public Property TableHeight As Integer = 0
    Public Property TableWidthQuality As Integer = 0
    Public Property TableHeightQuality As Integer = 0

    ''' <summary>A started session wants its screen.</summary>
    Public ReadOnly Property NeedFirstData As Boolean
        Get
            Return IsConnected
        End Get
    End Property

    Public ReadOnly Property ConnectState As ConnectStates
        Get
            Return CurrentState
        End Get
    End Property

    Public Property ClientAliveTime As Date
        Get
            Return LastAlive
        End Get
        Set(ByVal value As Date)
            LastAlive = value
        End Set
    End Property

    ''' <summary>The keep-alive interval in milliseconds; 0 when the server sends none.</summary>
    Public ReadOnly Property ClientAliveInterval As Integer
        Get
            Return If(SendAlive, SendAliveInterval, 0)
        End Get
    End Property

    Public ReadOnly Property BufferedImages As SortedList(Of Long, BufferImages)
        Get
            Return GetBufferedImages()
        End Get
    End Property

    ''' <summary>Drops a region that did not fit into the reply; the next poll sends the whole screen.</summary>
    Public Sub RemoveBufferImage(ByVal OrderId As Long, ByVal Image As BufferImages)
        If Image.Image IsNot Nothing Then Image.Image.Dispose()
        ScreenNewScreenFirst = True
    End Sub

    Public Function SendMouseData(ByVal EventType As String, ByVal T As Int32, ByVal X As Int32, ByVal Y As Int32, ByVal Button As Int32, ByVal ShiftKey As Boolean, ByVal CtrlKey As Boolean, ByVal AltKey As Boolean) As Boolean
        Return MouseEvent(EventType, T, X, Y, Button, AltKey, CtrlKey, ShiftKey)
    End Function

    Public Function SendKeyBoardData(ByVal EventType As String, ByVal T As Int32, ByVal KeyCode As Int32, ByVal charcode As Int32, ByVal ShiftKey As Boolean, ByVal CtrlKey As Boolean, ByVal AltKey As Boolean) As Boolean
        Return KeyboardEvent(EventType, T, KeyCode, charcode, ShiftKey, CtrlKey, AltKey)
    End Function

    Public Function ResizeScreen(ByVal Width As Int32, ByVal Height As Int32) As Boolean
        Return ScreenResize(Width, Height)
    End Function
End Class
