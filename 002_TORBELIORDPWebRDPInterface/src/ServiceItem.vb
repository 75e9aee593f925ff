' Runs one browser-driven RDP session. StartSession looks up the access record and its server,
' fills the RDP client's settings (credentials, screen size, color depth, start program) and
' connects. StopSession disconnects and writes the matching end records. Between those two calls,
' KeyboardEvent and MouseEvent turn browser key codes and mouse actions into scan codes and mouse
' events on the same client. GetBufferedImages and GetScreenImage return the changed screen
' regions. The client field, IsConnected and CurrentState are the shared state, so the input and
' screen methods do nothing until StartSession has connected. ConnectStateDele keeps CurrentState
' in step with the client's connection events.
#If Not Debug Then
#Enable Warning BC42105, BC42105, BC42105, BC42106, BC42106, BC42106, BC42105, BC42105, BC42106, BC42106, BC42105, BC42105, BC42106, BC42106, BC42105, BC42105, BC42106, BC42106, BC42105, BC42105, BC42106, BC42106, BC42105, BC42106, BC42105 ' Zurücksetzen
#End If

Imports TORBELIO.Terminal
Imports TORBELIO.Terminal.TerminalData
Imports TORBELIO.RDPNET.Client.RdpClient
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports System.Web.HttpUtility

