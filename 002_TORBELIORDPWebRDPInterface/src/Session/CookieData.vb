' Keeps a small per-user record (user ID, creation time, lifetime flag, language) in one browser
' cookie, encrypted with Rijndael and signed with HMAC-SHA256. CookieRealData is built per request
' from the HttpContext and picks a language from the browser's Accept-Language list. The Data
' property lazily creates a default record and then lets Load replace it from the cookie. Save
' serializes the record with BinaryWriter, encrypts it under a fresh IV, appends the MAC and
' writes the Base64 result to the response. Load reverses each step and checks the MAC before
' decrypting, so the cookie layout is IV (16 bytes), then ciphertext, then MAC (32 bytes).
Imports System
Imports System.IO
Imports System.Web
Imports System.Security.Cryptography


Namespace Session
''' <summary>
''' These properties are exactly what GetBytes writes and GetObject reads, in that order; the
''' defaults apply whenever no valid cookie exists.
''' </summary>
<Serializable()> _
Public Class CookieData

    Public Property UserID As String = Guid.Empty.ToString("N")
    Public Property CookieCreated As Date = Date.Now
    Public Property CookieLiveTime As Integer = 0
    Public Property LanguageID As Integer = 1033

    ''' <summary>
    ''' An LCID of -1 or less leaves LanguageID at its default; CookieRealData passes its _LCID,
    ''' which stays -1 unless one of the two accepted cultures matched.
    ''' </summary>
    Friend Sub New(ByVal LCID As Integer)
        If LCID > -1 Then
            LanguageID = LCID
        End If
    End Sub
End Class

