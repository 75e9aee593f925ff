''' <summary>
''' some RDP client have problem with the key event. this Class give correct key event
''' </summary>
Friend Class BrowserKeyMapper

    ''' <summary>
    ''' Down is 1, and Up and Press follow as 2 and 3. Only Press changes what GetKeyPrivateValue
    ''' returns; Down and Up give an empty array.
    ''' </summary>
    Public Enum EventTypes
        Down = 1
        Up
        Press
    End Enum

    ''' <summary>
    ''' Get Browser and RDP Client key compatibility value
    ''' </summary>
    Friend Shared Function GetKeyPrivateValue(ByVal EventType As EventTypes, ByVal BrowserType As GlobalFunc.BrowserTypes, ByVal KeyData As Integer) As Keypressseqs()
        ' The list starts empty, so a browser, key or event type with no matching case returns a
        ' zero-length array rather than Nothing.
        Dim pt As New List(Of Keypressseqs)
        If EventType = EventTypes.Press Then
            Select Case BrowserType
                Case GlobalFunc.BrowserTypes.FireFox
                    Select Case KeyData
                        ' For Firefox, each pair of codes is replaced by one full press of a
                        ' single key, down then up. Codes outside these three pairs give no
                        ' events.
                        Case 220, 252
                            pt.Add(New Keypressseqs With {.Key = 186, .IsDown = True})
                            pt.Add(New Keypressseqs With {.Key = 186, .IsDown = False})
                        Case 214, 246
                            pt.Add(New Keypressseqs With {.Key = 192, .IsDown = True})
                            pt.Add(New Keypressseqs With {.Key = 192, .IsDown = False})
                        Case 196, 228
                            pt.Add(New Keypressseqs With {.Key = 222, .IsDown = True})
                            pt.Add(New Keypressseqs With {.Key = 222, .IsDown = False})
                    End Select
                Case GlobalFunc.BrowserTypes.ClientBrowser, GlobalFunc.BrowserTypes.WebViewController, GlobalFunc.BrowserTypes.WindowAppBrowser, GlobalFunc.BrowserTypes.MobileAppBrowser
                    Select Case KeyData
                        ' Codes 13 and below produce nothing here. That is the range GetKeyValue
                        ' returns unchanged for these browsers, so each code is handled by only
                        ' one of the two methods.
                        Case Is <= 13
                        Case Else
                            ' Codes above 13 are expanded into a key sequence by GetAscIIValue,
                            ' which replaces the empty list.
                            pt = GetAscIIValue(KeyData)
                    End Select
            End Select
        Else

        End If
        Return pt.ToArray
    End Function
    ''' <summary>
    ''' One step of a key sequence. The array is built in the order the steps are meant to happen,
    ''' so the order of down and up entries matters.
    ''' </summary>
    Friend Structure Keypressseqs
        ''' <summary>
        ''' Key value
        ''' </summary>
        Public Key As Integer
        ''' <summary>
        ''' 1 = down , 0 = up
        ''' </summary>
        Public IsDown As Boolean
    End Structure

    Friend Shared Function GetAscIIValue(ByVal KeyData As Integer) As List(Of Keypressseqs)
        Dim pt As New List(Of Keypressseqs)
        ' Uppercase letters 65 to 90 are wrapped in a down and an up of key 16, so 72 gives 16
        ' down, 72 down, 72 up, 16 up.
        If KeyData >= 65 AndAlso KeyData < 91 Then
            pt.Add(New Keypressseqs With {.Key = 16, .IsDown = True})
            pt.Add(New Keypressseqs With {.Key = KeyData, .IsDown = True})
            pt.Add(New Keypressseqs With {.Key = KeyData, .IsDown = False})
            pt.Add(New Keypressseqs With {.Key = 16, .IsDown = False})
        ElseIf KeyData >= 97 AndAlso KeyData < 123 Then
            ' Lowercase letters 97 to 122 are moved down by 32 and sent without key 16, so 104
            ' becomes a press and release of 72.
            pt.Add(New Keypressseqs With {.Key = KeyData - 32, .IsDown = True})
            pt.Add(New Keypressseqs With {.Key = KeyData - 32, .IsDown = False})
        Else
            Select Case KeyData
                ' 8364 is remapped to 128 before being typed as digits.
                Case 8364
                    KeyData = 128
            End Select

            Dim keydatatxt As String = KeyData.ToString
            If Not String.IsNullOrEmpty(keydatatxt) Then

                ' Any other code is typed as its decimal digits while key 18 is held down. The
                ' release after the loop pairs with this press.
                pt.Add(New Keypressseqs With {.Key = 18, .IsDown = True})
                ' Codes shorter than four digits are left-padded with zeros. Longer codes such as
                ' 12345 are sent whole, with all five digits.
                If keydatatxt.Length < 4 Then
                    keydatatxt = "0000".Substring(0, 4 - keydatatxt.Length) + keydatatxt
                End If
                For Each c As Char In keydatatxt
                    ' Each digit d becomes a press and release of key 96 plus d. For 233 the text
                    ' is 0233, giving 18 down, then 96, 98, 99, 99, then 18 up.
                    Select Case Val(c)
                        Case 0
                            pt.Add(New Keypressseqs With {.Key = 96, .IsDown = True})
                            pt.Add(New Keypressseqs With {.Key = 96, .IsDown = False})
                        Case 1
                            pt.Add(New Keypressseqs With {.Key = 97, .IsDown = True})
                            pt.Add(New Keypressseqs With {.Key = 97, .IsDown = False})
                        Case 2
                            pt.Add(New Keypressseqs With {.Key = 98, .IsDown = True})
                            pt.Add(New Keypressseqs With {.Key = 98, .IsDown = False})
                        Case 3
                            pt.Add(New Keypressseqs With {.Key = 99, .IsDown = True})
                            pt.Add(New Keypressseqs With {.Key = 99, .IsDown = False})
                        Case 4
                            pt.Add(New Keypressseqs With {.Key = 100, .IsDown = True})
                            pt.Add(New Keypressseqs With {.Key = 100, .IsDown = False})
                        Case 5
                            pt.Add(New Keypressseqs With {.Key = 101, .IsDown = True})
                            pt.Add(New Keypressseqs With {.Key = 101, .IsDown = False})
                        Case 6
                            pt.Add(New Keypressseqs With {.Key = 102, .IsDown = True})
                            pt.Add(New Keypressseqs With {.Key = 102, .IsDown = False})
                        Case 7
                            pt.Add(New Keypressseqs With {.Key = 103, .IsDown = True})
                            pt.Add(New Keypressseqs With {.Key = 103, .IsDown = False})
                        Case 8
                            pt.Add(New Keypressseqs With {.Key = 104, .IsDown = True})
                            pt.Add(New Keypressseqs With {.Key = 104, .IsDown = False})
                        Case 9
                            pt.Add(New Keypressseqs With {.Key = 105, .IsDown = True})
                            pt.Add(New Keypressseqs With {.Key = 105, .IsDown = False})
                    End Select
                Next
                pt.Add(New Keypressseqs With {.Key = 18, .IsDown = False})
            End If
        End If

        Return pt
    End Function

    ''' <summary>
    ''' Returns a single key code for the given browser, or -1 for codes this method does not map.
    ''' </summary>
    Friend Shared Function GetKeyValue(ByVal BrowserType As GlobalFunc.BrowserTypes, ByVal KeyData As Integer) As Integer
        Select Case BrowserType
            Case GlobalFunc.BrowserTypes.FireFox
                ' Firefox codes in this list are swapped for another code. All other Firefox codes
                ' are returned unchanged.
                Select Case KeyData
                    Case 60
                        KeyData = 226
                    Case 63
                        KeyData = 219
                    Case 160
                        KeyData = 220
                    Case 173
                        KeyData = 189
                    Case 163
                        KeyData = 191
                    Case 171
                        KeyData = 187
                    Case 192
                        KeyData = 221
                End Select
                Return KeyData
            Case GlobalFunc.BrowserTypes.ClientBrowser, GlobalFunc.BrowserTypes.WebViewController, GlobalFunc.BrowserTypes.WindowAppBrowser, GlobalFunc.BrowserTypes.MobileAppBrowser
                Select Case KeyData
                    ' For these browsers only codes 0 to 13 pass through. Anything higher yields
                    ' -1; those are the codes GetKeyPrivateValue expands on a Press event.
                    Case 0 To 13
                        Return KeyData
                    Case Else
                        Return -1
                End Select
            ' Any other browser type gets the code back unchanged.
            Case Else
                Return KeyData
        End Select
    End Function
End Class
