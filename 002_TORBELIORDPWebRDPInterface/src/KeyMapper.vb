' Builds one key table per language identifier (Lcid) from an INI settings file. Each table maps
' Windows Forms Keys values to a numeric RealKeyCode plus an IsExtended flag, and lookups are
' answered from these tables. Once the settings file exists, the constructor loads Lcid 1033
' first, then every Lcid listed in the file's numbered Language sections. LoadItem fills each
' table from LoadDefaults and then lets an optional KeyMap<Lcid>.ini in the same folder override
' single keys. GetKeyData chooses a table by Lcid and falls back to 1033, while Contains and
' KeyLcids report which tables exist; all of this state is filled only during construction.
Imports System.IO
Imports System.Windows.Forms
Imports TORBELIO.INI
Imports System.Globalization
Public Class KeyMapper
    ''' <summary>
    ''' Parsed settings file. It stays Nothing when the path given to the constructor does not
    ''' exist, and it is only read inside the constructor.
    ''' </summary>
    Dim _ini As INI.IniData = Nothing
    ''' <summary>
    ''' One entry per loaded Lcid. Because 1033 is always the first key added, a non-empty map
    ''' always holds 1033, which GetKeyData relies on for its fallback. With OnlyNames the values
    ''' are Nothing and only the keys matter.
    ''' </summary>
    Private _KeyMapList As Dictionary(Of Integer, KeyMapItem)
    ''' <summary>
    ''' Folder of the settings file, where LoadItem looks for the per-language KeyMap files. It
    ''' stays empty when the settings file is missing.
    ''' </summary>
    Private _KeyDir As String = ""
    ''' <summary>
    ''' DataPath names the settings INI. OnlyNames loads just the list of Lcids without building any
    ''' key tables. Failures go to CentralError and do not propagate, so the instance keeps whatever
    ''' tables were added before the failure.
    ''' </summary>
    Sub New(DataPath As String, OnlyNames As Boolean)
        _KeyMapList = New Dictionary(Of Integer, KeyMapItem)
        Try
            ' With no settings file the object is left with an empty map, so KeyLcids returns an
            ' empty array and GetKeyData returns an unfilled KeyMapItemData.
            If Not File.Exists(DataPath) Then Exit Sub
            _ini = INI.IniData.Load(DataPath)
            _KeyDir = Path.GetDirectoryName(DataPath)
            ' 1033 is loaded before the language list so it exists as the fallback table. If
            ' loading it throws, the catch below ends the constructor with nothing added.
            LoadItem(1033, OnlyNames)
            Dim endLcid As Integer = 0
            ' A missing or non-numeric LanguageCount falls back to 0, so only the 1033 table is
            ' built. For example, "3" makes the loop read the sections Language1, Language2 and
            ' Language3.
            If Not Integer.TryParse(_ini.Global("LanguageCount"), endLcid) Then
                endLcid = 0
            End If
            ' The loop runs from 1, so a count of 0 or below skips it entirely.
            For index As Integer = 1 To endLcid
                Dim Lcid As Integer = 0
                ' Reads Lcid from the section with 0 as the fallback value. An entry that cannot
                ' be parsed as an integer skips that section instead of stopping the loop.
                If Not Integer.TryParse(_ini("Language" & index)("Lcid", 0), Lcid) Then Continue For
                ' The ContainsKey check keeps a repeated Lcid, or a listed 1033, from reaching
                ' Dictionary.Add, which would throw on a duplicate key and abort the rest of the
                ' list.
                If Not _KeyMapList.ContainsKey(Lcid) Then LoadItem(Lcid, OnlyNames)
            Next
        Catch ex As Exception
            CentralError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the default table for Lcid and overlays entries from KeyMap&lt;Lcid&gt;.ini, then
    ''' registers the table. Errors while reading the overlay are reported and leave the defaults in
    ''' place, so an Lcid is still registered when its file is damaged.
    ''' </summary>
    Private Sub LoadItem(Lcid As Integer, OnlyNames As Boolean)
        If OnlyNames Then
            ' Only the Lcid is recorded, so Contains and KeyLcids work while no key data exists.
            _KeyMapList.Add(Lcid, Nothing)
            Exit Sub
        End If
        ' LoadDefaults runs outside the Try, so an exception there reaches the constructor's
        ' handler and this Lcid is not added.
        Dim Item As KeyMapItem = LoadDefaults(Lcid, OnlyNames)
        Try
            If Not OnlyNames Then
                ' For example, Lcid 1031 looks for KeyMap1031.ini next to the settings file. When
                ' there is no such file, the defaults are used unchanged.
                Dim CurrentMapFile As String = Path.Combine(_KeyDir, "KeyMap" & Lcid & ".ini")
                If File.Exists(CurrentMapFile) Then
                    Try
                        Dim MapIni As IniData = IniData.Load(CurrentMapFile)
                        For Each Sec In MapIni.Sections
                            If String.IsNullOrEmpty(Sec.SectionName) Then Continue For
                            ' Each section name must exactly match a Keys member name, such as
                            ' "A", "F5" or "OemMinus"; Enum.IsDefined with a string is
                            ' case-sensitive. Sections with any other name are ignored.
                            If Not System.Enum.IsDefined(GetType(Keys), Sec.SectionName) Then Continue For
                            ' The name has already been checked above, so Parse cannot fail here.
                            Dim Key As Keys = CType(CInt(System.Enum.Parse(GetType(Keys), Sec.SectionName)), Keys)
                            ' Keys.None, whose value is 0, is skipped so it never gets a mapping.
                            Select Case CInt(Key)
                                Case 0
                                    Continue For
                            End Select
                            Try
                                ' An optional "&h" or "&H" prefix is removed, and the rest is read
                                ' as hexadecimal. For example, "&H1E" becomes "1E", which parses
                                ' to 30. A missing RealKeyCode gives "0".
                                Dim RealKeyCode As String = MapIni(Sec.SectionName)("RealKeyCode", "0").Replace("&h", "").Replace("&H", "")
                                Dim IsExtended As String = MapIni(Sec.SectionName)("IsExtended", "False")
                                Dim KeyCode As Integer = 0
                                Dim IsExt As Boolean = False
                                ' The entry changes only when both values parse. A bad code or an
                                ' IsExtended value other than True or False, in any letter case,
                                ' leaves the default for that key.
                                If Integer.TryParse(RealKeyCode, Globalization.NumberStyles.HexNumber, CultureInfo.InvariantCulture, KeyCode) AndAlso Boolean.TryParse(IsExtended, IsExt) Then
                                    ' This writes through the indexer instead of calling Add,
                                    ' which LoadDefaults uses. A key the defaults already hold
                                    ' therefore takes the file's value.
                                    Item.KeyCodeList(Key) = New KeyMapItem.KeyMapItemData With {.RealKeyCode = KeyCode, .IsExtended = IsExt}
                                End If
                            Catch ex As Exception
                                ' The handler sits inside the loop, so an error in one section is
                                ' reported and the remaining sections are still read.
                                CentralError(ex)
                            End Try
                        Next
                    Catch ex As Exception
                        CentralError(ex)
                    End Try
                End If
            End If
        Catch ex As Exception
            CentralError(ex)
        End Try
        ' Add sits after the Try blocks, so the table is registered even when reading the overlay
        ' failed. The constructor's ContainsKey check keeps the same Lcid from being added twice.
        _KeyMapList.Add(Lcid, Item)
    End Sub
    ''' <summary>
    ''' Returns a new table pre-filled with a fixed code for every key listed below; the same values
    ''' are used for every Lcid. Each Keys value may appear only once because Add throws on
    ''' duplicates. Aliases such as Keys.Enter, which has the same value as Keys.Return, or
    ''' Keys.PageUp, which equals Keys.Prior, must not be added next to the member already used.
    ''' </summary>
    Private Function LoadDefaults(Lcid As Integer, OnlyNames As Boolean) As KeyMapItem
        ' With OnlyNames the table is returned empty.
        If OnlyNames Then Return New KeyMapItem(Lcid)
        Dim Item As New KeyMapItem(Lcid)
        With Item.KeyCodeList
            .Add(Keys.A, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 30, .IsExtended = False})
            .Add(Keys.B, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 48, .IsExtended = False})
            .Add(Keys.C, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 46, .IsExtended = False})
            .Add(Keys.D, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 32, .IsExtended = False})
            .Add(Keys.E, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 18, .IsExtended = False})
            .Add(Keys.F, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 33, .IsExtended = False})
            .Add(Keys.G, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 34, .IsExtended = False})
            .Add(Keys.H, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 35, .IsExtended = False})
            .Add(Keys.I, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 23, .IsExtended = False})
            .Add(Keys.J, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 36, .IsExtended = False})
            .Add(Keys.K, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 37, .IsExtended = False})
            .Add(Keys.L, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 38, .IsExtended = False})
            .Add(Keys.M, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 50, .IsExtended = False})
            .Add(Keys.N, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 49, .IsExtended = False})
            .Add(Keys.O, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 24, .IsExtended = False})
            .Add(Keys.P, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 25, .IsExtended = False})
            .Add(Keys.Q, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 16, .IsExtended = False})
            .Add(Keys.R, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 19, .IsExtended = False})
            .Add(Keys.S, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 31, .IsExtended = False})
            .Add(Keys.T, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 20, .IsExtended = False})
            .Add(Keys.U, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 22, .IsExtended = False})
            .Add(Keys.V, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 47, .IsExtended = False})
            .Add(Keys.W, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 17, .IsExtended = False})
            .Add(Keys.X, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 45, .IsExtended = False})
            .Add(Keys.Y, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 21, .IsExtended = False})
            .Add(Keys.Z, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 44, .IsExtended = False})
            .Add(Keys.D0, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 11, .IsExtended = False})
            .Add(Keys.D1, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 2, .IsExtended = False})
            .Add(Keys.D2, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 3, .IsExtended = False})
            .Add(Keys.D3, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 4, .IsExtended = False})
            .Add(Keys.D4, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 5, .IsExtended = False})
            .Add(Keys.D5, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 6, .IsExtended = False})
            .Add(Keys.D6, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 7, .IsExtended = False})
            .Add(Keys.D7, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 8, .IsExtended = False})
            .Add(Keys.D8, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 9, .IsExtended = False})
            .Add(Keys.D9, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 10, .IsExtended = False})
            .Add(Keys.F1, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 59, .IsExtended = False})
            .Add(Keys.F2, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 60, .IsExtended = False})
            .Add(Keys.F3, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 61, .IsExtended = False})
            .Add(Keys.F4, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 62, .IsExtended = False})
            .Add(Keys.F5, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 63, .IsExtended = False})
            .Add(Keys.F6, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 64, .IsExtended = False})
            .Add(Keys.F7, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 65, .IsExtended = False})
            .Add(Keys.F8, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 66, .IsExtended = False})
            .Add(Keys.F9, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 67, .IsExtended = False})
            .Add(Keys.F10, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 68, .IsExtended = False})
            .Add(Keys.F11, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 87, .IsExtended = False})
            .Add(Keys.F12, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 88, .IsExtended = False})
            .Add(Keys.F13, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 100, .IsExtended = False})
            .Add(Keys.F14, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 101, .IsExtended = False})
            .Add(Keys.F15, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 102, .IsExtended = False})
            .Add(Keys.F16, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 103, .IsExtended = False})
            .Add(Keys.F17, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 104, .IsExtended = False})
            .Add(Keys.F18, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 105, .IsExtended = False})
            .Add(Keys.F19, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 106, .IsExtended = False})
            .Add(Keys.F20, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 107, .IsExtended = False})
            .Add(Keys.F21, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 108, .IsExtended = False})
            .Add(Keys.F22, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 109, .IsExtended = False})
            .Add(Keys.F23, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 110, .IsExtended = False})
            .Add(Keys.F24, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 111, .IsExtended = False})
            .Add(Keys.Space, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 57, .IsExtended = False})
            ' Entries from here marked IsExtended True pair a larger RealKeyCode with the flag.
            ' Callers read both fields together from KeyMapItemData.
            .Add(Keys.Left, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 331, .IsExtended = True})
            .Add(Keys.Up, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 328, .IsExtended = True})
            .Add(Keys.Right, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 333, .IsExtended = True})
            .Add(Keys.Down, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 336, .IsExtended = True})
            .Add(Keys.Return, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 284, .IsExtended = True})
            ' ShiftKey and LShiftKey share code 42, while RShiftKey gets its own code.
            .Add(Keys.ShiftKey, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 42, .IsExtended = False})
            .Add(Keys.LShiftKey, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 42, .IsExtended = False})
            .Add(Keys.RShiftKey, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 54, .IsExtended = False})
            .Add(Keys.LWin, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 347, .IsExtended = True})
            .Add(Keys.RWin, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 348, .IsExtended = True})
            .Add(Keys.Sleep, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 95, .IsExtended = True})
            .Add(Keys.Back, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 14, .IsExtended = False})
            .Add(Keys.Tab, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 15, .IsExtended = False})
            .Add(Keys.Escape, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 1, .IsExtended = False})
            .Add(Keys.Prior, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 329, .IsExtended = True})
            .Add(Keys.Next, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 337, .IsExtended = True})
            .Add(Keys.Capital, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 58, .IsExtended = False})
            .Add(Keys.End, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 335, .IsExtended = True})
            .Add(Keys.Home, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 327, .IsExtended = True})
            .Add(Keys.NumLock, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 69, .IsExtended = False})
            .Add(Keys.Scroll, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 70, .IsExtended = False})
            .Add(Keys.NumPad0, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 82, .IsExtended = False})
            .Add(Keys.NumPad1, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 79, .IsExtended = False})
            .Add(Keys.NumPad2, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 80, .IsExtended = False})
            .Add(Keys.NumPad3, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 81, .IsExtended = False})
            .Add(Keys.NumPad4, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 75, .IsExtended = False})
            .Add(Keys.NumPad5, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 76, .IsExtended = False})
            .Add(Keys.NumPad6, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 77, .IsExtended = False})
            .Add(Keys.NumPad7, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 71, .IsExtended = False})
            .Add(Keys.NumPad8, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 72, .IsExtended = False})
            .Add(Keys.NumPad9, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 73, .IsExtended = False})
            .Add(Keys.Insert, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 338, .IsExtended = True})
            .Add(Keys.Delete, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 339, .IsExtended = True})
            .Add(Keys.ControlKey, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 29, .IsExtended = False})
            .Add(Keys.LControlKey, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 29, .IsExtended = False})
            .Add(Keys.RControlKey, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 285, .IsExtended = True})
            .Add(Keys.LMenu, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 56, .IsExtended = False})
            ' LMenu, RMenu and Menu all use code 56. Only the IsExtended flag separates RMenu from
            ' the other two.
            .Add(Keys.RMenu, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 56, .IsExtended = True})
            .Add(Keys.Menu, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 56, .IsExtended = False})
            .Add(Keys.Multiply, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 55, .IsExtended = False})
            .Add(Keys.Add, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 78, .IsExtended = False})
            ' Keys listed with RealKeyCode 0 still get an entry, so a lookup finds data for them.
            ' A KeyMap file can give them a real code.
            .Add(Keys.Separator, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.Subtract, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 74, .IsExtended = False})
            .Add(Keys.Decimal, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 83, .IsExtended = False})
            .Add(Keys.Divide, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 309, .IsExtended = True})
            .Add(Keys.Snapshot, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 311, .IsExtended = True})
            .Add(Keys.OemMinus, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 12, .IsExtended = False})
            .Add(Keys.Oemplus, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 13, .IsExtended = False})
            .Add(Keys.OemOpenBrackets, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 26, .IsExtended = False})
            .Add(Keys.OemCloseBrackets, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 27, .IsExtended = False})
            .Add(Keys.OemSemicolon, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 39, .IsExtended = False})
            .Add(Keys.OemQuotes, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 40, .IsExtended = False})
            .Add(Keys.OemPipe, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 41, .IsExtended = False})
            .Add(Keys.Oemcomma, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 51, .IsExtended = False})
            .Add(Keys.OemPeriod, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 52, .IsExtended = False})
            .Add(Keys.OemQuestion, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 53, .IsExtended = False})
            .Add(Keys.OemBackslash, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 43, .IsExtended = False})
            .Add(Keys.Oem8, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.Oemtilde, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.Help, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 99, .IsExtended = False})
            .Add(Keys.Apps, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 349, .IsExtended = True})
            .Add(Keys.Zoom, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 98, .IsExtended = False})
            .Add(Keys.Cancel, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.LineFeed, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.Clear, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.KanaMode, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.JunjaMode, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.FinalMode, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.HanjaMode, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.IMEConvert, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 121, .IsExtended = False})
            .Add(Keys.IMENonconvert, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 123, .IsExtended = False})
            .Add(Keys.IMEAccept, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.IMEModeChange, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.Select, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.Print, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.Execute, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.OemClear, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.BrowserBack, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.BrowserForward, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.BrowserRefresh, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.BrowserStop, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.BrowserSearch, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.BrowserFavorites, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.BrowserHome, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.VolumeMute, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.VolumeDown, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.VolumeUp, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.MediaNextTrack, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.MediaPreviousTrack, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.MediaStop, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.MediaPlayPause, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.LaunchMail, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.SelectMedia, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.LaunchApplication1, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.LaunchApplication2, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.ProcessKey, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.Packet, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.Attn, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.Crsel, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.Exsel, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.EraseEof, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.Play, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.NoName, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
            .Add(Keys.Pa1, New KeyMapItem.KeyMapItemData With {.RealKeyCode = 0, .IsExtended = False})
        End With
        Return Item
    End Function
    ''' <summary>
    ''' Looks up Key in the table for Lcid, or in the 1033 table when Lcid was not loaded. It also
    ''' writes Key into IndexKeyCode so the caller gets the original key with the mapped code.
    ''' </summary>
    Public Function GetKeyData(Lcid As Integer, Key As Keys) As KeyMapItem.KeyMapItemData
        Dim Value As New KeyMapItem.KeyMapItemData
        ' With an empty map the freshly created KeyMapItemData is returned and logged as it is,
        ' and IndexKeyCode is not set.
        If _KeyMapList.Count > 0 Then
            Dim Collection As KeyMapItem = Nothing
            ' For example, a request for Lcid 1031 when only 1033 and 1036 were loaded uses the
            ' 1033 table. A non-empty map always holds 1033, so this fallback index exists.
            If Me.Contains(Lcid) Then
                Collection = _KeyMapList(Lcid)
            Else
                Collection = _KeyMapList(1033)
            End If
            Value = Collection.GetKeyvalue(Key)
            ' IndexKeyCode is set after GetKeyvalue returns, so it reflects the requested key
            ' whatever the table returned.
            Value.IndexKeyCode = Key
        End If
        ' Every lookup is traced, including the empty-map case. The line shows the key name, its
        ' integer value, the result and the Lcid.
        CentralTrace("Get Key for specified Key:" & Key.ToString & " => " & CType(Key, Integer) & "=" & Value.ToString & " with Lcid=" & Lcid.ToString)
        Return Value
    End Function
    ''' <summary>
    ''' Reports whether a table was loaded for Lcid. GetKeyData uses this to decide between that
    ''' table and the 1033 fallback.
    ''' </summary>
    Public Function Contains(Lcid As Integer) As Boolean
        Return _KeyMapList.ContainsKey(Lcid)
    End Function
    ''' <summary>
    ''' Returns the loaded Lcids as a new array, so changing it does not touch the map.
    ''' </summary>
    Public ReadOnly Property KeyLcids As Integer()
        Get
            ' New Integer(-1) {} is a zero-length array, so callers get an empty array instead of
            ' Nothing.
            If Not _KeyMapList.Count > 0 Then Return New Integer(-1) {}
            Dim Value(_KeyMapList.Count - 1) As Integer
            ' The array was sized to Count just above, so CopyTo from index 0 fills it exactly.
            _KeyMapList.Keys.CopyTo(Value, 0)
            Return Value
        End Get
    End Property
End Class
