Imports System.Data.SqlTypes
Imports TORBELIO.IAM.ServicePlugin.Interfaces
Imports TORBELIO.Terminal.IdentyInterface
Imports TORBELIO.Terminal.TerminalData
''' <summary>
'''    ConvertData for Webexport
''' </summary>
''' <remarks></remarks>
#Region "Internal Classes and Structures"
''' <summary>
''' maps Datahandler to TerminalDbHandler
''' </summary>
''' <remarks></remarks>
Friend Class DataHandlerMapper
    Implements ITerminalDBHandler
    Implements IDisposable

    ''' <summary>
    ''' Holding Datahandler
    ''' </summary>
    ''' <remarks></remarks>
    Private _Datahandler As TORBELIO.Terminal.TerminalData.DataHandler

    ''' <summary>
    ''' Create new instance
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        _Datahandler = New TORBELIO.Terminal.TerminalData.DataHandler()
    End Sub
    Public Property CommandText() As String Implements ITerminalDBHandler.CommandText
        Get
            Return _Datahandler.CommandText
        End Get
        Set(ByVal value As String)
            _Datahandler.CommandText = value
        End Set
    End Property
    Public Property CommandType() As System.Data.CommandType Implements ITerminalDBHandler.CommandType
        Get
            Return _Datahandler.CommandType
        End Get
        Set(ByVal value As System.Data.CommandType)
            _Datahandler.CommandType = value
        End Set
    End Property

    Public ReadOnly Property Prarameter() As System.Collections.Generic.Dictionary(Of String, Object) Implements ITerminalDBHandler.Prarameter
        Get
            Return _Datahandler.Prarameter
        End Get
    End Property
    ''' <summary>
    ''' executes nonquery
    ''' </summary>
    Public Function ExecuteNonQuery() As Integer Implements ITerminalDBHandler.ExecuteNonQuery
        Return _Datahandler.ExecuteNonQuery()
    End Function
    ''' <summary>
    ''' executes Select
    ''' </summary>
    Public Function ExecuteReader() As DataTable Implements ITerminalDBHandler.ExecuteReader
        Return _Datahandler.ExecuteReader()
    End Function

    ''' <summary>
    ''' executes scalar
    ''' </summary>
    Public Function ExecuteScalar() As Object Implements ITerminalDBHandler.ExecuteScalar
        Return _Datahandler.ExecuteScalar()
    End Function
    ''' <summary>
    ''' checks if dbobject exists
    ''' </summary>
    Public Function DBObjectExists(ByVal ObjectName As String, ByVal ObjectType As String) As Boolean Implements ITerminalDBHandler.DBObjectExists
        Return SQLUpdater.ObjectExists(ObjectName, ObjectType)
    End Function
    'Checks if Dbfieldexists
    ''' <summary>
    ''' checks if dbfield exists
    ''' </summary>
    Public Function DBFieldExists(ByVal TableName As String, ByVal FieldName As String) As Boolean Implements ITerminalDBHandler.DBFieldExists
        Return SQLUpdater.FieldExists(TableName, FieldName)
    End Function

#Region "IDisposable Support "
    ' IDisposable
    Private disposedValue As Boolean
    ''' <summary>
    ''' Disposes object
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then

            If disposing Then
                ' Dispose other managed resources.
                If Not _Datahandler Is Nothing Then
                    _Datahandler.Dispose()
                    _Datahandler = Nothing
                End If
            End If

        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region
End Class

''' <summary>
''' Terminalsql Connection
''' </summary>
''' <remarks></remarks>
Friend Class TermSQLConnection
    ''' <summary>
    ''' holds the Default ConnectionString
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _DefaultConnectionString As String = String.Empty
    ''' <summary>
    ''' holds the Alt Connectionstr
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _AlternateConnectionString As String = String.Empty
    ''' <summary>
    '''     The default Connecttimeout for SQlConnection
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _DBDefaultTimeout As Integer = 5000

    '''  <summary>
    '''     Clears Data
    '''  </summary>
    '''  <remarks></remarks>
    Friend Shared Sub Clear()
        _DBDefaultTimeout = 5
        _AlternateConnectionString = String.Empty
        _DefaultConnectionString = String.Empty
    End Sub
    '''  <summary>
    '''     Read from Settings
    '''  </summary>
    '''  <remarks></remarks>
    Friend Shared Sub Read()
        _DefaultConnectionString = WebMapper.SettingsTerm.DBConnectstring
        _AlternateConnectionString = WebMapper.SettingsTerm.DBConnectstring
        _DBDefaultTimeout = WebMapper.SettingsTerm.DBConnectTimeOut
    End Sub
    Public Shared ReadOnly Property DefaultConnectionString() As String
        Get
            If String.IsNullOrEmpty(_DefaultConnectionString) Then
                Read()
            End If
            Return _DefaultConnectionString
        End Get
    End Property
    Public Shared ReadOnly Property AlternateConnectionString() As String
        Get
            Return _AlternateConnectionString

        End Get
    End Property

    Public Shared ReadOnly Property DefaultConnectTimeOut As Integer
        Get
            Return _DBDefaultTimeout
        End Get
    End Property
End Class
''' <summary>
''' Encapsulation Class for Argstokenizer
''' </summary>
''' <remarks></remarks>
Friend Class UserDataArgsTokenizer
    ''' <summary>
    ''' sets the argsdata for user settings
    ''' </summary>
    ''' <param name="Line"></param>
    ''' <param name="User"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SetArgsData(ByVal Line As String, ByVal User As TerminalUser) As Object
        Dim myResult As String = Line
        If Not (User Is Nothing) AndAlso Not String.IsNullOrEmpty(Line) Then
            ' Split the filter string.
            Dim pTokenizer As New UserDataArgsTokenizer()
            Dim aToken As String = pTokenizer.GetToken(Line)
            While Not aToken Is Nothing
                Select Case aToken
                    Case "$USERACCOUNT$"
                        pTokenizer.ReplaceToken(User.NumberUser)
                    Case "$USERNAME$"
                        pTokenizer.ReplaceToken(User.NameNumberUser)
                    Case "$USERID$"
                        pTokenizer.ReplaceToken(User.ID.ToString())
                    Case "$USEREMAIL$"
                        pTokenizer.ReplaceToken(User.Email.ToString())
                    Case "$USERDEF01INT$"
                        pTokenizer.ReplaceToken(User.UserDef01Integer.ToString())
                    Case "$USERDEF02INT$"
                        pTokenizer.ReplaceToken(User.UserDef02Integer.ToString())
                    Case "$USERDEF03INT$"
                        pTokenizer.ReplaceToken(User.UserDef03Integer.ToString())
                    Case "$USERDEF04INT$"
                        pTokenizer.ReplaceToken(User.UserDef04Integer.ToString())
                    Case "$USERDEF01STR$"
                        pTokenizer.ReplaceToken(User.UserDef01String)
                    Case "$USERDEF02STR$"
                        pTokenizer.ReplaceToken(User.UserDef02String)
                    Case "$USERDEF03STR$"
                        pTokenizer.ReplaceToken(User.UserDef03String)
                    Case "$USERDEF04STR$"
                        pTokenizer.ReplaceToken(User.UserDef04String)
                    Case Else
                        pTokenizer.ReplaceToken("")
                End Select
                myResult = pTokenizer.GetResult()
                aToken = pTokenizer.MoveToNext()
            End While
        End If
        Return myResult
    End Function

    ' For speed, we store our position in the string, as a class variable.
    Private delimiter As String = "$"
    Private tokenpos As Integer = 0
    Private currenttoken As String = ""

    ' We copy the input to this string
    ' so we can modify it easier (for when we copy-over the token being replaced).
    Private stringbuffer As String = ""

