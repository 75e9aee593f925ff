''' <summary>
''' Replaces placeholder tokens such as %USERID% in a line of text with values from a
''' TerminalData.TerminalUser. SetArgsData drives one instance through GetToken, ReplaceToken,
''' GetResult and MoveToNext. That instance keeps the working text in stringbuffer, the scan
''' position in tokenpos and the token last found in currenttoken. ParseToken looks for a pair of %
''' delimiters from tokenpos onward, upper-cases the enclosed text and accepts it only if IsToken
''' knows the name. Matching is therefore case-insensitive, and unknown %...% text stays in the
''' output unchanged.
''' </summary>
Friend Class UserDataArgsTokenizer

    Private delimiter As String = "%"

    Private tokenpos As Integer = 0
    Private currenttoken As String = ""
    Private stringbuffer As String = ""

    ''' <summary>
    ''' Returns Line unchanged when User is Nothing or Line is empty. Tokens are replaced left to
    ''' right, so "-u %userid%" with an ID of 7 becomes "-u 7".
    ''' </summary>
    Public Shared Function SetArgsData(ByVal Line As String, ByVal User As TerminalData.TerminalUser)
        Dim TermLine As String = Line
        If User Is Nothing OrElse String.IsNullOrEmpty(Line) Then Return TermLine

        Dim UDT As New UserDataArgsTokenizer()
        Dim token As String = UDT.GetToken(Line)

        While token IsNot Nothing
            Select Case token
                Case "%USERNAME%"
                    UDT.ReplaceToken(User.NumberUser)
                Case "%USERNANDYEARNUMBER%"
                    UDT.ReplaceToken(User.NameNumberUser)
                Case "%USERID%"
                    UDT.ReplaceToken(User.ID.ToString)
                Case "%USEREMAIL%"
                    UDT.ReplaceToken(User.Email.ToString)
                Case "%USERATTRIBUTE01%"
                    UDT.ReplaceToken(User.UserDef01Integer.ToString)
                Case "%USERATTRIBUTE02%"
                    UDT.ReplaceToken(User.UserDef02Integer.ToString)
                Case "%USERATTRIBUTE03%"
                    UDT.ReplaceToken(User.UserDef03Integer.ToString)
                Case "%USERATTRIBUTE04%"
                    UDT.ReplaceToken(User.UserDef04Integer.ToString)
                Case "%USERBIGNUM01%"
                    UDT.ReplaceToken(User.UserDef01String)
                Case "%USERBIGNUM02%"
                    UDT.ReplaceToken(User.UserDef02String)
                Case "%USERBIGNUM03%"
                    UDT.ReplaceToken(User.UserDef03String)
                Case "%USERBIGNUM04%"
                    UDT.ReplaceToken(User.UserDef04String)
                ' IsToken accepts exactly the names listed above, so this branch runs only if the
                ' two lists differ; the token is then removed from the text.
                Case Else
                    UDT.ReplaceToken("")

            End Select
            TermLine = UDT.GetResult
            ' Scanning resumes at tokenpos, which now marks the end of the inserted value,
            ' so that value is not scanned again.
            token = UDT.MoveToNext

        End While

        Return TermLine

    End Function

    Public Sub SetPosition(ByVal NewPos As Integer)
        tokenpos = NewPos
    End Sub

    ''' <summary>
    ''' Swaps the token at tokenpos for ReplaceText and moves tokenpos past it. It returns False and
    ''' leaves the text alone when no token is current, as after ParseToken found nothing.
    ''' </summary>
    Public Function ReplaceToken(ByVal ReplaceText As String) As Boolean

        If Not String.IsNullOrEmpty(currenttoken) Then
            stringbuffer = stringbuffer.Remove(tokenpos, currenttoken.Length)
            stringbuffer = stringbuffer.Insert(tokenpos, ReplaceText)
            tokenpos += ReplaceText.Length
            Return True

        End If
        Return False

    End Function


    ''' <summary>
    ''' Starts a scan of a new line. tokenpos is not reset here, so a reused instance scans from its
    ''' old position unless SetPosition(0) is called first.
    ''' </summary>
    Public Function GetToken(ByVal line As String) As String

        stringbuffer = line
        currenttoken = Nothing
        Return ParseToken()

    End Function

    Public Function GetResult() As String
        Return stringbuffer
    End Function

    Public Function MoveToNext() As String
        Return ParseToken()
    End Function

    Public Function ParseToken() As String

        Dim token1 As Integer
        Dim token2 As Integer

        While Not String.IsNullOrEmpty(stringbuffer)

            ' Worked case: in "50% %USERID%" the first pair spans "% %", which IsToken rejects.
            ' tokenpos then moves to 3, so the % at 4 opens "%USERID%".
            token1 = stringbuffer.IndexOf(delimiter, tokenpos, StringComparison.InvariantCultureIgnoreCase)
            If token1 >= 0 Then
                token2 = stringbuffer.IndexOf(delimiter, token1 + 1, StringComparison.InvariantCultureIgnoreCase)
                If token2 >= 0 Then
                    If token2 - token1 > 0 Then
                        Dim tmptoken As String = stringbuffer.Substring(token1, token2 - token1 + 1).ToUpper
                        If IsToken(tmptoken) Then
                            currenttoken = tmptoken
                            tokenpos = token1
                            Return tmptoken
                        Else
                            ' Advancing by one, not past token2, lets a closing % serve as the
                            ' opening % of the next candidate.
                            tokenpos = token1 + 1
                        End If
                    Else
                        Exit While
                    End If
                Else
                    ' No closing delimiter remains after token1, so the rest of the text holds no
                    ' token.
                    Exit While
                End If
            Else
                Exit While
            End If

        End While

        ' Clearing currenttoken makes a later ReplaceToken call return False.
        currenttoken = Nothing
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns a Boolean as Object. ParseToken upper-cases each candidate before calling this, so
    ''' only the upper-case spellings need listing.
    ''' </summary>
    Private Function IsToken(ByVal TestToken As String)

        If Not String.IsNullOrEmpty(TestToken) Then
            Select Case TestToken
                Case "%USERNAME%"
                Case "%USERNANDYEARNUMBER%"
                Case "%USERID%"
                Case "%USEREMAIL%"
                Case "%USERATTRIBUTE01%"
                Case "%USERATTRIBUTE02%"
                Case "%USERATTRIBUTE03%"
                Case "%USERATTRIBUTE04%"
                Case "%USERBIGNUM01%"
                Case "%USERBIGNUM02%"
                Case "%USERBIGNUM03%"
                Case "%USERBIGNUM04%"
                Case Else
                    Return False

            End Select

            Return True

        End If
        Return False

    End Function


End Class

''' <summary>
''' The token of a start program's arguments that takes the id of the access entry (ServiceItem).
''' </summary>
Friend NotInheritable Class UserDataArgsTokenizerSAAS
    ''' <summary>
    ''' %SAASID% is not among the names IsToken accepts, so SetArgsData leaves it in the text
    ''' untouched.
    ''' </summary>
    Friend Const cSaaSIDInCall As String = "%SAASID%"
End Class
