''' <summary>
''' Declares the per-session state contract: session identifiers, logon credentials and IDs, request
''' host, a token wait value, an LCID, and a request-aware Clear.
''' </summary>
Friend Interface IWebSessionItem
    Sub Clear(ByVal httpRequest As System.Web.HttpRequest)
    ReadOnly Property SessionID() As String
    Property LogonDomain() As String
    Property LogonPassword() As String
    Property LogonUser() As String
    Property LogonUserID() As Integer
    Property LogonSetupID() As Guid
    Property RequestHost() As String
    Property InternalSessionID() As String
    Property WaitForToken() As Integer
    Property LCID() As Integer
End Interface