Partial Friend Class ServiceItem
    Implements IDisposable

    ''' <summary>
    ''' Time of the last mouse "down" event. A later "up" event with a minimum hold time uses it to
    ''' work out how long to wait before releasing.
    ''' </summary>
    Private _MouseDowntimer As DateTime
    Private _KeyDowntimer As DateTime
    ''' <summary>
    ''' One screen region to send to the browser. OrderId is the sort key in the buffered lists,
    ''' Image is a separate copy of the pixels, and Rect says where that copy goes on the remote
    ''' desktop.
    ''' </summary>
    Public Structure BufferImages
        Public OrderId As Long
        Public Image As Bitmap
        Public Rect As Rectangle
    End Structure
    ''' <summary>
    ''' Result of StartSession. None is also what remains when the lookups pass but Connect returns
    ''' False, so only Connected means a live session.
    ''' </summary>
    Public Enum StartSessionReturnVals
        None
        Connected
        [Error]
        AccessIDNotFound
        AccessIDNotEnabled
        ServerIDNotFound
        ServerIDNotEnabled
        ServerIDNoUserPool
    End Enum
    Public Enum ConnectStates
        Disconnected
        Connected
        FatalError
    End Enum
    ''' <summary>
    ''' Who ended the connection. ConnectStateDele sets Server only for the server-shutdown
    ''' disconnect reason and User for every other reason.
    ''' </summary>
    Public Enum ConnectStateActor
        User
        Server
    End Enum
    Public Enum ScreenModes
        None
        Canvas
        Table
    End Enum
    Private Property BrowserData As Browser_Data = New Browser_Data(BrowserTypes.Normal_Browser, True, False, False, 200, BrowserFlags.None, "9999", "9999", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
    Public Property SessionID As Guid
    ''' <summary>
    ''' Gibt an ob eine PingPong erfolgen sollte wenn in der Zeit kein Request kam
    ''' </summary>
    Public Property SendAlive As Boolean = False
    ''' <summary>
    ''' Together with SendAlive and SendAliveInterval, this tracks keep-alive timing. The interval
    ''' is in milliseconds, so 60000 is one minute.
    ''' </summary>
    Public Property LastAlive As DateTime = Date.Now
    Public Property SendAliveInterval As Int32 = 60000 ' 1 min

    Public Property ServiceID As Guid
    Public Property AccessID As Int32
    Public Property IsConnected As Boolean
    Public Property FirstWasRun As Boolean
    ''' <summary>
    ''' Requested desktop size. StartSession may replace it with the access record's fixed size mode
    ''' and an even width, and ScreenResize overwrites it after a successful resize.
    ''' </summary>
    Public Property ScreenWidth() As Int32 = 800
    Public Property ScreenHeight() As Int32 = 600
    Public Property ScreenFullSize() As Boolean = False
    Public Property ScreenMode() As ScreenModes = ScreenModes.Canvas
    ''' <summary>
    ''' Requested color depth. StartSession overwrites it with the depth it actually sends to the
    ''' client: the access record's depth when it is between 2 and 31, otherwise 16.
    ''' </summary>
    Public Property ScreenColorDeep() As Int32 = 32
    Public Property ScreenRows() As Int32 = 3
    Public Property ScreenCols() As Int32 = 8
    ''' <summary>
    ''' Pause in milliseconds between the two clicks of a "dblclick" mouse event. Zero or less sends
    ''' the two clicks back to back.
    ''' </summary>
    Public Property DoubleClickTime() As Int32 = 100
    ''' <summary>
    ''' When True, the next call to GetBufferedImages (after the screen has been read at least once)
    ''' sends the whole desktop as a single image instead of only the pending regions.
    ''' </summary>
    Public Property ScreenNewScreenFirst() As Boolean = False

    Public Property ServiceTime() As DateTime = Date.Now
    Public Property ServerName() As String = ""
    Public Property ServerDesc() As String = ""
    Public Property ClientUserAgent() As String = ""
    Public Property LoginDomain() As String = ""
    Public Property LoginUser() As String = ""
    Public Property UserLocalHostAdress() As String = ""
    Public Property LoginPass() As String = ""
    Public Property WasConnected As Boolean = False
    Public Property CurrentSessionDBID As Int32 = 0
    Public Property CurrentUserData As String = ""
    Public Property CurrentStateChanged As ConnectStates = ConnectStates.Disconnected
    Public Property CurrentState As ConnectStates = ConnectStates.Disconnected
    Public Property CurrentStateActor As ConnectStateActor = ConnectStateActor.User
    ''' <summary>
    ''' Layout id passed to the RDP client at connect time and used by Key_Mapper to turn key codes
    ''' into scan codes. A "keypress" keyboard event replaces it when the mapper knows the given
    ''' code.
    ''' </summary>
    Public Property KeyBoardLayout As Int32 = 1033
    Public Property BrowserType As BrowserTypes
    Public Property MobileKeybaord As Boolean = False
    Public Property UpdateInterval As Int32 = 200
    ''' <summary>
    ''' Regions waiting to be returned by the next GetBufferedImages call. The list is created on
    ''' first add and set back to Nothing once it has been drained.
    ''' </summary>
    Private _LokalBuffer As SortedList(Of Long, BufferImages)
    Private _RDP As RDPNET.Client.RdpClient
    ''' <summary>
    ''' Returns a separate copy of the client's full back-buffer so the caller can use or dispose it
    ''' independently. It returns Nothing while there is no client, the session is not connected, or
    ''' no buffer exists yet.
    ''' </summary>
    Public ReadOnly Property GetScreenImage As Bitmap
        Get
            If _RDP IsNot Nothing AndAlso _IsConnected Then
                Dim Image As Bitmap = _RDP.Bufferbitmap
                If Image IsNot Nothing Then
                    Return CType(_RDP.Bufferbitmap.Clone, Bitmap)
                End If
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Queues a region for the next GetBufferedImages call. SortedList.Add throws if the same ID is
    ''' already queued.
    ''' </summary>
    Public Sub AddtoLocalBuffer(ByVal ID As Long, ByVal Data As BufferImages)
        If _LokalBuffer Is Nothing Then
            _LokalBuffer = New SortedList(Of Long, BufferImages)
        End If
        _LokalBuffer.Add(ID, Data)
    End Sub
    ''' <summary>
    ''' Builds the batch of screen updates for one poll, keyed and ordered by order id. Pending
    ''' local entries come first, then every DrawBitmap event the client has queued. Each event
    ''' bitmap is cloned before the event is disposed, so the returned images outlive the events.
    ''' Without a client or connection, the batch is empty.
    ''' </summary>
    Public Function GetBufferedImages() As SortedList(Of Long, BufferImages)
        Dim ArrayData As New SortedList(Of Long, BufferImages)
        If _RDP IsNot Nothing Then
            If IsConnected Then
                ' The full-screen refresh waits until one normal read has happened
                ' (_ScreenHasReadOnce). It then replaces, rather than merges with, whatever was
                ' queued locally, and clears the flag so it fires only once.
                If ScreenNewScreenFirst Then
                    If _ScreenHasReadOnce Then
                        ScreenNewScreenFirst = False
                        _LokalBuffer = GetBufferedImagesNewScreen()
                    End If
                End If
                If _LokalBuffer IsNot Nothing Then
                    For Each id As Long In _LokalBuffer.Keys
                        ArrayData.Add(id, _LokalBuffer(id))
                    Next
                    ' The local queue is drained on every call so the same region is never sent
                    ' twice.
                    _LokalBuffer.Clear()
                    _LokalBuffer = Nothing
                End If
                Dim RebuildData = _RDP.GetBufferdBitmaps()
                ' Marks that the client queue has been read once, which lets a pending full-screen
                ' refresh run on the next call.
                _ScreenHasReadOnce = True
                For Each BuffBitmap As RDPNET.Client.RDPEventArgs In RebuildData
                    If BuffBitmap.EventType = RDPNET.Client.RDPEventArgs.RDPEventTypes.DrawBitmap Then
                        Dim BuffImges = New BufferImages
                        BuffImges.Image = CType(BuffBitmap.Bitmap.Clone, Bitmap)
                        BuffImges.OrderId = BuffBitmap.OrderId
                        BuffImges.Rect = BuffBitmap.Rectangle
                        ' SortedList.Add throws on a duplicate key. For example, a draw event with
                        ' OrderId 1 would collide with the full-screen entry, which also uses key
                        ' 1.
                        ArrayData.Add(BuffImges.OrderId, BuffImges)
                        BuffBitmap.Dispose()
                    End If
                Next
            End If
        End If
        Return ArrayData
    End Function
    ''' <summary>
    ''' Returns the whole current desktop as a single entry with key 1 and a rectangle from (0,0) to
    ''' the bitmap's width and height. For example, an 800x600 buffer gives Rect(0,0,800,600).
    ''' </summary>
    Public Function GetBufferedImagesNewScreen() As SortedList(Of Long, BufferImages)
        Dim ArrayData As New SortedList(Of Long, BufferImages)
        If _RDP IsNot Nothing Then
            If IsConnected Then
                Using Bitmap = _RDP.Bufferbitmap
                    Dim BuffImges = New BufferImages
                    BuffImges.Image = CType(Bitmap.Clone, Bitmap)
                    BuffImges.OrderId = 1

                    BuffImges.Rect = New Rectangle(0, 0, Bitmap.Width, Bitmap.Height)
                    ArrayData.Add(BuffImges.OrderId, BuffImges)
                End Using
            End If

        End If
        Return ArrayData
    End Function
    ''' <summary>
    ''' Dispatches one browser keyboard event by its type name, matched without regard to case.
    ''' Every type except a Case Else mapping hit continues to the closing block, which sends
    ''' KeyCode itself as a key down (only for "down") or a key up (for any other type). The
    ''' function returns True in every case, and a KeyCode of zero or less is ignored.
    ''' </summary>
    Public Function KeyboardEvent(ByVal EventType As String, ByVal T As Int32, ByVal KeyCode As Int32, ByVal charcode As Int32, ByVal ShiftKey As Boolean, ByVal CtrlKey As Boolean, ByVal AltKey As Boolean) As Boolean
        If KeyCode > 0 Then
            If _RDP IsNot Nothing AndAlso IsConnected Then
                ' Starts at zero. ExecKeyEvent then adds the down/up flag and, for extended keys,
                ' replaces it with the extended flag.
                Dim kflags As RDPNET.Client.RdpClient.KeyboardEventTypes = CType(0, RDPNET.Client.RdpClient.KeyboardEventTypes)
                Select Case EventType.ToLower
                    ' Fixed key combinations chosen by KeyCode 1 to 4. Each one sends raw scan
                    ' codes straight to the client, bypassing both key mappers and the down-key
                    ' list.
                    Case "combi"
                        Select Case KeyCode
                            ' Holds 29 and 56 (the codes ExecKeyEvent treats as Ctrl and Alt),
                            ' sends 83 twice with no flag, then releases 56 and 29 in reverse
                            ' order.
                            Case 1
                                _RDP.OnKeyboardEvent(CType(RDPNET.Client.RdpClient.KeyboardEventTypes.tsrdp_keydown_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(29, UShort))
                                _RDP.OnKeyboardEvent(CType(RDPNET.Client.RdpClient.KeyboardEventTypes.tsrdp_keydown_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(56, UShort))

                                _RDP.OnKeyboardEvent(CType(RDPNET.Client.RdpClient.KeyboardEventTypes.none, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(83, UShort))
                                _RDP.OnKeyboardEvent(CType(RDPNET.Client.RdpClient.KeyboardEventTypes.none, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(83, UShort))

                                _RDP.OnKeyboardEvent(CType(RDPNET.Client.RdpClient.KeyboardEventTypes.tsrdp_keyup_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(56, UShort))
                                _RDP.OnKeyboardEvent(CType(RDPNET.Client.RdpClient.KeyboardEventTypes.tsrdp_keyup_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(29, UShort))
                            Case 2
                                _RDP.OnKeyboardEvent(CType(RDPNET.Client.RdpClient.KeyboardEventTypes.tsrdp_keydown_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(56, UShort))
                                _RDP.OnKeyboardEvent(CType(RDPNET.Client.RdpClient.KeyboardEventTypes.tsrdp_keydown_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(62, UShort))

                                _RDP.OnKeyboardEvent(CType(RDPNET.Client.RdpClient.KeyboardEventTypes.tsrdp_keyup_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(62, UShort))
                                _RDP.OnKeyboardEvent(CType(RDPNET.Client.RdpClient.KeyboardEventTypes.tsrdp_keyup_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(56, UShort))
                            Case 3
                                _RDP.OnKeyboardEvent(CType(KeyboardEventTypes.tsrdp_keydown_flag + KeyboardEventTypes.tsrdp_extendedkey_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(91, UShort))
                                _RDP.OnKeyboardEvent(CType(KeyboardEventTypes.tsrdp_keyup_flag + KeyboardEventTypes.tsrdp_extendedkey_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(91, UShort))
                            Case 4
                                _RDP.OnKeyboardEvent(CType(KeyboardEventTypes.tsrdp_keydown_flag + KeyboardEventTypes.tsrdp_extendedkey_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(93, UShort))
                                _RDP.OnKeyboardEvent(CType(KeyboardEventTypes.tsrdp_keyup_flag + KeyboardEventTypes.tsrdp_extendedkey_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(93, UShort))

                        End Select
                    ' Treats KeyCode as a keyboard layout id and switches KeyBoardLayout only if
                    ' Key_Mapper knows that layout. Otherwise the layout stays unchanged.
                    Case "keypress"
                        If KeyCode > 0 Then
                            If RDPWebService.Key_Mapper.Contains(KeyCode) Then
                                KeyBoardLayout = KeyCode
                            End If
                        End If
                    Case "press"
                        ' The browser mapper may expand one press into a sequence of key downs and
                        ' ups. Entries with Key 0 or less are skipped, and the codes are sent as
                        ' already mapped (BypassBrowser True).
                        Dim PressKeys As BrowserKeyMapper.Keypressseqs() = BrowserKeyMapper.GetKeyPrivateValue(BrowserKeyMapper.EventTypes.Press, BrowserType, KeyCode)
                        If PressKeys IsNot Nothing AndAlso PressKeys.Length > 0 Then
                            For I As Int32 = 0 To PressKeys.Length - 1
                                If PressKeys(I).Key > 0 Then
                                    ExecKeyEvent(PressKeys(I).Key, True, CType(kflags, Integer), PressKeys(I).IsDown, AltKey, CInt(CtrlKey))
                                End If
                            Next
                        End If
                    Case Else
                        ' Any type other than "down" is looked up as an Up event. When the mapper
                        ' returns a non-empty sequence, it replaces the plain key event
                        ' completely, which is why this branch returns early.
                        Dim KeyList As BrowserKeyMapper.Keypressseqs() = BrowserKeyMapper.GetKeyPrivateValue(CType(IIf(EventType.ToLower = "down", BrowserKeyMapper.EventTypes.Down, BrowserKeyMapper.EventTypes.Up), BrowserKeyMapper.EventTypes), BrowserType, KeyCode)
                        If KeyList IsNot Nothing AndAlso KeyList.Length > 0 Then
                            For I As Int32 = 0 To KeyList.Length - 1
                                If KeyList(I).Key > 0 Then
                                    ExecKeyEvent(KeyList(I).Key, True, CType(kflags, Integer), KeyList(I).IsDown, AltKey, CInt(CtrlKey))
                                End If
                            Next
                            Return True
                        End If
                End Select
                If KeyCode > 0 Then
                    If EventType.ToLower = "down" Then
                        ExecKeyEvent(KeyCode, False, CType(kflags, Integer), True, AltKey, CInt(CtrlKey))
                    Else
                        ' On the MSIE browser type, releasing key 17 while AltGr (&H138) is still
                        ' listed as down first sends a key up for 18. This releases the AltGr
                        ' state before the 17 release.
                        If BrowserType = BrowserTypes.MSIE AndAlso KeyCode = 17 Then
                            If _KeyDownlist.ContainsKey(&H138) Then
                                Centraltrace("Part Down not as Up")
                                ExecKeyEvent(18, False, 0, False, False, 0)
                            End If
                        End If
                        ExecKeyEvent(KeyCode, False, CType(kflags, Integer), False, AltKey, CInt(CtrlKey))
                    End If
                End If
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Sends one key down or up to the client. Unless BypassBrowser is set, the code is first
    ''' translated by the browser mapper, and a negative result is rejected with False. The code is
    ''' then converted to a scan code for KeyBoardLayout. A scan code of zero or less is dropped but
    ''' still reports True.
    ''' </summary>
    Private Function ExecKeyEvent(ByVal KeyCode As Int32, ByVal BypassBrowser As Boolean, ByVal kflags As Int32, ByVal IsKeyDown As Boolean, ByVal isAlt As Boolean, ByVal isCtrl As Int32) As Boolean
        If Not BypassBrowser Then
            KeyCode = BrowserKeyMapper.GetKeyValue(BrowserType, KeyCode)
        End If
        If KeyCode < 0 Then
            Return False
        End If

        ' Key 19 is replaced by the fixed four-event sequence described in the comment below. Only
        ' the down event produces it, and the up event sends nothing.
        If KeyCode = 19 Then
            'Pause do ctrl+NumLock
            If IsKeyDown Then
                _RDP.OnKeyboardEvent(CType(KeyboardEventTypes.tsrdp_keydown_flag + KeyboardEventTypes.tsrdp_extendedkey_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(29, UShort))
                _RDP.OnKeyboardEvent(CType(KeyboardEventTypes.tsrdp_keydown_flag + KeyboardEventTypes.tsrdp_extendedkey_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(69, UShort))
                _RDP.OnKeyboardEvent(CType(KeyboardEventTypes.tsrdp_keyup_flag + KeyboardEventTypes.tsrdp_extendedkey_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(29, UShort))
                _RDP.OnKeyboardEvent(CType(KeyboardEventTypes.tsrdp_keyup_flag + KeyboardEventTypes.tsrdp_extendedkey_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), CType(69, UShort))

            End If
            Return True
        End If
        Dim ConvertedKeyCode As KeyMapItem.KeyMapItemData = RDPWebService.Key_Mapper.GetKeyData(KeyBoardLayout, CType(KeyCode, Keys))
        If ConvertedKeyCode.RealKeyCode <= 0 Then
            Return True
        End If
        ' AltGr is recognized only if Ctrl (&H1D) was recorded in _KeyDownlist by an earlier key
        ' down through this method. The fixed combi sequences never record Ctrl.
        If ConvertedKeyCode.RealKeyCode = 56 Then
            'convert Alt to AltGr if Ctrl is down
            If _KeyDownlist.ContainsKey(&H1D) Then
                'ctrl down
                ConvertedKeyCode.RealKeyCode = &H138 : ConvertedKeyCode.IsExtended = True
                'AltGr 
            End If
        End If
        If IsKeyDown Then
            _KeyDowntimer = DateTime.Now
            ' Remove-then-add refreshes the timestamp of a key already held, so auto-repeat keeps
            ' the key from expiring.
            If _KeyDownlist.ContainsKey(ConvertedKeyCode.RealKeyCode) Then
                _KeyDownlist.Remove(ConvertedKeyCode.RealKeyCode)
            End If
            _KeyDownlist.Add(ConvertedKeyCode.RealKeyCode, DateTime.Now)
            Centraltrace("KeyCode.down" & " " & kflags.ToString & " " & ConvertedKeyCode.RealKeyCode & " " & KeyCode)
            If ConvertedKeyCode.IsExtended Then
                ' The extended flag replaces the incoming flags instead of being added to them.
                ' The down flag is then ORed on when the event is sent.
                kflags = KeyboardEventTypes.tsrdp_extendedkey_flag
            End If
            _RDP.OnKeyboardEvent(CType(kflags Or RDPNET.Client.RdpClient.KeyboardEventTypes.tsrdp_keydown_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), Convert.ToUInt16(ConvertedKeyCode.RealKeyCode))
        Else
            Centraltrace("KeyCode.up" & " " & kflags.ToString & " " & ConvertedKeyCode.RealKeyCode & " " & KeyCode)
            ' Releasing Alt while AltGr (&H138) is recorded as down sends the AltGr release
            ' instead. This keeps the remote down and up events paired even when the browser
            ' reports a plain Alt up.
            If ConvertedKeyCode.RealKeyCode = &H38 Then
                If _KeyDownlist.ContainsKey(&H138) Then
                    ConvertedKeyCode.RealKeyCode = &H138 : ConvertedKeyCode.IsExtended = True
                    'AltGr 
                End If
            End If
            If _KeyDownlist.ContainsKey(ConvertedKeyCode.RealKeyCode) Then
                _KeyDownlist.Remove(ConvertedKeyCode.RealKeyCode)
            End If
            If ConvertedKeyCode.IsExtended Then
                kflags = KeyboardEventTypes.tsrdp_extendedkey_flag
            End If
            _RDP.OnKeyboardEvent(CType(kflags Or RDPNET.Client.RdpClient.KeyboardEventTypes.tsrdp_keyup_flag, RDPNET.Client.RdpClient.KeyboardEventTypes), Convert.ToUInt16(ConvertedKeyCode.RealKeyCode))
        End If
        Centraltrace("IsDown=" & IsKeyDown.ToString() & " :AsNumber=" & KeyCode.ToString() & " :AsHex=" & Hex(KeyCode) & " :as KEY=" & CType(KeyCode, Keys).ToString() & " :SCANCODE=" & Hex(ConvertedKeyCode.RealKeyCode) & " :code=" & ConvertedKeyCode.RealKeyCode & " :Char=" & ConvertedKeyCode.IsExtended.ToString)
        ' Forgets keys held longer than 10 seconds so a missed up event cannot block the AltGr and
        ' Ctrl checks forever. For example, a key recorded at 12:00:00 is dropped by the first key
        ' event at or after 12:00:10. Keys are collected first because removing from a Dictionary
        ' while enumerating it throws.
        If _KeyDownlist.Count > 0 Then
            Dim DelList As List(Of Int32) = Nothing
            For Each KeyinList As Int32 In _KeyDownlist.Keys
                If _KeyDownlist(KeyinList).AddSeconds(10) <= DateTime.Now Then
                    If DelList Is Nothing Then
                        DelList = New List(Of Int32)
                    End If
                    DelList.Add(KeyinList)
                End If
            Next
            If DelList IsNot Nothing Then
                For Each dd In DelList
                    _KeyDownlist.Remove(dd)
                Next
            End If
        End If
        Return True
    End Function
    Private Function GetScanCodeFlags(ByVal Down As Boolean, ByVal kCode As Int32) As RDPNET.Client.RdpClient.KeyboardEventTypes
        Dim kflags As RDPNET.Client.RdpClient.KeyboardEventTypes = CType(0, RDPNET.Client.RdpClient.KeyboardEventTypes)
        If Down Then kflags = CType(kflags And RDPNET.Client.RdpClient.KeyboardEventTypes.tsrdp_keydown_flag, RDPNET.Client.RdpClient.KeyboardEventTypes) Else kflags = CType(kflags And RDPNET.Client.RdpClient.KeyboardEventTypes.tsrdp_keyup_flag, RDPNET.Client.RdpClient.KeyboardEventTypes)
        If (kCode And 256) <> 0 Then
            kflags = CType(kflags And RDPNET.Client.RdpClient.KeyboardEventTypes.tsrdp_extendedkey_flag, RDPNET.Client.RdpClient.KeyboardEventTypes)
        End If
        Return kflags
    End Function
    ''' <summary>
    ''' Scan codes currently believed to be held down, each with the time of its last down event.
    ''' ExecKeyEvent maintains it, and KeyboardEvent reads it for the AltGr checks.
    ''' </summary>
    Private _KeyDownlist As Dictionary(Of Int32, DateTime) = New Dictionary(Of Int32, DateTime)
    ''' <summary>
    ''' Turns a browser mouse event into client mouse events at (X,Y). Button 0, 1 and 2 map to
    ''' left, middle and right with a click count of 1, and any other value sends no button with a
    ''' count of 0. Unknown event types send nothing, and the function returns True in all cases.
    ''' </summary>
    Public Function MouseEvent(ByVal EventType As String, ByVal T As Int32, ByVal X As Int32, ByVal Y As Int32, ByVal Button As Int32, ByVal AltKey As Boolean, ByVal CtrlKey As Boolean, ByVal ShiftKey As Boolean) As Boolean
        If _RDP IsNot Nothing AndAlso IsConnected Then
            Dim but As Windows.Forms.MouseButtons = Windows.Forms.MouseButtons.None
            Dim Clicks As Int32 = 0
            Select Case Button
                ' 0=Left, 1=Middle, 2=Right.

                Case 0
                    Clicks = 1
                    but = Windows.Forms.MouseButtons.Left
                Case 1
                    Clicks = 1
                    but = Windows.Forms.MouseButtons.Middle
                Case 2
                    Clicks = 1
                    but = Windows.Forms.MouseButtons.Right
                Case Else
                    but = Windows.Forms.MouseButtons.None
            End Select
            Dim mea As Windows.Forms.MouseEventArgs = Nothing
            Select Case EventType.ToLower
                Case "move"
                    mea = New Windows.Forms.MouseEventArgs(but, Clicks, X, Y, 0)
                    _RDP.OnMouseEvent(RDPNET.Client.RdpClient.MouseEventTypes.MouseMove, mea)
                Case "click"
                    mea = New Windows.Forms.MouseEventArgs(but, Clicks, X, Y, 0)
                    _RDP.OnMouseEvent(RDPNET.Client.RdpClient.MouseEventTypes.MouseDown, mea)
                    _RDP.OnMouseEvent(RDPNET.Client.RdpClient.MouseEventTypes.MouseUp, mea)
                ' Two full down/up pairs, separated by DoubleClickTime milliseconds of blocking
                ' sleep on the calling thread.
                Case "dblclick"
                    mea = New Windows.Forms.MouseEventArgs(but, Clicks, X, Y, 0)
                    _RDP.OnMouseEvent(RDPNET.Client.RdpClient.MouseEventTypes.MouseDown, mea)
                    _RDP.OnMouseEvent(RDPNET.Client.RdpClient.MouseEventTypes.MouseUp, mea)
                    If DoubleClickTime > 0 Then
                        System.Threading.Thread.Sleep(DoubleClickTime)
                    End If
                    _RDP.OnMouseEvent(RDPNET.Client.RdpClient.MouseEventTypes.MouseDown, mea)
                    _RDP.OnMouseEvent(RDPNET.Client.RdpClient.MouseEventTypes.MouseUp, mea)
                Case "down"
                    mea = New Windows.Forms.MouseEventArgs(but, Clicks, X, Y, 0)
                    _RDP.OnMouseEvent(RDPNET.Client.RdpClient.MouseEventTypes.MouseDown, mea)
                    _MouseDowntimer = Date.Now
                Case "up"
                    mea = New Windows.Forms.MouseEventArgs(but, Clicks, X, Y, 0)
                    ' T is a minimum hold time in milliseconds. If the button went down less than
                    ' T ms ago, the thread waits out the rest, unless that wait would be 10
                    ' seconds or more. For example, T=300 and 120 ms elapsed gives a 180 ms wait,
                    ' while T=15000 and 100 ms elapsed gives no wait.
                    If T > 0 Then
                        ' Math.Min caps the elapsed milliseconds at Int32.MaxValue so CInt cannot
                        ' overflow when there was no earlier down event (a default timer value).
                        Dim Diff As Int32 = CInt(Math.Min(Date.Now.Subtract(_MouseDowntimer).TotalMilliseconds, Int32.MaxValue))
                        If Diff < T Then
                            If T - Diff < 10000 Then
                                System.Threading.Thread.Sleep(T - Diff)
                            End If
                        End If
                    End If
                    _RDP.OnMouseEvent(RDPNET.Client.RdpClient.MouseEventTypes.MouseUp, mea)
            End Select
        End If
        Return True
    End Function
    Public Function GetAccessData() As TerminalAllowServerUser

        If AccessID > 0 Then
        End If
        Return Nothing

    End Function
    Private _AccessData As TerminalAllowServerUser = Nothing
    Private _AccessServer As TerminalServer = Nothing
    Private _ScreenHasReadOnce As Boolean = False
    ''' <summary>
    ''' Connects the session described by AccessID and ServiceID. Both must be set, otherwise it
    ''' returns AccessIDNotFound. The order matters: the access record, then the server
    ''' (SetBaseData), then credentials, then screen settings, then Connect, then the audit and
    ''' session records. Any exception before or during Connect returns Error. An exception in the
    ''' post-connect bookkeeping is only logged, and the session still counts as connected.
    ''' </summary>
    Public Function StartSession(UserData As String) As StartSessionReturnVals
        Dim erg As StartSessionReturnVals = StartSessionReturnVals.None
        Try
            If Me.AccessID > 0 AndAlso Not ServiceID.Equals(Guid.Empty) Then
                _AccessData = TerminalAllowServerUser.Create(Me.AccessID)
                If _AccessData IsNot Nothing Then
                    If _AccessData.Enabled Then
                        ' The user record loaded here is used later for pool lookups, argument
                        ' token replacement and external validators.
                        Dim AUser As TerminalUser = TerminalUser.Create(_AccessData.UserID)
                        erg = SetBaseData()
                        If erg = StartSessionReturnVals.None Then
                            _RDP = New RDPNET.Client.RdpClient
                            _RDP.Settings.AutoReconnect = True
                            ' Queue mode lets GetBufferedImages collect the drawing events the
                            ' client has queued.
                            _RDP.QueueMode = True
                            _RDP.Settings.KeyboardLayout = KeyBoardLayout
                            ' A configured web address takes priority over the plain IP address.
                            If String.IsNullOrEmpty(_AccessServer.IPWebAddress) Then
                                _RDP.Settings.ServerAdress = _AccessServer.IPAddress
                            Else
                                _RDP.Settings.ServerAdress = _AccessServer.IPWebAddress
                            End If
                            _RDP.Settings.ServerPort = _AccessServer.Port
                            Centraltrace("Server : " & _RDP.Settings.ServerAdress & " : " & _AccessServer.Port.ToString)
                            ' UseUserPool 1 takes credentials from a shared pool entry, 2 uses the
                            ' LoginUser, LoginDomain and LoginPass properties, and any other value
                            ' uses the credentials stored on the access record.
                            Select Case _AccessData.UseUserPool
                                Case 1
                                    Dim UpList As TerminalUserPoolCollection = Nothing
                                    ' With ClearPoolLogin, the pool entry is bound to this
                                    ' session. An entry already used by this server, user and
                                    ' session is reused first. Otherwise the first free, lockable
                                    ' entry is assigned to the user and session. If SessionID is
                                    ' empty, no entry is found and the call ends with
                                    ' ServerIDNoUserPool.
                                    If CBool(_AccessServer.Flags And TerminalServer.TerminalServerFlags.ClearPoolLogin) Then
                                        If Not SessionID.Equals(Guid.Empty) Then
                                            UpList = TerminalUserPool.GetUsedListByServerUserIDSessionID(_AccessServer.ID, AUser.ID, SessionID)
                                            If UpList Is Nothing OrElse UpList.Count = 0 Then
                                                UpList = TerminalUserPool.GetUnUsedListByServerLocked(_AccessServer.ID, _AccessServer.PoolLogOffTimeOutMin)
                                                If UpList IsNot Nothing Then
                                                    If UpList.Count > 0 Then
                                                        UpList(0).UsedByUser = AUser.ID
                                                        UpList(0).LastUse = Date.Now
                                                        UpList(0).SessionID = SessionID
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        UpList = TerminalUserPool.GetUnUsedListByServer(_AccessServer.ID)
                                    End If

                                    If UpList Is Nothing OrElse UpList.Count = 0 Then
                                        Return StartSessionReturnVals.ServerIDNoUserPool
                                    Else
                                        ' Only the first entry is used. Its counter, together with
                                        ' any user and session assignment made above, is saved
                                        ' before its stored credentials are decrypted into the
                                        ' settings.
                                        UpList(0).IncrementCounter()
                                        Trace.WriteLine("Connected UserPoolID " & UpList(0).ID)
                                        UpList(0).Save()
                                        _RDP.Settings.Username = Global.App.Scripts.StringCipher.Decrypt(UpList(0).User)
                                        _RDP.Settings.Domain = Global.App.Scripts.StringCipher.Decrypt(UpList(0).Domain)
                                        _RDP.Settings.Password = Global.App.Scripts.StringCipher.Decrypt(UpList(0).Password)
                                    End If
                                Case 2
                                    _RDP.Settings.Username = LoginUser
                                    _RDP.Settings.Domain = LoginDomain
                                    _RDP.Settings.Password = LoginPass
                                Case Else
                                    _RDP.Settings.Username = _AccessData.LogonUser
                                    _RDP.Settings.Domain = _AccessData.LogonDomain
                                    _RDP.Settings.Password = _AccessData.LogonPassword
                            End Select

                            _RDP.Settings.DesktopWidth = ScreenWidth
                            _RDP.Settings.DesktopHeight = ScreenHeight
                            _RDP.Settings.DesktopDeep = ScreenColorDeep
                            ' The start program and its arguments pass through token replacement
                            ' for the user, and the arguments also get the SaaS id replaced by the
                            ' access record id. The shell becomes "exe args" joined by one space,
                            ' or just the exe when there are no arguments.
                            If Not String.IsNullOrEmpty(_AccessData.StartProgram) Then
                                Dim sExe As String = CStr(UserDataArgsTokenizer.SetArgsData(_AccessData.StartProgram, AUser))
                                If Not String.IsNullOrEmpty(_AccessData.StartProgramArgs) Then
                                    Dim sArgs As String = _AccessData.StartProgramArgs
                                    sArgs = CStr(UserDataArgsTokenizer.SetArgsData(sArgs, AUser))
                                    sArgs = sArgs.Replace(UserDataArgsTokenizerSAAS.cSaaSIDInCall, _AccessData.ID.ToString)
                                    _RDP.Settings.Shell = sExe & Chr(32) & sArgs
                                Else
                                    _RDP.Settings.Shell = sExe
                                End If
                                If Not String.IsNullOrEmpty(_AccessData.WorkingDir) Then
                                    _RDP.Settings.WorkingDir = CStr(UserDataArgsTokenizer.SetArgsData(_AccessData.WorkingDir, AUser))
                                End If
                            End If

                            If CBool(_AccessData.AllowDriveMap) Then
                            End If
                            If CBool(_AccessData.AllowDevicesMap) Then
                            End If
                            If CBool(_AccessData.AllowPrinterMap) Then
                            End If
                            If CBool(_AccessData.AllowSmartCardsMap) Then
                            End If
                            If CBool(_AccessData.AllowPortsMap) Then
                            End If
                            If CBool(_AccessData.AllowPOSDevicesMap) Then
                            End If
                            If CBool(_AccessData.AllowClipBoardMap) Then
                            End If
                            If CBool(_AccessData.AllowClipBoardMap) Then
                            End If
                            If CBool(_AccessData.AudioMap) Then
                            End If
                            ' Size modes 1, 2, 4 and 8 force 640x480, 800x600, 1024x768 and
                            ' 1280x1024. Any other positive mode keeps ScreenWidth and
                            ' ScreenHeight but still counts as not full size, and mode 0 or less
                            ' starts as full size.
                            If _AccessData.DesktopSizeMode > 0 Then
                                Select Case _AccessData.DesktopSizeMode
                                    Case 1
                                        _RDP.Settings.DesktopWidth = 640
                                        _RDP.Settings.DesktopHeight = 480
                                    Case 2
                                        _RDP.Settings.DesktopWidth = 800
                                        _RDP.Settings.DesktopHeight = 600
                                    Case 4
                                        _RDP.Settings.DesktopWidth = 1024
                                        _RDP.Settings.DesktopHeight = 768
                                    Case 8
                                        _RDP.Settings.DesktopWidth = 1280
                                        _RDP.Settings.DesktopHeight = 1024
                                End Select
                                ScreenFullSize = False
                            Else
                                ScreenFullSize = True
                            End If
                            ' Depths from 2 to 31 are used as given, and everything else,
                            ' including 32, becomes 16. ScreenColorDeep then follows the chosen
                            ' value.
                            If _AccessData.CollorDepth > 1 AndAlso _AccessData.CollorDepth < 32 Then
                                _RDP.Settings.DesktopDeep = _AccessData.CollorDepth
                            Else
                                _RDP.Settings.DesktopDeep = 16
                            End If
                            ScreenColorDeep = _RDP.Settings.DesktopDeep
                            _RDP.Settings.consoleSession = _AccessData.ToConsole
                            _RDP.Settings.PerformanceFlags = _AccessData.PerformanceFlags
                            ' The desktop width is kept even by rounding odd widths down.
                            ' ScreenResize applies the same rule.
                            If _RDP.Settings.DesktopWidth Mod 2 <> 0 Then
                                _RDP.Settings.DesktopWidth -= 1
                            End If
                            ' Full size holds only if the client size still equals the requested
                            ' one. For example, a requested width of 1025 becomes 1024, so
                            ' ScreenFullSize turns False, and ScreenWidth is then set to 1024.
                            If ScreenFullSize Then
                                If ScreenWidth <> _RDP.Settings.DesktopWidth OrElse ScreenHeight <> _RDP.Settings.DesktopHeight Then
                                    ScreenFullSize = False
                                End If
                            End If
                            ScreenWidth = _RDP.Settings.DesktopWidth
                            ScreenHeight = _RDP.Settings.DesktopHeight
                            ' The handler is attached before Connect so no state change from the
                            ' connect itself is missed. StopSession detaches it.
                            AddHandler _RDP.ConnectState, AddressOf ConnectStateDele
                            Centraltrace("Start Connect")
                            If _RDP.Connect Then
                                Try
                                    ' Kept so StopSession can pass the same user data to the
                                    ' external validators when the session ends.
                                    CurrentUserData = UserData
                                    Dim LogX As New TerminalLog()
                                    With LogX
                                        .EventID = TerminalData.TerminalLog.EventIDs.SessionStart
                                        .EventType = TerminalData.TerminalLog.EventTypes.Audit
                                        .SaaSServer = Environment.MachineName
                                        .UserID = _AccessData.UserID
                                        .SoftwareID = AccessID
                                        .ServerID = _AccessData.ServerID
                                        .Message = ""
                                    End With
                                    LogX.Save()
                                    LogX = Nothing
                                    ' A session record is written only when both the client
                                    ' address and the access record's last logon user are known.
                                    ' Its id is kept for StopSession to mark the logoff.
                                    If Not String.IsNullOrEmpty(UserLocalHostAdress) AndAlso Not String.IsNullOrEmpty(_AccessData.LastLogonUser) Then
                                        Dim Sesi As New TerminalSession()
                                        With Sesi
                                            .SessionAccess = AccessID
                                            .CurrentState = TerminalSession.SessionStates.Logon
                                            .SessionClientIP = UserLocalHostAdress
                                            .SessionLogonUser = _AccessData.LastLogonUser
                                            .SessionServer = _AccessData.ServerID
                                            .SessionUser = _AccessData.UserID
                                            .Save()
                                            CurrentSessionDBID = .ID
                                        End With
                                    End If
                                    ' External validators hear about the session start only when
                                    ' the user is a pool user or some validator is marked as
                                    ' mandatory, and only if at least one validator could be
                                    ' loaded.
                                    If (AUser.UsePoolUser OrElse MustExternalValidate) AndAlso IsExternalValidate() Then
                                        For Each dll As Terminal.IdentyInterface.ITerminalIdenty In _Authworker
                                            Dim MyProp As New UserAuth.UserPropertyMapper(AUser)
                                            dll.UserSessionStarts(MyProp, AUser.ID, AccessID, UserData)
                                            MyProp = Nothing
                                        Next
                                    End If
                                Catch ex As Exception
                                    CentralError(ex)
                                End Try
                                Me.IsConnected = True
                                erg = StartSessionReturnVals.Connected
                            End If
                        Else
                            ' Returns the server lookup result (ServerIDNotFound or
                            ' ServerIDNotEnabled) without creating a client.
                            Return erg
                        End If
                    Else
                        erg = StartSessionReturnVals.AccessIDNotEnabled
                    End If
                Else
                    erg = StartSessionReturnVals.AccessIDNotFound
                End If
            Else
                erg = StartSessionReturnVals.AccessIDNotFound
            End If
        Catch ex As Exception
            erg = StartSessionReturnVals.Error
            CentralError(ex)
        End Try
        Centraltrace("Connect wurde beentet Status :" & erg.ToString)
        Return erg
    End Function
    ''' <summary>
    ''' Loads the external validator workers once and caches them in _Authworker. Each configured
    ''' assembly is read from its file as bytes, and every type implementing the identity interface
    ''' (matched by name, ignoring case) is created and initialized with its own data handler. The
    ''' first call returns True only if at least one worker was created. Later calls return True as
    ''' soon as the list exists, even if it is empty. Load errors are traced and end the loading
    ''' early.
    ''' </summary>
    Public Function IsExternalValidate() As Boolean
        Dim Erg As Boolean = False
        Dim worker As Terminal.IdentyInterface.ITerminalIdenty = Nothing
        Try
            If _Authworker Is Nothing Then
                _Authworker = New List(Of UserAuth.AuthClass)
                For Each Item In WebGlobalASA.SettingsTerm.ExternalValidateItems
                    Dim Asm As Reflection.Assembly = Reflection.Assembly.Load(IO.File.ReadAllBytes(Item.ExternalValidationDll))
                    If Asm IsNot Nothing Then
                        Dim Types() As System.Type = Asm.GetTypes
                        For I As Int32 = 0 To Types.Length - 1
                            Dim CurrentItem As Type = Types(I)
                            Dim impl As Type = CurrentItem.GetInterface("TORBELIO.Terminal.IdentyInterface.ITerminalIdenty", True)
                            If impl IsNot Nothing Then
                                worker = CType(Asm.CreateInstance(CurrentItem.FullName), Terminal.IdentyInterface.ITerminalIdenty)
                                If worker IsNot Nothing Then
                                    Erg = True
                                    Dim Auth As New UserAuth.AuthClass
                                    Auth.Index = Item.Index
                                    Auth.Worker = worker
                                    Auth.Must = Item.MustExternalValidate
                                    Auth.Name = Item.ExternalValidationName
                                    Auth.DB = New UserAuth.DataHandlerMapper
                                    Auth.Worker.Init(Auth, Auth.DB)
                                    _Authworker.Add(Auth)
                                End If
                            End If
                        Next
                    End If
                Next
            Else
                Erg = True
            End If
        Catch ex As Exception
            Trace.WriteLine("RDPWebService.ServiceItem.IsExternalValidate() Error ->" & ex.ToString)
        End Try

        Return Erg
    End Function
    Private _Authworker As List(Of UserAuth.AuthClass)
    ''' <summary>
    ''' Ends the session. It optionally logs off, disconnects, detaches the state handler and clears
    ''' the client. Then it reloads the access record and writes the end-of-session audit, frees
    ''' pool entries bound to this session, marks the session record as logged off and notifies
    ''' external validators. Errors in that bookkeeping are only logged. Returns True if there was a
    ''' client to stop and False otherwise.
    ''' </summary>
    Public Function StopSession() As Boolean
        If _RDP IsNot Nothing Then
            If SessionServer.TermSettings.LogOffBySessionClose Then
                _RDP.LogOff()
            End If
            _RDP.Disconnect()
            RemoveHandler _RDP.ConnectState, AddressOf ConnectStateDele
            _RDP = Nothing
            Me.IsConnected = False
            If AccessID > 0 AndAlso Not ServiceID.Equals(Guid.Empty) Then
                _AccessData = TerminalAllowServerUser.Create(AccessID)
                If _AccessData IsNot Nothing Then
                    If _AccessData.Enabled Then
                        Try
                            Dim AUser As TerminalUser = TerminalUser.Create(_AccessData.UserID)
                            Dim tll As New TerminalLog
                            With tll
                                .EventID = TerminalData.TerminalLog.EventIDs.SessionEnd
                                .EventType = TerminalData.TerminalLog.EventTypes.Audit
                                .SaaSServer = Environment.MachineName
                                .UserID = _AccessData.UserID
                                .SoftwareID = AccessID
                                .ServerID = _AccessData.ServerID
                                .Message = ""
                            End With
                            tll.Save()
                            ' Only ClearPoolLogin servers bind pool entries to a session.
                            ' Resetting UsedByUser to 0 makes those entries available to later
                            ' sessions.
                            Select Case CBool(_AccessServer.Flags And TerminalServer.TerminalServerFlags.ClearPoolLogin)
                                Case True
                                    Dim UpList As TerminalUserPoolCollection = TerminalUserPool.GetUsedListByServerUserIDSessionID(_AccessServer.ID, AUser.ID, SessionID)
                                    If UpList IsNot Nothing Then
                                        For Each uitem As TerminalUserPool In UpList
                                            Trace.WriteLine("DisConnect UserPoolID " & uitem.ID)
                                            uitem.UsedByUser = 0
                                            uitem.Save()
                                        Next
                                    End If
                            End Select
                            ' Uses the same condition as the session record written at start.
                            ' CurrentSessionDBID is reset so a later stop cannot update the same
                            ' record again.
                            If Not String.IsNullOrEmpty(UserLocalHostAdress) AndAlso Not String.IsNullOrEmpty(_AccessData.LastLogonUser) Then
                                If CurrentSessionDBID > 0 Then
                                    Dim Sesi As TerminalSession = TerminalSession.Create(CurrentSessionDBID)
                                    If Sesi IsNot Nothing Then
                                        With Sesi
                                            .CurrentState = TerminalSession.SessionStates.Logoff
                                            .Save()
                                        End With
                                    End If
                                End If
                                CurrentSessionDBID = 0
                                If (AUser.UsePoolUser OrElse MustExternalValidate) AndAlso IsExternalValidate() Then
                                    For Each dll As Terminal.IdentyInterface.ITerminalIdenty In _Authworker
                                        Dim MyProp As New UserAuth.UserPropertyMapper(AUser)
                                        dll.UserSessionEnds(MyProp, AUser.ID, AccessID, CurrentUserData)
                                        MyProp = Nothing
                                    Next
                                End If
                            End If
                        Catch ex As Exception
                            CentralError(ex)
                        End Try

                    End If
                End If
            End If
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Resizes the remote desktop, but only while connected and only for positive sizes. The width
    ''' is made even first and then raised to at least 100, and the height is raised to at least 50.
    ''' For example, 1023x40 becomes 1022x50, and 99x600 becomes 98 and then 100x600. The stored
    ''' screen size follows the applied size.
    ''' </summary>
    Public Function ScreenResize(Width As Int32, Height As Int32) As Boolean
        If Width > 0 AndAlso Height > 0 AndAlso CurrentState = ConnectStates.Connected AndAlso _RDP IsNot Nothing Then
            If Width Mod 2 <> 0 Then
                Width -= 1
            End If
            If Width < 100 Then Width = 100
            If Height < 50 Then Height = 50
            _RDP.DesktopResize(Width, Height, ScreenColorDeep)
            ScreenHeight = Height
            ScreenWidth = Width
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' True when at least one configured external validator is marked as mandatory. An empty
    ''' configuration gives False.
    ''' </summary>
    Public ReadOnly Property MustExternalValidate() As Boolean
        Get
            If Not WebGlobalASA.SettingsTerm.ExternalValidateItems.Count = 0 Then
                For Each Item In WebGlobalASA.SettingsTerm.ExternalValidateItems
                    If Item.MustExternalValidate Then
                        Return True
                    End If
                Next
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Runs on the client's connection events. Connected and logged-in-desktop both count as
    ''' Connected and set WasConnected, Disconnected resets the state, and other states leave
    ''' CurrentState unchanged. The actor is updated on every event.
    ''' </summary>
    Private Sub ConnectStateDele(ByVal sender As Object, ByVal e As RDPNET.Client.ConnectStateEventArgs)
        If e.CurrentState = RDPNET.VeldatecConnectstates.tsrdp_Connected OrElse e.CurrentState = RDPNET.VeldatecConnectstates.tsrdp_LogedinDesktop Then
            CurrentState = ConnectStates.Connected
            WasConnected = True
        ElseIf e.CurrentState = RDPNET.VeldatecConnectstates.tsrdp_Disconnected Then
            CurrentState = ConnectStates.Disconnected
        End If
        If e.CurrentReason = RDPNET.VeldatecConnectreasons.tsrdp_Disconnected_user_Shutdown Then
            CurrentStateActor = ConnectStateActor.Server
        Else
            CurrentStateActor = ConnectStateActor.User
        End If

    End Sub
    ''' <summary>
    ''' Loads the target server of the access record into _AccessServer. StartSession and
    ''' StopSession both read it afterwards. Returns None when the server exists and is enabled,
    ''' ServerIDNotEnabled when it is disabled, and ServerIDNotFound when the id is negative or
    ''' unknown.
    ''' </summary>
    Private Function SetBaseData() As StartSessionReturnVals
        If _AccessData.ServerID >= 0 Then
            _AccessServer = TerminalServer.GetByID(_AccessData.ServerID)
            If _AccessServer IsNot Nothing Then
                If _AccessServer.Enabled Then
                Else
                    Return StartSessionReturnVals.ServerIDNotEnabled
                End If
            Else
                Return StartSessionReturnVals.ServerIDNotFound
            End If
        Else
            Return StartSessionReturnVals.ServerIDNotFound
        End If
        Return StartSessionReturnVals.None
    End Function
    Private disposedValue As Boolean
    ''' <summary>
    ''' Standard dispose pattern. The managed cleanup stops the session and drops the cached
    ''' records, and disposedValue makes any repeated call do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                StopSession()
                If _AccessData IsNot Nothing Then
                    _AccessData = Nothing
                End If
                If _AccessServer IsNot Nothing Then
                    _AccessServer = Nothing
                End If
            End If
            disposedValue = True
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