''' <summary>
''' One instance per HttpContext; _CData caches the decoded record so Data parses the cookie only on
''' first access, unless Reset or Load is called again.
''' </summary>
Public Class CookieRealData
    Dim _CData As CookieData = Nothing
    Dim _LCID As Integer = -1
    Const Session_Cookie_Name = ".PCSSESSION_COOKIE"
    Const CookieTimeOutMinute = 10
    ''' <summary>
    ''' Serves as the Rijndael key in both Save and Load, and as the HMAC key from which MacKey is
    ''' derived.
    ''' </summary>
    Shared EncodingPass() As Byte = Text.Encoding.UTF8.GetBytes("<AES-KEY-16BYTE>")
    ''' <summary>
    ''' Shared fields initialise in declaration order, so EncodingPass must stay above this line or
    ''' DeriveMacKey would read Nothing.
    ''' </summary>
    Shared MacKey() As Byte = DeriveMacKey()
    ''' <summary>
    ''' HMAC-SHA256 output size; IsAuthentic and Load both treat this many trailing bytes as the
    ''' MAC.
    ''' </summary>
    Const MacLength = 32
    ''' <summary>
    ''' Rijndael's default 128-bit block gives a 16-byte IV, which is stored at the front of the
    ''' cookie body.
    ''' </summary>
    Const IVLength = 16
    Dim _Context As HttpContext = Nothing


        
    Public Sub New(ByVal Context As HttpContext)
        If Context Is Nothing = False Then
            _Context = Context
            Try
                ' Entries look like "de-DE;q=0.8"; an entry without a q value counts as quality 1
                ' and is stored under key 0.
                If _Context.Request.UserLanguages IsNot Nothing AndAlso _Context.Request.UserLanguages.Length > 0 Then
                ' Keys are 1 - quality, so the ascending SortedList yields the most preferred
                ' language first, and a second entry with the same quality is skipped. Example:
                ' "fr-FR", "de;q=0.9", "en;q=0.8" give keys 0, about 0.1 and about 0.2.
                Dim LanguageTable As New SortedList(Of Double, String)
                For Each UserLanguage In _Context.Request.UserLanguages
                    Dim tmp As String() = UserLanguage.Split(";")
                    If tmp.Length = 1 Then
                        If LanguageTable.ContainsKey(0D) = False Then
                            LanguageTable.Add(0D, tmp(0))
                        End If
                    Else
                        Dim LanguageQuality As Double = 0
                        ' An unparsable quality drops only that entry.
                        If Not Double.TryParse(tmp(1).Replace("q=", ""), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, LanguageQuality) Then
                            Continue For
                        End If
                        If LanguageTable.ContainsKey(1D - LanguageQuality) = True Then
                            Continue For
                        End If
                        LanguageTable.Add(1D - LanguageQuality, tmp(0))
                    End If

                Next
                ' Takes the first language, in preference order, whose specific culture has one of
                ' the two accepted LCIDs; in the example above fr-FR is passed over and the de
                ' culture decides. If nothing matches, _LCID stays -1.
                For Each Language In LanguageTable.Values
                    If System.Globalization.CultureInfo.CreateSpecificCulture(Language) IsNot Nothing Then
                        Dim tmpCulture = System.Globalization.CultureInfo.CreateSpecificCulture(Language)
                        Select Case tmpCulture.LCID
                            Case 1031
                                _LCID = tmpCulture.LCID
                                Exit For
                            Case 1033
                                _LCID = tmpCulture.LCID
                                Exit For
                        End Select
                        tmpCulture = Nothing
                    End If
                Next

            End If
            Catch ex As Exception
                ' A culture name that CreateSpecificCulture rejects throws here and ends the scan,
                ' with _LCID still -1 because a match exits the loop first.
                Call GlobalFunc.CentralError(ex)
            End Try

        End If
                


    End Sub

    ''' <summary>
    ''' The first access builds a default record; Load overwrites it only when the cookie passes the
    ''' MAC check and decrypts, otherwise the default is returned.
    ''' </summary>
    Public ReadOnly Property Data As CookieData
        Get
            If _CData Is Nothing Then
                _CData = New CookieData(_LCID)
                Load()
            End If
            Return _CData
        End Get
    End Property

    Public Sub Reset()
        _CData = New CookieData(_LCID)
        Save()
    End Sub

    Public Sub Load()
        Dim CMData As HttpCookie = _Context.Request.Cookies.Get(Session_Cookie_Name)
        Try
            If CMData IsNot Nothing Then
                Dim Data = CMData.Value
                If String.IsNullOrEmpty(Data) = False Then
                    ' Stays empty unless decryption succeeds, which leaves _CData unchanged for
                    ' forged or too-short cookies.
                    Dim Buffer(-1) As Byte
                    Dim Raw As Byte() = System.Convert.FromBase64String(Data)
                    ' The MAC covers the IV and the ciphertext, so tampered data is rejected
                    ' before any decryption is attempted.
                    If IsAuthentic(Raw) Then
                    ' The stream stops short of the trailing MAC, and reading the IV first
                    ' advances it so the CryptoStream sees only ciphertext.
                    Using MS As New MemoryStream(Raw, 0, Raw.Length - MacLength)
                        If MS.Length > IVLength Then
                            Dim IV(IVLength - 1) As Byte
                            MS.Read(IV, 0, IV.Length)
                            Using Rijndael = New RijndaelManaged
                                Using crs As New CryptoStream(MS, Rijndael.CreateDecryptor(EncodingPass, IV),
                                                              CryptoStreamMode.Read)
                                    ' Plaintext is collected in 101-byte chunks until Read returns
                                    ' 0.
                                    ReDim Buffer(100)
                                    Using Ret As New IO.MemoryStream
                                        Dim length As Integer = crs.Read(Buffer, 0, Buffer.Length)
                                        While Not length = 0
                                            Ret.Write(Buffer, 0, length)
                                            Array.Clear(Buffer, 0, Buffer.Length)
                                            'NextPieceBuffer
                                            length = crs.Read(Buffer, 0, Buffer.Length)
                                        End While
                                        Ret.Flush()
                                        Buffer = Ret.ToArray
                                    End Using

                                    crs.Read(Buffer, 0, Buffer.Length)
                                End Using
                            End Using

                        End If
                    End Using
                    End If
                    If Buffer.Length > 0 Then
                        _CData = GetObject(Buffer)
                        If _CData IsNot Nothing Then
                            ' Once the record is more than 9 minutes old it is saved again, which
                            ' stamps a new CookieCreated and pushes the expiry forward. Example:
                            ' created 12:00 and read at 12:10 gives 12:09 - 12:10 = -60 s, so Save
                            ' runs.
                            Dim t As TimeSpan = _CData.CookieCreated.AddMinutes(9).Subtract(Date.Now)
                            If t.TotalSeconds < 0 Then
                                Save()
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
             

    End Sub

    ''' <summary>
    ''' A new random IV is generated on every call, so two saves of the same record produce
    ''' different cookie values.
    ''' </summary>
    Public Function Save() As Boolean
        If _CData Is Nothing Then
            _CData = New CookieData(_LCID)
        End If
        Dim Buffer As Byte() = GetBytes()
        If Buffer.Length > 0 Then
            Using MS As New MemoryStream()
              
                Using Rijndael = New RijndaelManaged
                    Rijndael.Key = EncodingPass
                    Rijndael.GenerateIV()
                    ' The IV is written unencrypted ahead of the ciphertext, and Load reads it
                    ' back from the same offset.
                    MS.Write(Rijndael.IV, 0, Rijndael.IV.Length)
                    Using crs As New CryptoStream(MS, Rijndael.CreateEncryptor(),
                                                  CryptoStreamMode.Write)
                        crs.Write(Buffer, 0, Buffer.Length)
                    End Using
                End Using
                MS.Flush()
                ' The CryptoStream's End Using above must come before ToArray so that the final
                ' padded block has been written to MS.
                Dim Body As Byte() = MS.ToArray
                ' The MAC is computed over the whole body (IV plus ciphertext), which is exactly
                ' what IsAuthentic recomputes.
                Dim Mac As Byte() = ComputeMac(Body, Body.Length)
                ReDim Buffer(Body.Length + Mac.Length - 1)
                Array.Copy(Body, 0, Buffer, 0, Body.Length)
                Array.Copy(Mac, 0, Buffer, Body.Length, Mac.Length)
                ' An incoming cookie object is reused when present; either way it is added to the
                ' response with path "/".
                Dim newCMdata As HttpCookie = _Context.Request.Cookies.Get(Session_Cookie_Name)

                If newCMdata Is Nothing Then
                    newCMdata = New HttpCookie(Session_Cookie_Name)
                End If
                ' A CookieLiveTime of 1 selects the long-lived expiry; any other value gives ten
                ' minutes from now, renewed by each Save.
                If _CData.CookieLiveTime = 1 Then
                    newCMdata.Expires = DateTime.Now.AddYears(CookieTimeOutMinute)
                Else
                    newCMdata.Expires = DateTime.Now.AddMinutes(10)
                End If

                newCMdata.Value = Convert.ToBase64String(Buffer)
                With newCMdata
                    .Path = "/"
                    _Context.Response.Cookies.Add(newCMdata)
                End With

            End Using


        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Derives a separate key by HMACing a fixed label with the encryption key, so encryption and
    ''' MAC do not share a key.
    ''' </summary>
    Private Shared Function DeriveMacKey() As Byte()
        Using H As New HMACSHA256(EncodingPass)
            Return H.ComputeHash(Text.Encoding.UTF8.GetBytes("CookieRealData.Mac"))
        End Using
    End Function

    Private Shared Function ComputeMac(ByVal Data() As Byte, ByVal Count As Integer) As Byte()
        Using H As New HMACSHA256(MacKey)
            Return H.ComputeHash(Data, 0, Count)
        End Using
    End Function

    ''' <summary>
    ''' Rejects anything no longer than MAC plus IV. The comparison ORs together the XOR of every
    ''' byte pair and never exits early, so its running time does not depend on where a mismatch
    ''' lies.
    ''' </summary>
    Private Shared Function IsAuthentic(ByVal Raw() As Byte) As Boolean
        If Raw Is Nothing OrElse Raw.Length <= MacLength + IVLength Then
            Return False
        End If
        Dim Expected As Byte() = ComputeMac(Raw, Raw.Length - MacLength)
        Dim Diff As Integer = 0
        For i As Integer = 0 To MacLength - 1
            Diff = Diff Or (Expected(i) Xor Raw(Raw.Length - MacLength + i))
        Next
        Return Diff = 0
    End Function

    ''' <summary>
    ''' Fields are written in the order GetObject reads them: a length-prefixed UTF-8 user ID,
    ''' CookieCreated as Int64, then two Int32 values.
    ''' </summary>
    Private Function GetBytes() As Byte()
        Dim Ret(-1) As Byte
        If Data IsNot Nothing Then
            Using MS As New MemoryStream
                Try
                    ' Every serialization restamps the creation time, which is what Load's
                    ' 9-minute check measures.
                    _CData.CookieCreated = Date.Now
                    ' leaveOpen True keeps MS usable after the writer is disposed; a Nothing
                    ' UserID is written as an empty string.
                    Using Writer As New BinaryWriter(MS, Text.Encoding.UTF8, True)
                        Writer.Write(If(_CData.UserID, ""))
                        Writer.Write(_CData.CookieCreated.ToBinary)
                        Writer.Write(_CData.CookieLiveTime)
                        Writer.Write(_CData.LanguageID)
                    End Using
                Catch
                End Try
                MS.Flush()
                Ret = MS.ToArray
                MS.Close()
            End Using
        End If

        Return Ret
    End Function


    ''' <summary>
    ''' Reads the fields in GetBytes' order. A truncated or malformed buffer makes a Read throw and
    ''' yields a default record instead of a partly filled one.
    ''' </summary>
    Private Function GetObject(ByVal Data() As Byte) As CookieData
        Dim ret As CookieData = Nothing
        If Data IsNot Nothing AndAlso Data.Length > 0 Then
            Using MS As New MemoryStream(Data)
                Try
                    Using Reader As New BinaryReader(MS, Text.Encoding.UTF8, True)
                        ret = New CookieData(_LCID)
                        ret.UserID = Reader.ReadString()
                        ret.CookieCreated = Date.FromBinary(Reader.ReadInt64())
                        ret.CookieLiveTime = Reader.ReadInt32()
                        ret.LanguageID = Reader.ReadInt32()
                    End Using
                Catch
                    ret = New CookieData(_LCID)
                End Try
                MS.Close()
            End Using
        End If
        Return ret
    End Function
End Class
End Namespace
