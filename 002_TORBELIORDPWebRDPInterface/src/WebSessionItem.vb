' Holds the state of one web session: its ASP.NET session ID, logon credentials and IDs, the
' request host, a token wait value and a display-language LCID. The constructor copies the session
' ID and picks the LCID from the browser's Accept-Language list, accepting only 1031 or 1033 and
' otherwise keeping the thread's UI culture LCID. The other values are plain fields set through
' the properties. WebSessionManager stores items keyed by SessionID and refreshes RequestHost on
' each lookup. Clear wipes the logon data but keeps SessionID and LCID.
Imports System.Web.SessionState
Imports TORBELIO.RDPWeb.RDPInterface.Pages

Friend Class WebSessionItem
    Implements IWebSessionItem, IDisposable


    Private _SessionID As String, _RequestHost As String
    Private _LogonUsername As String, _LogonDomain As String, _LogonPassword As String, _LogonUserID As Integer
    Private _InternalSessionID As String, _LogonSetupID As Guid, _WaitForToken As Integer
    ''' <summary>
    ''' The 1033 initializer never survives, as the only constructor replaces it with
    ''' GetCurrentLcid's result.
    ''' </summary>
    Private _LCID As Integer = 1033

    ''' <summary>
    ''' Both arguments are dereferenced, so neither may be Nothing.
    ''' </summary>
    Public Sub New(sessionState As HttpSessionState, httpRequest As System.Web.HttpRequest)
        _SessionID = sessionState.SessionID
        _LCID = GetCurrentLcid(httpRequest)
    End Sub

    ''' <summary>
    ''' Returns the LCID of the highest-weighted browser language whose specific culture is 1031 or
    ''' 1033, else the current thread's UI culture LCID.
    ''' </summary>
    Private Function GetCurrentLcid(httpRequest As System.Web.HttpRequest) As Integer
        'REM read http user language

        Dim currentLcid As Integer = System.Threading.Thread.CurrentThread.CurrentUICulture.LCID  'default: thread current LCID

        If (httpRequest.UserLanguages Is Nothing OrElse httpRequest.UserLanguages.Length <= 0) = False Then
            ' Keys are 1 minus the q weight, so higher weights sort first and an unweighted entry
            ' (implicitly q=1) gets key 0; for "de-DE", "en;q=0.8", "fr;q=0.5" the order is de-DE,
            ' en, fr.
            Dim ordered As New SortedList(Of Double, String)

            For Each l In httpRequest.UserLanguages
                Dim chunks() As String = l.Split(";"c)

                If chunks.Length = 1 Then
                    ' Only the first unweighted language is kept; later ones would collide on key
                    ' 0 and are dropped.
                    If ordered.ContainsKey(0) = False Then
                        ordered.Add(0, chunks(0))
                    End If
                Else
                    ' Only the text after the first semicolon is read as the weight; any further
                    ' parameters are ignored.
                    Dim q As Double = 0.0R
                    ' An entry whose weight does not parse is skipped entirely. The weight is
                    ' parsed with the invariant culture, so the dot is the decimal separator.
                    If Double.TryParse(chunks(1).Replace("q=", ""), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, q) = True Then
                        ' Equal weights collide here, so the earlier entry wins; an explicit q=1
                        ' also collides with an unweighted entry.
                        If ordered.ContainsKey(1 - q) = False Then
                            ordered.Add(1 - q, chunks(0))
                        End If
                    End If
                End If
            Next

            For Each l In ordered.Values
                ' A neutral name such as "en" becomes its specific culture, so it can still
                ' match. A name the framework does not know is passed over.
                Dim ci As System.Globalization.CultureInfo = Nothing
                Try
                    ci = System.Globalization.CultureInfo.CreateSpecificCulture(l)
                Catch ex As System.Globalization.CultureNotFoundException
                    ci = Nothing
                End Try
                If ci IsNot Nothing Then
                    Dim t = ci.LCID
                    ' Stops at the first culture in weight order that is 1031 or 1033; any other
                    ' LCID leaves currentLcid unchanged and the loop continues. With "fr-FR",
                    ' "en;q=0.8" the French entry is skipped and "en", made specific as en-US,
                    ' yields 1033.
                    Select Case t
                        Case 1031
                            currentLcid = ci.LCID
                            Exit For
                        Case 1033
                            currentLcid = ci.LCID
                            Exit For
                        Case Else

                    End Select
                    ci = Nothing
                End If
            Next
        End If
        Return currentLcid
    End Function

    ''' <summary>
    ''' WebSessionManager.AddSession uses this value as the dictionary key; it is fixed by the
    ''' constructor.
    ''' </summary>
    Public ReadOnly Property SessionID() As String _
    Implements IWebSessionItem.SessionID
        Get
            Return _SessionID
        End Get
    End Property

    ''' <summary>
    ''' WebSessionManager.GetSession overwrites this with the request URL's DnsSafeHost on every
    ''' successful lookup.
    ''' </summary>
    Public Property RequestHost() As String Implements IWebSessionItem.RequestHost
        Get
            Return _RequestHost
        End Get
        Set(value As String)
            _RequestHost = value
        End Set
    End Property

    Public Property LogonUser() As String Implements IWebSessionItem.LogonUser
        Get
            Return _LogonUsername
        End Get
        Set(ByVal value As String)
            _LogonUsername = value
        End Set
    End Property

    Public Property LogonDomain() As String Implements IWebSessionItem.LogonDomain
        Get
            Return _LogonDomain
        End Get
        Set(ByVal value As String)
            _LogonDomain = value
        End Set
    End Property

    Public Property LogonPassword() As String Implements IWebSessionItem.LogonPassword
        Get
            Return _LogonPassword
        End Get
        Set(ByVal value As String)
            _LogonPassword = value
        End Set
    End Property

    Public Property LogonUserID() As Integer Implements IWebSessionItem.LogonUserID
        Get
            Return _LogonUserID
        End Get
        Set(ByVal value As Integer)
            _LogonUserID = value
        End Set
    End Property

    Public Property InternalSessionID As String Implements IWebSessionItem.InternalSessionID
        Get
            Return _InternalSessionID
        End Get
        Set(value As String)
            _InternalSessionID = value
        End Set
    End Property

    Public Property LogonSetupID() As Guid Implements IWebSessionItem.LogonSetupID
        Get
            Return _LogonSetupID
        End Get
        Set(value As Guid)
            _LogonSetupID = value
        End Set
    End Property

    Public Property WaitForToken As Integer Implements IWebSessionItem.WaitForToken
        Get
            Return _WaitForToken
        End Get
        Set(value As Integer)
            _WaitForToken = value
        End Set
    End Property

    Public Property LCID() As Integer Implements IWebSessionItem.LCID
        Get
            Return _LCID
        End Get
        Set(value As Integer)
            _LCID = value
        End Set
    End Property

    ''' <summary>
    ''' Resets logon, host, token and internal IDs to empty strings, zero and Guid.Empty, leaving
    ''' SessionID and LCID so the session keeps its key and language.
    ''' </summary>
    Public Sub Clear(ByVal httpRequest As System.Web.HttpRequest) Implements IWebSessionItem.Clear

        _LogonUserID = 0
        _LogonPassword = ""
        _LogonDomain = ""
        _LogonUsername = ""
        _RequestHost = ""
        _WaitForToken = 0
        _InternalSessionID = ""
        _LogonSetupID = Guid.Empty
    End Sub

#Region "IDisposable-Implementation"
    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

#End Region

End Class
