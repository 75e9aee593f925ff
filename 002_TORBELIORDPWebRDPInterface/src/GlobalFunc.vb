' Provides shared helpers for the web RDP interface: a substring screen for SQL keywords in user
' input, converters that turn icons and bitmaps into PNG bytes, Base64 text or data URIs, a script
' packer that emits a JavaScript data URI, and user-agent detection. Detection rests on
' Browser_Data, whose shared constructor fills a dictionary of named profiles keyed by
' DefinitionCode; LoadBrowserList and SaveBrowserList replace that dictionary from a JSON file or
' write it to one. GetBrowser lowercases the request's user agent, runs an ordered chain of
' Contains tests and returns the first matching profile from the dictionary, or a freshly built
' default. The image helpers swallow exceptions and fall back to empty output, and trace text goes
' through CentralError and Centraltrace.
Imports System.Web
Imports System.Text
Imports System.IO
Imports TORBELIO.Compressor
Imports System.Text.RegularExpressions
Imports System.Drawing

Imports System.Drawing.Imaging
Imports Newtonsoft.Json

''' <summary>
''' Every member is Shared, so the class acts as a module; Browser_Data, BrowserTypes and
''' BrowserFlags are nested inside it and are reached through GlobalFunc from elsewhere.
''' </summary>
Friend Class GlobalFunc

    ''' <summary>
    ''' Fixed Guid exposed to the rest of the assembly; it is parsed from its string form once, when
    ''' the class's shared fields are initialized.
    ''' </summary>
    Friend Shared UserSettingsID As Guid = New Guid("FA9E0395-81E0-477c-ABC0-E1FBD3A24F98")
    ''' <summary>
    ''' Substrings that CheckForSQLInjection treats as suspicious. Matching is ordinal,
    ''' case-insensitive and anywhere in the input, so ordinary words containing an entry, such as
    ''' "selection" or "created", are flagged as well, and entries that differ only in letter case
    ''' match the same text.
    ''' </summary>
    Private Shared sqlCheckList As String() = New [String]() {"' or'", "' OR '", "' or '", "'='", "or 1=1", "' or 1=1", ";", "insert", "script", "update", "delete", "drop", "truncate", "begin", "create", "grant", "alter", "select", "rename", "commit", "union", "table", "cursor", "declare", "exec"}

    Public Shared Function CheckForMailSQLInjection(UserInput As String) As Boolean
        Dim Idx As Integer = UserInput.IndexOf(";")
        If Idx >= 0 AndAlso Idx < UserInput.Length Then
            Return CheckForSQLInjection(UserInput.Replace(";", ""))
        End If
        Return CheckForSQLInjection(UserInput)
    End Function

    ''' <summary>
    ''' Returns True as soon as any entry of sqlCheckList occurs in the input, otherwise False; an
    ''' empty string returns False and Nothing throws on Replace.
    ''' </summary>
    Public Shared Function CheckForSQLInjection(UserInput As String) As Boolean
        Dim bReturnValue As Boolean = False

        ' Rewriting "--" to ";" lets the single ";" entry also cover SQL line comments. Example:
        ' "name -- x" becomes "name ; x", which contains ";", so the result is True.
        Dim StringCompare As String = UserInput.Replace("--", ";")


        For Each sqlCheck As String In sqlCheckList
            ' The loop stops at the first hit, so the order of sqlCheckList changes only how soon
            ' it returns, not the result.
            If StringCompare.IndexOf(sqlCheck, StringComparison.OrdinalIgnoreCase) >= 0 Then
                bReturnValue = True
                Exit For
            End If
        Next

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Renders icon bytes as a PNG data URI. Sizes 16x16 and 32x32 ask the Icon constructor for
    ''' that image from the icon data; any other size loads the icon's default image and scales it
    ''' to the requested width and height with GetThumbnailImage. Null or empty bytes yield a blank
    ''' 32x32 PNG whatever Size says. Any exception is swallowed and only the prefix comes back, so
    ''' an empty payload after the comma is the sign of failure.
    ''' </summary>
    Public Shared Function IconToPngBase64(IconBytes As Byte(), Size As Drawing.Size) As String
        Dim b64Icon As String = ""
        Try
            Dim IsError As Boolean = False
            If IconBytes IsNot Nothing AndAlso IconBytes.Length > 0 Then
                Using iStream As New MemoryStream(IconBytes)
                    Dim iIcon As Drawing.Icon

                    ' Only these two exact sizes are requested from the icon data directly; 16x32,
                    ' for example, takes the Else path.
                    If Size.Height = 16 AndAlso Size.Width = 16 Then
                        iIcon = New Drawing.Icon(iStream, Size)
                    ElseIf Size.Height = 32 AndAlso Size.Width = 32 Then
                        iIcon = New Drawing.Icon(iStream, Size)
                    Else
                        ' IsError only marks that the scaling path below must run; it does not
                        ' report a failure to the caller.
                        IsError = True
                        iIcon = New Drawing.Icon(iStream)
                    End If

                    ' ToBitmap produces a separate bitmap that this Using disposes; the Icon
                    ' itself is disposed on its own after the PNG has been written.
                    Using iBitmap As Drawing.Bitmap = iIcon.ToBitmap()
                        Using ICOStream As New IO.MemoryStream()
                            If IsError Then
                                ' Nothing and IntPtr.Zero fill the abort-callback parameters that
                                ' GetThumbnailImage requires; the thumbnail has exactly Size.Width
                                ' by Size.Height pixels.
                                Using iThumb As Drawing.Image = iBitmap.GetThumbnailImage(Size.Width, Size.Height, Nothing, IntPtr.Zero)
                                    iThumb.Save(ICOStream, System.Drawing.Imaging.ImageFormat.Png)
                                End Using
                            Else
                                iBitmap.Save(ICOStream, System.Drawing.Imaging.ImageFormat.Png)
                            End If

                            ICOStream.Flush()
                            ' ToArray copies the whole buffer regardless of the stream position,
                            ' so no rewind is needed after Save.
                            b64Icon = System.Convert.ToBase64String(ICOStream.ToArray)
                            ICOStream.Close()
                        End Using
                    End Using
                    iIcon.Dispose()
                    iIcon = Nothing
                    iStream.Close()
                End Using
            Else
                ' Fallback for missing bytes: a new 32x32 Bitmap, whose pixels start fully
                ' transparent, saved as PNG.
                Using ICOBase As New Drawing.Bitmap(32, 32)
                Using iStream As New IO.MemoryStream()
                    ICOBase.Save(iStream, Drawing.Imaging.ImageFormat.Png)
                    iStream.Flush()
                    b64Icon = Convert.ToBase64String(iStream.ToArray)
                    iStream.Close()
                End Using
                End Using
            End If
        Catch ex As Exception
        End Try
        ' The prefix is always prepended, even when b64Icon is still empty after an error.
        Return "data:image/png;base64," & b64Icon
    End Function

    ''' <summary>
    ''' Same data URI form for an existing bitmap; a null or zero-sized image, or a Save that
    ''' throws, gives only the bare prefix.
    ''' </summary>
    Public Shared Function ImageToPngBase64(Image As Bitmap) As String
        ' Assigning to the function name sets the value the Return below reads, so a failure
        ' midway leaves it empty.
        ImageToPngBase64 = ""
        Try
            If Image IsNot Nothing AndAlso Image.Size.Height > 0 AndAlso Image.Size.Width > 0 Then
                Using iStream As New MemoryStream()
                    Image.Save(iStream, System.Drawing.Imaging.ImageFormat.Png)
                    iStream.Flush()
                    ImageToPngBase64 = Convert.ToBase64String(iStream.ToArray)
                    iStream.Close()
                End Using
            End If
        Catch ex As Exception
        End Try
        Return "data:image/png;base64," & ImageToPngBase64
    End Function

    ''' <summary>
    ''' Overload that returns raw Base64 text without any data URI prefix and reports the PNG byte
    ''' count through Size. Example: a 300-byte PNG sets Size to 300 and returns 400 characters,
    ''' since Base64 spends 4 characters per 3 bytes. Size keeps whatever the caller passed when the
    ''' image is null, zero-sized or Save throws.
    ''' </summary>
    Public Shared Function ImageToPngBase64(Image As Bitmap, ByRef Size As Int32) As String
        ImageToPngBase64 = ""
        Try
            If Image IsNot Nothing AndAlso Image.Size.Height > 0 AndAlso Image.Size.Width > 0 Then
                Using iStream As New MemoryStream()
                    Image.Save(iStream, System.Drawing.Imaging.ImageFormat.Png)
                    iStream.Flush()
                    ' Length is read before encoding, so Size counts PNG bytes, not Base64
                    ' characters.
                    Size = CInt(iStream.Length)
                    ImageToPngBase64 = Convert.ToBase64String(iStream.ToArray)
                    iStream.Close()
                End Using
            End If
        Catch ex As Exception
        End Try
        Return ImageToPngBase64
    End Function

    ''' <summary>
    ''' Byte array form of the same conversion: returns the PNG bytes with their count in Size, or
    ''' an empty array with Size unchanged when the image is null, zero-sized or Save throws. There
    ''' is no Return statement, so the caller gets the value last assigned to the function name,
    ''' which starts as an empty array and is never Nothing.
    ''' </summary>
    Public Shared Function ImageToPngByteArray(Image As Bitmap, ByRef Size As Int32) As Byte()
        ImageToPngByteArray = {}
        Try
            If Image IsNot Nothing AndAlso Image.Size.Height > 0 AndAlso Image.Size.Width > 0 Then
                Using iStream As New MemoryStream()
                    Image.Save(iStream, System.Drawing.Imaging.ImageFormat.Png)
                    iStream.Flush()
                    Size = CInt(iStream.Length)
                    ImageToPngByteArray = iStream.ToArray
                    iStream.Close()
                End Using
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Profile of one browser family: capability switches, a timing value and flags that the
    ''' interface reads for a detected user agent. Instances live in the shared browserlist keyed by
    ''' DefinitionCode, and GetBrowser hands out those same instances, so a change a caller makes to
    ''' a returned profile is seen by every later lookup of that key.
    ''' </summary>
    Class Browser_Data
        Public BrowserType As TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes
        Public SupportsHtml5 As Boolean
        Public IsMobile As Boolean
        Public IsSupported As Boolean
        Public EnableKeyDirectSend As Boolean
        ''' <summary>
        ''' Per-profile timing value; FillBrowserList sets values from 150 to 500, and every
        ''' constructor call in this file passes 200 as the starting value.
        ''' </summary>
        Public IntervalTime As Integer
        ''' <summary>
        ''' Bit set of BrowserFlags; FillBrowserList adds SupportsFullScreen with Or so that other
        ''' bits already present are kept.
        ''' </summary>
        Public Flags As TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags
        ''' <summary>
        ''' DefinitionName is a readable label; DefinitionCode is the key under which the profile is
        ''' stored and looked up.
        ''' </summary>
        Public DefinitionName As String
        Public DefinitionCode As String


        ''' <summary>
        ''' Parameter order differs from field order: IsSupported comes before SupportsHtml5 and
        ''' EnableKeyDirectSend comes last, so positional calls must follow this list rather than
        ''' the field declarations.
        ''' </summary>
        Public Sub New(NewBrowserType As TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes, NewIsSupported As Boolean, NewSupportsHtml5 As Boolean, NewIsMobile As Boolean, Interval As Integer, NewFlags As TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags, DefName As String, DefCode As String, NewEnableKeyDirectSend As Boolean)
            BrowserType = NewBrowserType
            IsSupported = NewIsSupported
            SupportsHtml5 = NewSupportsHtml5
            IsMobile = NewIsMobile
            IntervalTime = Interval
            Flags = NewFlags
            DefinitionName = DefName
            DefinitionCode = DefCode
            EnableKeyDirectSend = NewEnableKeyDirectSend
        End Sub


        ''' <summary>
        ''' Shared table of profiles keyed by DefinitionCode, read by every request. The shared
        ''' constructor fills it and LoadBrowserList can replace it wholesale.
        ''' </summary>
        Friend Shared browserlist As Dictionary(Of String, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.Browser_Data)

        ''' <summary>
        ''' Builds the built-in profile table. Each entry starts from the same constructor values
        ''' (Normal_Browser, supported, no HTML5, not mobile, 200, no flags, "Unknown") and then
        ''' overrides fields, so any field an entry leaves unset keeps that starting value;
        ''' Chrome21, for instance, keeps no flags. EnableKeyDirectSend is read from
        ''' WebGlobalASA.WebRDPEnableKeyPressDirectSend for each entry at this moment only.
        ''' Dictionary.Add throws on a repeated DefinitionCode, so codes must stay unique; such a
        ''' throw surfaces as a TypeInitializationException from the shared constructor.
        ''' </summary>
        Private Shared Sub FillBrowserList()
            browserlist = New Dictionary(Of String, Browser_Data)


            ' Entry stored under the key "Unknown"; GetBrowser never looks this key up and builds
            ' its own default instance instead.
            Dim DefBrowser As TORBELIO.RDPWeb.RDPInterface.GlobalFunc.Browser_Data = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)

            'Normal Browser

            'MSIE
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.MSIE
            DefBrowser.SupportsHtml5 = True
            DefBrowser.IsMobile = False
            DefBrowser.IsSupported = True
            DefBrowser.IntervalTime = 200
            DefBrowser.DefinitionName = "Microsoft Internet Explorer 10"
            DefBrowser.DefinitionCode = "MSIE10"
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)
            ' A new instance is created before each entry because the dictionary stores the
            ' reference; reusing one object would make every key point at the last profile
            ' written.
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.MSIE
            DefBrowser.SupportsHtml5 = True
            DefBrowser.IsMobile = False
            DefBrowser.IsSupported = True
            DefBrowser.IntervalTime = 200
            DefBrowser.DefinitionName = "Microsoft Internet Explorer 11"
            DefBrowser.DefinitionCode = "MSIE11"
            ' Or keeps the constructor's None and adds SupportsFullScreen, giving the value 1.
            DefBrowser.Flags = DefBrowser.Flags Or TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.SupportsFullScreen
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.DefinitionName = "MSIE Generic"
            DefBrowser.DefinitionCode = "MSIE Generic"
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.MSIE
            DefBrowser.SupportsHtml5 = False
            DefBrowser.IsMobile = False
            DefBrowser.IsSupported = False
            DefBrowser.IntervalTime = 300
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)

            'IOS
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            ' The three Apple mobile entries differ in interval, code and full-screen flag;
            ' GetBrowser chooses among them by the device word in the user agent (ipod, iphone,
            ' ipad).
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.WebKitMobileApple
            DefBrowser.SupportsHtml5 = True
            DefBrowser.IsMobile = True
            DefBrowser.IsSupported = True
            DefBrowser.IntervalTime = 400
            DefBrowser.DefinitionName = "Apple Mobile Safari Browser (IOS 5+)"
            DefBrowser.DefinitionCode = "AppleMobileHTML5"
            DefBrowser.Flags = DefBrowser.Flags Or TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.SupportsFullScreen
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.WebKitMobileApple
            DefBrowser.SupportsHtml5 = True
            DefBrowser.IsMobile = True
            DefBrowser.IsSupported = True
            DefBrowser.IntervalTime = 400
            DefBrowser.DefinitionName = "Apple Mobile Safari Browser (IOS 4)"
            DefBrowser.DefinitionCode = "AppleMobileHTML5_ios4"
            DefBrowser.Flags = DefBrowser.Flags Or TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.SupportsFullScreen
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.WebKitMobileApple
            DefBrowser.SupportsHtml5 = True
            DefBrowser.IsMobile = True
            DefBrowser.IsSupported = True
            DefBrowser.IntervalTime = 500
            DefBrowser.DefinitionName = "Apple Mobile Safari Browser"
            DefBrowser.DefinitionCode = "AppleMobile"
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)

            'Opera
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.OperaMobile
            DefBrowser.SupportsHtml5 = True
            DefBrowser.IsMobile = True
            DefBrowser.IsSupported = True
            DefBrowser.IntervalTime = 500
            DefBrowser.DefinitionName = "Opera Mobile Browser"
            DefBrowser.DefinitionCode = "OperaMobile"
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Opera
            DefBrowser.SupportsHtml5 = True
            DefBrowser.IsMobile = False
            DefBrowser.IsSupported = True
            DefBrowser.IntervalTime = 200
            DefBrowser.DefinitionName = "Opera Browser 12"
            DefBrowser.DefinitionCode = "Opera12"
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.SupportsHtml5 = False
            DefBrowser.IsMobile = False
            DefBrowser.IsSupported = False
            DefBrowser.IntervalTime = 300
            DefBrowser.DefinitionName = "Opera Generic"
            DefBrowser.DefinitionCode = "Opera Generic"
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)

            'Safari
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.AppleSafari
            DefBrowser.SupportsHtml5 = True
            DefBrowser.IsMobile = False
            DefBrowser.IsSupported = True
            DefBrowser.IntervalTime = 200
            DefBrowser.DefinitionName = "Safari"
            DefBrowser.DefinitionCode = "Safari"
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.AppleSafari
            DefBrowser.SupportsHtml5 = False
            DefBrowser.IsMobile = False
            DefBrowser.IsSupported = False
            DefBrowser.IntervalTime = 300
            DefBrowser.DefinitionName = "Safari Generic"
            DefBrowser.DefinitionCode = "Safari Generic"
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)

            'IE Mobile
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            ' GetBrowser tests for "surface" before "android", so this entry wins for agents that
            ' contain both.
            DefBrowser.DefinitionName = "Surface Tablet"
            DefBrowser.DefinitionCode = "Surface"
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.IEMobile
            DefBrowser.SupportsHtml5 = True
            DefBrowser.IsMobile = True
            DefBrowser.IsSupported = True
            DefBrowser.IntervalTime = 500
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)

            'Android
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.SupportsHtml5 = True
            DefBrowser.IsSupported = True
            DefBrowser.DefinitionName = "Google Chrome Browser Version 21 (old)"
            DefBrowser.DefinitionCode = "Chrome21"
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.WebKitMobileChrome
            DefBrowser.IsMobile = True
            DefBrowser.IntervalTime = 400
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.DefinitionName = "Android WebKit Browser"
            ' GetBrowser moves an Android Firefox agent onto this entry once its parsed version
            ' reaches 3.5.
            DefBrowser.DefinitionCode = "Android4new"
            DefBrowser.SupportsHtml5 = True
            DefBrowser.IsSupported = True
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.WebKitMobileAndroid
            DefBrowser.IsMobile = True
            DefBrowser.IntervalTime = 400
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.DefinitionName = "Android WebKit Browser (old)"
            DefBrowser.DefinitionCode = "Android4old"
            DefBrowser.SupportsHtml5 = False
            DefBrowser.IsSupported = False
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.WebKitMobileAndroid
            DefBrowser.IsMobile = True
            DefBrowser.IntervalTime = 400
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.DefinitionName = "Android WebKit Browser Jelly Bean"
            DefBrowser.DefinitionCode = "Android4"
            DefBrowser.Flags = DefBrowser.Flags Or TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.SupportsFullScreen
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.WebKitMobileAndroid
            DefBrowser.IsMobile = True
            DefBrowser.IsSupported = True
            DefBrowser.IntervalTime = 150
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.WebKitMobileAndroid
            DefBrowser.SupportsHtml5 = True
            DefBrowser.IsMobile = True
            DefBrowser.IsSupported = True
            DefBrowser.IntervalTime = 400
            DefBrowser.DefinitionName = "Android"
            DefBrowser.DefinitionCode = "Android"
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)

            'Chrome
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.WebKit
            DefBrowser.SupportsHtml5 = True
            DefBrowser.Flags = DefBrowser.Flags Or TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.SupportsFullScreen
            DefBrowser.DefinitionName = "Chrome Generic"
            DefBrowser.DefinitionCode = "Chrome Generic"
            DefBrowser.IsMobile = False
            DefBrowser.IntervalTime = 150
            DefBrowser.IsSupported = True
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.WebKit
            DefBrowser.SupportsHtml5 = True
            DefBrowser.Flags = DefBrowser.Flags Or TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.SupportsFullScreen
            DefBrowser.IntervalTime = 500
            DefBrowser.DefinitionName = "Google Chrome Browser Mobile"
            DefBrowser.DefinitionCode = "ChromeMobile"
            DefBrowser.IsMobile = True
            DefBrowser.IsSupported = True
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)

            'Firefox
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.FireFox
            DefBrowser.DefinitionName = "Firefox3"
            DefBrowser.DefinitionCode = "Firefox3"
            DefBrowser.IsMobile = False
            DefBrowser.IsSupported = True
            DefBrowser.IntervalTime = 200
            DefBrowser.SupportsHtml5 = False
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.FireFox
            DefBrowser.DefinitionName = "Mozilla Firefox"
            DefBrowser.DefinitionCode = "Firefox"
            DefBrowser.SupportsHtml5 = True
            DefBrowser.IsMobile = False
            DefBrowser.IsSupported = True
            DefBrowser.IntervalTime = 200
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)
            ' GetBrowser selects this entry for a desktop Firefox whose parsed version is 27.0 or
            ' higher.
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.FireFox
            DefBrowser.DefinitionName = "Mozilla Firefox 11"
            DefBrowser.DefinitionCode = "Firefox11"
            DefBrowser.Flags = DefBrowser.Flags Or TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.SupportsFullScreen
            DefBrowser.IntervalTime = 150
            DefBrowser.SupportsHtml5 = True
            DefBrowser.IsMobile = False
            DefBrowser.IsSupported = True
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)

            'Trident
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.MSIE
            DefBrowser.SupportsHtml5 = True
            DefBrowser.IsMobile = False
            DefBrowser.IsSupported = True
            DefBrowser.IntervalTime = 200
            DefBrowser.DefinitionName = "Microsoft Internet Explorer 9"
            DefBrowser.DefinitionCode = "MSIE9Flags"
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.MSIE
            DefBrowser.SupportsHtml5 = True
            DefBrowser.IsMobile = False
            DefBrowser.IsSupported = True
            DefBrowser.IntervalTime = 200
            DefBrowser.Flags = DefBrowser.Flags Or TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.SupportsFullScreen
            DefBrowser.DefinitionName = "Microsoft Internet Explorer 11 (Flags)"
            DefBrowser.DefinitionCode = "MSIE11Flags"
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)
            DefBrowser = New Browser_Data(TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.Normal_Browser, True, False, False, 200, TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)
            DefBrowser.BrowserType = TORBELIO.RDPWeb.RDPInterface.GlobalFunc.BrowserTypes.MSIE
            DefBrowser.SupportsHtml5 = False
            DefBrowser.IsMobile = False
            DefBrowser.IsSupported = False
            DefBrowser.IntervalTime = 300
            DefBrowser.DefinitionName = "Microsoft Internet Explorer 9 (old)"
            DefBrowser.DefinitionCode = "MSIE9Flags_old"
            browserlist.Add(DefBrowser.DefinitionCode, DefBrowser)

        End Sub

        ''' <summary>
        ''' Shared constructor: runs once, before the first use of Browser_Data, so the table is
        ''' filled before GetBrowser builds its default instance or reads browserlist.
        ''' </summary>
        Shared Sub New()
            Call FillBrowserList()
        End Sub

        ''' <summary>
        ''' Replaces the whole table with the dictionary stored as JSON at FilePath and returns
        ''' True; returns False when the file is absent, or logs the exception and returns False
        ''' when reading or parsing throws, leaving the previous table in place. Declared without a
        ''' return type, it returns an Object holding the Boolean. The JSON keys become the lookup
        ''' keys, so they must match the codes GetBrowser asks for, or those lookups fall back to
        ''' the default profile.
        ''' </summary>
        Public Shared Function LoadBrowserList(FilePath As String)
            Try
                If System.IO.File.Exists(FilePath) Then
                    browserlist = JsonConvert.DeserializeObject(Of Dictionary(Of String, Browser_Data))(System.IO.File.ReadAllText(FilePath))
                    Return True
                End If
            Catch ex As Exception
                Call WebGlobalASA.LogException(ex, "Cannot Load BrowserBasicList from File")
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Writes the current table to FilePath as indented JSON, overwriting any existing file;
        ''' every public field of each profile is written, and Json.NET writes enums as numbers by
        ''' default. Returns True, or False after logging an exception. A file written here is in
        ''' the form LoadBrowserList reads back.
        ''' </summary>
        Public Shared Function SaveBrowserList(FilePath As String)
            Try

                System.IO.File.WriteAllText(FilePath, JsonConvert.SerializeObject(browserlist, Formatting.Indented))

                Return True
            Catch ex As Exception
                Call WebGlobalASA.LogException(ex, "Cannot Save BrowserBasicList to File")
            End Try
            Return False
        End Function

    End Class

    ''' <summary>
    ''' Browser families numbered in blocks of 100 so that related variants sit together, e.g. the
    ''' WebKit variants at 700 to 703. Saved JSON holds these numbers, so renumbering changes what a
    ''' saved list means.
    ''' </summary>
    Enum BrowserTypes
        Normal_Browser = 0 'All Browsers

        MSIE = 1

        FireFox = 100

        Opera = 200
        OperaMobile = 201

        WebKit = 700
        WebKitMobileApple = 701
        WebKitMobileAndroid = 702
        WebKitMobileChrome = 703

        IEMobile = 800

        AppleSafari = 900

        ClientBrowser = 1000
        WebViewController = 1001
        WindowAppBrowser = 1002
        MobileAppBrowser = 1003
    End Enum

    ''' <summary>
    ''' The Flags attribute marks this as a bit set: values combine with Or and None means no bit is
    ''' set.
    ''' </summary>
    <Flags()> _
    Enum BrowserFlags
        None = 0
        SupportsFullScreen = 1
    End Enum

    ''' <summary>
    ''' Passes the script through JavaScriptCompressor, encodes the result as ASCII and wraps the
    ''' Base64 text in a text/javascript data URI. ASCII encoding turns every character above 127
    ''' into "?", so the script must be plain ASCII to come through unchanged. Exceptions from the
    ''' compressor are not caught here.
    ''' </summary>
    Public Shared Function ToBase64JavaScript(Data As String) As String
        Dim DataCompressed As String = New JavaScriptCompressor(Data).Compress()
        Dim byteArray As Byte() = System.Text.Encoding.ASCII.GetBytes(DataCompressed)
        Return "data:text/javascript;base64," & Convert.ToBase64String(byteArray)
    End Function

    ''' <summary>
    ''' Picks the profile for the current request. It starts from a freshly built default,
    ''' lowercases the user agent and runs an ordered chain of Contains tests; the first branch that
    ''' matches returns, so earlier tests win, e.g. an agent naming both "ipad" and "android" gets
    ''' an Apple profile. Version checks use context.Request.Browser.Version rather than the raw
    ''' agent text. A missing or empty user agent, a key absent from browserlist, or no matching
    ''' test all leave the default in place.
    ''' </summary>
    Public Shared Function GetBrowser(context As HttpContext) As Browser_Data
        Dim TheBrowser As Browser_Data = New Browser_Data(BrowserTypes.Normal_Browser, True, False, False, 200, BrowserFlags.None, "Unknown", "Unknown", WebGlobalASA.WebRDPEnableKeyPressDirectSend)

        ' Without a Request or a user agent the default profile is returned untouched.
        If context.Request IsNot Nothing AndAlso Not String.IsNullOrEmpty(context.Request.UserAgent) Then
            ' Lowercasing once lets the Contains tests below compare against lowercase literals.
            Dim BrowerAgent As String = context.Request.UserAgent.ToLower


            If BrowerAgent.Contains("trident") Then
                If context.Request.Browser IsNot Nothing Then
                    Try
                        ' Version needs at least major.minor; a value such as "11" or an empty
                        ' string throws, the Catch swallows it and detection continues with the
                        ' checks below. Example: "11.0" gives major 11 and MSIE11, "10.0" gives
                        ' MSIE10, "8.0" gives MSIE Generic.
                        Dim checkversion As New Version(context.Request.Browser.Version)
                        If checkversion.Major > 9 Then
                            If checkversion.Major >= 11 Then
                                If Browser_Data.browserlist.ContainsKey("MSIE11") Then
                                    TheBrowser = Browser_Data.browserlist.Item("MSIE11")
                                End If
                            Else
                                If Browser_Data.browserlist.ContainsKey("MSIE10") Then
                                    TheBrowser = Browser_Data.browserlist.Item("MSIE10")
                                End If
                            End If
                            Return TheBrowser
                        End If

                        If checkversion.Major <= 9 Then
                            If Browser_Data.browserlist.ContainsKey("MSIE Generic") Then
                                TheBrowser = Browser_Data.browserlist.Item("MSIE Generic")
                            End If
                            Return TheBrowser
                        End If

                    Catch ex As Exception

                    End Try

                End If
            End If

            ' Apple devices are matched by device word alone, with no version check; ipod is
            ' tested before iphone, and iphone before ipad.
            If BrowerAgent.Contains("ipod") Then

                If Browser_Data.browserlist.ContainsKey("AppleMobileHTML5") Then
                    TheBrowser = Browser_Data.browserlist.Item("AppleMobileHTML5")
                End If


                Return TheBrowser
            ElseIf BrowerAgent.Contains("iphone") Then

                If Browser_Data.browserlist.ContainsKey("AppleMobileHTML5_ios4") Then
                    TheBrowser = Browser_Data.browserlist.Item("AppleMobileHTML5_ios4")
                End If

                Return TheBrowser
            ElseIf BrowerAgent.Contains("ipad") Then
                If Browser_Data.browserlist.ContainsKey("AppleMobile") Then
                    TheBrowser = Browser_Data.browserlist.Item("AppleMobile")
                End If
                Return TheBrowser
            End If

            If BrowerAgent.Contains("Opera Generic") Then
                If BrowerAgent.Contains("mobile") Then
                    If Browser_Data.browserlist.ContainsKey("OperaMobile") Then
                        TheBrowser = Browser_Data.browserlist.Item("OperaMobile")
                    End If
                    Return TheBrowser
                End If
                Try
                    Dim checkversion As New Version(context.Request.Browser.Version)
                    If checkversion.Major < 15 Then
                        If Browser_Data.browserlist.ContainsKey("Opera Generic") Then
                            TheBrowser = Browser_Data.browserlist.Item("Opera Generic")
                        End If
                    Else
                        If Browser_Data.browserlist.ContainsKey("Opera12") Then
                            TheBrowser = Browser_Data.browserlist.Item("Opera12")
                        End If

                    End If
                    Return TheBrowser
                Catch ex As Exception
                End Try
            End If

            If BrowerAgent.Contains("Safari Generic") Then
                If context.Request.Browser IsNot Nothing Then
                    Try
                        Dim checkversion As New Version(context.Request.Browser.Version)

                        If checkversion.Major < 8 Then
                            If Browser_Data.browserlist.ContainsKey("Safari Generic") Then
                                TheBrowser = Browser_Data.browserlist.Item("Safari Generic")
                            End If
                        Else
                            If Browser_Data.browserlist.ContainsKey("Safari") Then
                                TheBrowser = Browser_Data.browserlist.Item("Safari")
                            End If

                        End If
                        Return TheBrowser

                    Catch ex As Exception
                    End Try
                End If
            End If

            ' Testing "surface" first keeps such agents away from the Android rules below.
            If BrowerAgent.Contains("surface") Then

                If Browser_Data.browserlist.ContainsKey("Surface") Then
                    TheBrowser = Browser_Data.browserlist("Surface")
                End If

                Return TheBrowser
            ElseIf BrowerAgent.Contains("android") Then
                ' Chrome on Android maps to Chrome21 unless the agent also contains "android 4";
                ' such Android 4 agents without "firefox" fall to the final Else and get the
                ' generic Android profile.
                If BrowerAgent.Contains("chrome") AndAlso Not BrowerAgent.Contains("android 4") Then
                    If Browser_Data.browserlist.ContainsKey("Chrome21") Then
                        TheBrowser = Browser_Data.browserlist.Item("Chrome21")
                    End If
                ElseIf BrowerAgent.Contains("firefox") Then
                    If Browser_Data.browserlist.ContainsKey("Android4old") Then
                        TheBrowser = Browser_Data.browserlist.Item("Android4old")
                    End If
                    Dim checkversion As New Version(context.Request.Browser.Version)
                    If checkversion.CompareTo(New Version(3, 5)) >= 0 Then
                        If Browser_Data.browserlist.ContainsKey("Android4new") Then
                            TheBrowser = Browser_Data.browserlist.Item("Android4new")
                        End If
                    End If
                    If checkversion.CompareTo(New Version(27, 0)) >= 0 AndAlso Browser_Data.browserlist.ContainsKey("Android4") Then
                        TheBrowser = Browser_Data.browserlist.Item("Android4")
                    End If
                Else
                    If Browser_Data.browserlist.ContainsKey("Android") Then
                        TheBrowser = Browser_Data.browserlist.Item("Android")
                    End If
                End If
                Return TheBrowser
            ElseIf BrowerAgent.Contains("presto") Then
                If System.Text.RegularExpressions.Regex.IsMatch(BrowerAgent, "Ipad;", RegexOptions.IgnoreCase Or RegexOptions.Multiline) Then
                    If Browser_Data.browserlist.ContainsKey("ChromeMobile") Then
                        TheBrowser = Browser_Data.browserlist.Item("ChromeMobile")
                    End If
                Else
                    If Browser_Data.browserlist.ContainsKey("Chrome Generic") Then
                        TheBrowser = Browser_Data.browserlist.Item("Chrome Generic")
                    End If
                End If
                Return TheBrowser
            ElseIf BrowerAgent.Contains("firefox") Then
                If Browser_Data.browserlist.ContainsKey("Firefox3") Then
                    TheBrowser = Browser_Data.browserlist.Item("Firefox3")
                End If
                Dim checkversion As New Version(context.Request.Browser.Version)
                If checkversion.CompareTo(New Version(3, 5)) >= 0 Then
                    If Browser_Data.browserlist.ContainsKey("Firefox") Then
                        TheBrowser = Browser_Data.browserlist.Item("Firefox")
                    End If
                Else
                    TheBrowser.SupportsHtml5 = False
                End If
                If checkversion.CompareTo(New Version(27, 0)) >= 0 Then
                    If Browser_Data.browserlist.ContainsKey("Firefox11") Then
                        TheBrowser = Browser_Data.browserlist.Item("Firefox11")
                    End If
                End If
                Return TheBrowser
            ElseIf BrowerAgent.Contains("mobi") Then
                If BrowerAgent.Contains("safari") Then

                    ' A version string that Version cannot parse is swallowed here, and the
                    ' request falls through to the default profile.
                    Try
                        Dim checkversion As New Version(context.Request.Browser.Version)
                        If checkversion.Major > 9 Then
                            If checkversion.Major >= 11 Then
                                If Browser_Data.browserlist.ContainsKey("MSIE11Flags") Then
                                    TheBrowser = Browser_Data.browserlist.Item("MSIE11Flags")
                                End If
                            Else
                                If Browser_Data.browserlist.ContainsKey("MSIE9Flags") Then
                                    TheBrowser = Browser_Data.browserlist.Item("MSIE9Flags")
                                End If
                            End If
                            Return TheBrowser
                        End If
                        If checkversion.Major <= 9 Then
                            If Browser_Data.browserlist.ContainsKey("MSIE9Flags_old") Then
                                TheBrowser = Browser_Data.browserlist.Item("MSIE9Flags_old")
                            End If
                            Return TheBrowser
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
        ' Reached when no branch returned, such as an unrecognised agent or a failed version parse
        ' in a guarded branch; the caller then gets the freshly built default rather than a table
        ' entry.
        Return TheBrowser
    End Function

    ''' <summary>
    ''' Writes the exception's full text, stack trace included, to the configured trace listeners
    ''' under a "WebClient Error:" prefix; Trace calls are compiled in only when the TRACE symbol is
    ''' defined.
    ''' </summary>
    Public Shared Sub CentralError(Ex As System.Exception)
        Trace.WriteLine("WebClient Error:" & Ex.ToString)
    End Sub

    ''' <summary>
    ''' Same trace channel for plain messages, under a "WebClient : " prefix.
    ''' </summary>
    Public Shared Sub Centraltrace(text As String)
        Trace.WriteLine("WebClient : " & text)
    End Sub

End Class
