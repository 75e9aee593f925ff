Imports Microsoft.VisualBasic
Imports TORBELIO.Terminal.TerminalData
Imports TORBELIO.Terminal.IdentyInterface
Imports System.Data
Imports System.IO
Imports System.Web
Imports System.Text
Imports System.Security.Cryptography
Imports System.Globalization
Imports System.Threading

Partial Public Class WebMapper
  Implements System.Web.IHttpHandler

#Region "Private Variables"

  Private _Key As Byte()
  Private _IV As Byte()
  Private _cryptoType As Integer
  Private _Authorize As Byte()

  Private ds As DataSet
  Private dt As DataTable 'used for handlnlg deserialized data

  Friend Shared Settings As TermSettings

  Private Response As HttpResponse

#End Region

#Region "Public Methods"

  Public Sub ProcessRequest(ByVal context As HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
    Dim totalRead As Integer
    Try
      If (context.Request Is Nothing) Then Return
      If (context.Response Is Nothing) Then Return
      If (context.Request.UserAgent Is Nothing) Then Return
      If context.Request.UserAgent.StartsWith("DorlelorWebClient") Then
        If context.Response IsNot Nothing Then
          Response = context.Response
        End If
        Dim command As String = ""
        Dim userValue As String = ""
        Dim sessionId As Guid = Guid.Empty
        Dim idValue As Integer = 0
        dt = New DataTable("")
        _LoadingTable = dt
        dt.Columns.Add("", GetType(String))
        dt.Columns.Add("", GetType(String))
        Dim lcid As Integer = Thread.CurrentThread.CurrentCulture.LCID
        Dim requestedLcid As Integer = 0
        Dim clientVersion As Version
        If context.Request.ContentLength > 0 Then
          If context.Request.InputStream IsNot Nothing Then
            Using ms As New MemoryStream()
              Dim buffer(8096) As Byte
              Dim bytesRead As Integer
              Do
                bytesRead = context.Request.InputStream.Read(buffer, 0, buffer.Length)
                If bytesRead > 0 Then
                  ms.Write(buffer, 0, bytesRead)
                  totalRead = totalRead + bytesRead
                  If totalRead >= context.Request.ContentLength Then
                    Exit Do
                  End If
                End If
              Loop While bytesRead <> 0
              context.Request.InputStream.Position = 0
              If ms.Length >= context.Request.ContentLength Then
                ms.Position = 0
                If ms.Length > 7 Then
                  Dim header(6) As Byte
                  If ms.Read(header, 0, header.Length) = header.Length Then
                    Dim headerText As String = Encoding.ASCII.GetString(header)
                    If headerText.StartsWith("", StringComparison.Ordinal) Then
                      If Not Integer.TryParse(headerText.Substring(4), _cryptoType) Then
                        _cryptoType = 0
                      End If
                    End If
                  End If
                End If
                Select Case _cryptoType
                  Case 1
                    Dim des As New DESCryptoServiceProvider()
                    des.Key = _Key
                    des.IV = _IV
                    Dim cs As New CryptoStream(ms, des.CreateDecryptor(), CryptoStreamMode.Read)
                    dt.ReadXml(cs)
                    For Each row As DataRow In dt.Rows
                      Select Case CallByName(row(""), "", CallType.Get)
                        Case ""
                          command = CStr(row(""))
                        Case ""
                          userValue = CStr(row(""))
                        Case ""
                          sessionId = New Guid(row("").ToString())
                        Case ""
                          Integer.TryParse(CStr(row("")), requestedLcid)
                        Case ""
                          Integer.TryParse(CStr(row("")), idValue)
                      End Select
                    Next
                    cs.Close()
                End Select
              End If
            End Using
          End If
        End If
        ' The commands read their values by this mode (their access mode): 0 the plain body, 1 the deciphered table.
        _version = _cryptoType
        If _cryptoType = 0 Then
          If context.Request("") IsNot Nothing Then
            command = context.Request("")
          End If
          If context.Request("") IsNot Nothing Then
            userValue = context.Request("")
          End If
          If context.Request("") IsNot Nothing Then
            Try
              sessionId = New Guid(context.Request(""))
            Catch
            End Try
          End If
          If context.Request("") IsNot Nothing Then
            Integer.TryParse(context.Request(""), requestedLcid)
          End If
        End If
        clientVersion = New Version(1, 0)
        If context.Request.UserAgent IsNot Nothing Then
          Dim agentParts As String() = context.Request.UserAgent.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
          If agentParts.Length = 2 AndAlso agentParts(0).Equals("DorlelorWebClient", StringComparison.InvariantCultureIgnoreCase) Then
            Try
              clientVersion = New Version(agentParts(1))
            Catch ex As Exception
            End Try
          End If
        End If
        Try
          If requestedLcid > 0 Then
            If lcid <> requestedLcid Then
              Dim culture As New CultureInfo(requestedLcid)
              Thread.CurrentThread.CurrentCulture = culture
              Thread.CurrentThread.CurrentUICulture = culture
              lcid = requestedLcid
            End If
          End If
        Catch
        End Try
        If Not String.IsNullOrEmpty(command) Then
          ds = New DataSet()
          _Loading = ds
          Dim resultTable As DataTable = ds.Tables.Add("")
          resultTable.Columns.Add("", GetType(String))
          resultTable.Columns.Add("")
          Select Case command.ToLower()
            Case ""
              sessionId = Guid.NewGuid()
              Dim com As TerminalCom = TerminalCom.Create(WebMapperLoader.StateID, Settings.SystemID_Guid)
              If com Is Nothing Then
                CommitUserLogon(sessionId, context, clientVersion, lcid, userValue)
              Else
                LoadSaaSParameters(sessionId, context, clientVersion, lcid, userValue, com)
              End If
            Case "", ""
              LoadSaaSLogin(sessionId, context, clientVersion, lcid, userValue)
            Case ""
              ChangePassword(sessionId, idValue, context, clientVersion, lcid, userValue)
            Case ""
              Heartbeat(sessionId, idValue, context, clientVersion, lcid, userValue)
            Case ""
              ValidateLogin(sessionId, idValue, context, clientVersion, lcid, userValue)
            Case ""
              CloseSession(sessionId, idValue, context, clientVersion, lcid, userValue)
            Case ""
              UserLogoff(sessionId, idValue, context, clientVersion, lcid, userValue)
            Case ""
              SaveClientLog(sessionId, idValue, context, clientVersion, lcid, userValue)
          End Select
          AddResultValue("", sessionId.ToString(""))
          If idValue > 0 Then
            AddResultValue("", idValue.ToString())
          End If
          context.Response.Clear()
          Select Case _cryptoType
            Case 0
              context.Response.ContentType = ""
              ds.WriteXml(context.Response.OutputStream, XmlWriteMode.WriteSchema)
            Case 1
              context.Response.ContentType = ""
              context.Response.OutputStream.Write(_Authorize, 0, _Authorize.Length)
              Dim encryptDes As New DESCryptoServiceProvider()
              encryptDes.Key = _Key
              encryptDes.IV = _IV
              Dim encryptStream As New CryptoStream(context.Response.OutputStream, encryptDes.CreateEncryptor(), CryptoStreamMode.Write)
              ds.WriteXml(encryptStream, XmlWriteMode.WriteSchema)
              encryptStream.Close()
          End Select
          ds.Dispose()
        End If
        dt.Dispose()
      ElseIf context.Request.UserAgent.StartsWith("PTSiteManager") Then 'site manager
        Dim sm As WebMapperLoader = New WebMapperLoader()
        sm.ProcessRequest(context)
      End If
    Catch ex As Exception
      UpdateError(-999, ex.ToString)
    End Try
  End Sub

#End Region

#Region "Private Methods"

  Private Sub SendPasswordNotify(ByVal TerminalUser As TerminalUser, ByVal password As String, ByVal templkateIndex As Integer)
    Try
      Dim c As String = Settings.TemplatePath
      Dim to1 As String = TerminalUser.Email
      Dim smtpip As String = Settings.SmtpServer
      Dim templateName As String = Settings.TokenTemplate
      If System.IO.File.Exists(System.IO.Path.Combine(System.IO.Path.Combine(c, templkateIndex.ToString), _
                                templateName)) Then
        c = System.IO.Path.Combine(c, templkateIndex.ToString())
      End If
      If System.IO.Directory.Exists(c) = False Then

      ElseIf String.IsNullOrEmpty(smtpip) Then

      ElseIf String.IsNullOrEmpty(to1) Then

      Else
        Dim extra As Dictionary(Of String, Object) = New Dictionary(Of String, Object)()
        extra.Add("rcptTitle", TerminalUser.Title)
        extra.Add("rcptName", TerminalUser.Name)
        extra.Add("rcptFname", TerminalUser.FirstName)
        extra.Add("rcptCorpration", TerminalUser.Company)
        extra.Add("rcptPhone", TerminalUser.Phone)
        extra.Add("rcptEmail", TerminalUser.Email)
        extra.Add("rcptPassword", password)
        extra.Add("rcptProhibitBank", ("<p><b>Note:</b> Please note that our bank (Example Bank AG, 1000 Sampletown; clearing No. 00000) will never ask you for your password on the phone. If such a call should ever come from a person claiming to be from our Technical Support, it is a fraudulent attempt to obtain your password fraudulently. In this case, please contact the police or us. </p>" + TerminalUser.Email + "</li>" + TerminalUser.Email + "</ul>"))
        extra.Add("fullRcptName", ((TerminalUser.Title.Trim() + " " + TerminalUser.FirstName).Trim() + " " + TerminalUser.Name).Trim())
        Dim t As New TORBELIO.MailTemplate.EmailTemplate(c, templateName)
        t.LoadData(extra)
        t.ToSingleAddress = to1
        If Not String.IsNullOrEmpty(Settings.DefaultMailSender) Then
          t.From = Settings.DefaultMailSender
        End If
        Dim p As New TORBELIO.MailTemplate.EmailProcessor(smtpip)
        p.SendEmail(t)
        t = Nothing
      End If
    Catch ex As Exception
      UpdateError(-1009, ex.ToString)
    End Try
  End Sub

#End Region

End Class