#Region "Public Methods"
    ''' <summary>
    '''     Sets the position
    ''' </summary>
    ''' <param name="NewPos"></param>
    ''' <remarks></remarks>
    Public Sub SetPosition(ByVal NewPos As Integer)
        tokenpos = NewPos
    End Sub

    ''' <summary>
    '''     Replaces the Token 
    ''' </summary>
    ''' <param name="ReplaceText"></param>
    ''' <remarks></remarks>
    Public Function ReplaceToken(ByVal ReplaceText As String) As Boolean
        If Not String.IsNullOrEmpty(currenttoken) Then
            ' Remove the token from the buffer.
            stringbuffer = stringbuffer.Remove(tokenpos, currenttoken.Length)
            ' Now insert the replacement, and update the position.
            stringbuffer = stringbuffer.Insert(tokenpos, ReplaceText)
            tokenpos += ReplaceText.Length
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    '''     Gets the Token
    ''' </summary>
    ''' <param name="line"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetToken(ByVal line As String) As String
        stringbuffer = line
        currenttoken = Nothing
        Return ParseToken()
    End Function

    ''' <summary>
    '''     Gets the Result
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetResult() As String
        Return stringbuffer
    End Function

    ''' <summary>
    '''     Moves to Next
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MoveToNext() As String
        Return ParseToken()
    End Function

    ''' <summary>
    '''     Parses the next token
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ParseToken() As String
        While True
            If Not (String.IsNullOrEmpty(stringbuffer)) Then


                ' Find the first token starting at the current position.
                Dim startpos As Integer = stringbuffer.IndexOf([delimiter], tokenpos, StringComparison.InvariantCultureIgnoreCase)
                ' Bail out if there are no more tokens.
                If startpos <= -1 Then
                    Exit While
                End If

                ' Find the second token (the end of the first token).
                Dim endpos As Integer = stringbuffer.IndexOf([delimiter], startpos + 1, StringComparison.InvariantCultureIgnoreCase)
                ' Bail out if there are no closing tokens (unlikely, but still).
                If endpos <= -1 OrElse (endpos - startpos) <= 0 Then
                    Exit While
                End If
                ' // Extract the string between the start and end positions.
                ' Extract the token.

                Dim tokenname As String = stringbuffer.Substring(startpos, (endpos - startpos) + 1).ToUpper()
                ' // Is it a valid toke.

                If IsToken(tokenname) Then
                    ' // Set the token key, and fall out.
                    currenttoken = tokenname
                    tokenpos = startpos
                    Return tokenname
                Else
                    ' // Token is no good. Look for more tokens after this one.
                    tokenpos = startpos + 1
                End If
            Else
                Exit While
            End If
        End While

        ' // When no more tokens are in the stringbuffer,
        ' // currentoken will be null. No more replacements will exist.
        currenttoken = Nothing
        Return Nothing
    End Function

#End Region 'Public Methods

#Region "private methods"
    ''' <summary>
    '''     Checks if valid token
    ''' </summary>
    ''' <param name="TestToken"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsToken(ByVal TestToken As String)
        If Not String.IsNullOrEmpty(TestToken) Then
            Select Case TestToken
                Case "$USERACCOUNT$", "$USERNAME$", "$USERID$", "$USEREMAIL$", "$USERDEF01INT$", "$USERDEF02INT$", "$USERDEF03INT$", "$USERDEF04INT$", "$USERDEF01STR$", "$USERDEF02STR$", "$USERDEF03STR$", "$USERDEF04STR$"
                    Return True
                Case Else
                    Return False
            End Select
        Else : Return False

        End If

    End Function

#End Region 'private methods

End Class
''' <summary>
''' used for string encryption 
''' </summary>
''' <remarks></remarks>
Friend Class TextMaker
    ''' <summary>
    ''' gets the encrypted text
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Function GetData(ByVal strText As String) As String
        If Not String.IsNullOrEmpty(strText) Then
            Dim Key() As Byte = {1, 2, 3, 4, 5, 6, 7, 8} ' placeholder
            Try
                Dim bytesKey() As Byte = {8, 7, 6, 5, 4, 3, 2, 1} ' placeholder
                Dim bytesText() As Byte = System.Text.Encoding.UTF8.GetBytes(strText)
                If (bytesText.Length > 0) Then
                    Dim DESCrypt As New Security.Cryptography.DESCryptoServiceProvider
                    Using msEncrypt As New IO.MemoryStream()
                        Dim csEncrypt As New Security.Cryptography.CryptoStream(msEncrypt, DESCrypt.CreateEncryptor(bytesKey, Key), Security.Cryptography.CryptoStreamMode.Write)
                        csEncrypt.Write(bytesText, 0, bytesText.Length)
                        csEncrypt.FlushFinalBlock()
                        Return Convert.ToBase64String(msEncrypt.ToArray())
                    End Using
                End If


            Catch ex As Exception
                WebMapper.LogDB(-1101, ex.ToString)
            End Try
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Decrypts the text
    ''' </summary>
    ''' <param name="strText"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function SetData(ByVal strText As String) As String
        If Not String.IsNullOrEmpty(strText) Then
            Dim Key() As Byte = {1, 2, 3, 4, 5, 6, 7, 8} ' placeholder

            Dim bytesText(strText.Length) As Byte
            Try
                Dim bytesKey() As Byte = {8, 7, 6, 5, 4, 3, 2, 1} ' placeholder
                Dim DESCrypt As New System.Security.Cryptography.DESCryptoServiceProvider
                bytesText = Convert.FromBase64String(strText)
                If (bytesText.Length > 0) Then
                    Using msDecrypt As New IO.MemoryStream()

                        Dim csDecrypt As New System.Security.Cryptography.CryptoStream(msDecrypt, DESCrypt.CreateDecryptor(bytesKey, Key), Security.Cryptography.CryptoStreamMode.Write)
                        csDecrypt.Write(bytesText, 0, bytesText.Length)
                        csDecrypt.FlushFinalBlock()
                        Return System.Text.Encoding.UTF8.GetString(msDecrypt.ToArray())
                    End Using
                End If
            Catch ex As Exception
                WebMapper.LogDB(-1100, ex.ToString)
            End Try
        End If
        Return ""
    End Function

End Class
#End Region '#Region "Internal Classes and Structures"
