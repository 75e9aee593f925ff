' Maps rows of the table tblTerminalSessions to TerminalSession objects and writes them back. Each
' shared query function builds a DataHandler, sets parameterized SQL, reads a DataTable and turns
' each row into an instance through the DataRow constructor, which marks that instance as already
' stored. Save then chooses between insert and update from that flag and copies the returned key
' into the ID. Every database call logs exceptions through Connection.LogException instead of
' rethrowing them, and disposes the handler in Finally, so a failure reaches the caller as
' Nothing, 0 or an empty or partly filled collection. Two CollectionBase subclasses give typed Add
' and Item access for sessions and for servers.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections

Namespace TORBELIO.Terminal.TerminalData

  ''' <summary>
  ''' Representiert die Daten einer durch einen Client verbundenen Terminalsession.
  ''' </summary>
  ''' <remarks>
  ''' Erstellt durch Generator (0.7)
  ''' </remarks>
  Public Class TerminalSession

#Region " Member variables "

    'properties
    Private m_CurrentState As SessionStates = TerminalSession.SessionStates.None
    ''' <summary>
    ''' Stays 0 for an object that was never loaded or saved; Save replaces it with the key the
    ''' database returns.
    ''' </summary>
    Private m_ID As Integer = 0
    ''' <summary>
    ''' Only instances made with the parameterless constructor keep True, so their first Save
    ''' inserts; the DataRow constructor and a completed Save set it to False.
    ''' </summary>
    Private m_IsNewDatabaseObject As Boolean = True
    Private m_SessionLogonUser As String = ""
    Private m_SessionServer As Integer = 0
    ''' <summary>
    ''' Defaults to the moment the object was constructed; the DataRow constructor overwrites it
    ''' with the stored start time.
    ''' </summary>
    Private m_SessionStart As Date = Date.Now
    Private m_SessionUser As Integer = 0
    Private m_SessionClientIP As String = ""
    Private m_SessionAccess As Integer = 0

#End Region

#Region " Private methods "
#End Region

#Region " shared methods "

    ''' <summary>
    ''' Returns the first open logon for a specific user on the specific server.
    ''' </summary>
    ''' <param name="LogonUser">Username on the remote server.</param>
    ''' <param name="ServerID">Unique ID of the server.</param>
    ''' <returns>TerminalSession.</returns>
    ''' <remarks>
    ''' A logon is "open", if this session is logged on to the server.
    ''' If this session did already logged off but the client isn't closed
    ''' this session will not be returned.
    ''' </remarks>
    Public Shared Function GetLogonSessionID(ByVal ServerID As Integer, ByVal LogonUser As String, ByVal ClientIP As String) As TerminalSession
      ' A server ID of zero or less, or a null or empty user or IP, returns Nothing without
      ' touching the database.
      If ServerID <= 0 OrElse String.IsNullOrEmpty(LogonUser) OrElse String.IsNullOrEmpty(ClientIP) Then Return Nothing

      Dim _retval As TerminalSession = Nothing
      Dim dt As DataTable = Nothing
      Dim dh As New DataHandler()

      Try
        ' Only rows with sessionstate 1 (Logon) match, and the descending sort puts the newest
        ' start first, so with two open logons started at 08:00 and 09:00, row 0 and thus the
        ' result is the 09:00 session.
        dh.CommandText = "select * from tblTerminalSessions " & _
                         "where sessionserver = @serverid and sessionlogonuser = @logonuser and sessionclientip = @clientip " & _
                         "and sessionstate = 1 order by sessionstart desc"

        dh.Prarameter.Add("@serverid", ServerID)
        dh.Prarameter.Add("@logonuser", LogonUser)
        dh.Prarameter.Add("@clientip", ClientIP)

        dt = dh.ExecuteReader()

        ' ExecuteReader's table is checked for Nothing before its rows are read; no matching row
        ' leaves the result as Nothing.
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
          'das erste Suchergebnis verwenden
          _retval = New TerminalSession(dt.Rows(0))
        End If

      Catch ex As Exception
        ' The exception is logged and swallowed, so a database failure looks the same to the
        ' caller as finding no session.
        Connection.LogException(ex)

      Finally
        ' Runs on success and on failure, so the handler is released even when the query throws.
        dh.Dispose()
        dh = Nothing
      End Try

      Return _retval
    End Function

    ''' <summary>
    ''' Loads a single session by its key; returns Nothing when no row has that ID or the query
    ''' fails.
    ''' </summary>
    Public Shared Function Create(ByVal iD As Integer) As TerminalSession
      Dim _retval As TerminalSession = Nothing
      Dim dt As DataTable = Nothing
      Dim dh As New DataHandler()

      Try
        dh.CommandText = "select * from tblTerminalSessions where id = @id"

        dh.Prarameter.Add("@id", iD)

        dt = dh.ExecuteReader()

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
          'das erste Suchergebnis verwenden
          _retval = New TerminalSession(dt.Rows(0))
        End If

      Catch ex As Exception
        Connection.LogException(ex)

      Finally
        dh.Dispose()
        dh = Nothing
      End Try

      Return _retval
    End Function

    ''' <summary>
    ''' Returns the affected-row count from ExecuteNonQuery, so 1 means the row was removed and 0
    ''' means no such ID; the Finally block still disposes the handler after the Return inside Try.
    ''' </summary>
    Public Shared Function Delete(ByVal iD As Integer) As Integer
      Dim dh As New DataHandler()
      Try
        dh.CommandText = "delete from tblTerminalSessions where id = @id"
        dh.Prarameter.Add("@id", iD)

        Return dh.ExecuteNonQuery()

      Catch ex As Exception
        Connection.LogException(ex)

      Finally
        dh.Dispose()
        dh = Nothing
      End Try

      ' Reached only after a logged exception, so the caller cannot tell a failed delete from a
      ' missing ID.
      Return 0
    End Function

    ''' <summary>
    ''' Reads every row without a filter; the result is never Nothing, at worst an empty collection.
    ''' </summary>
    Public Shared Function GetList() As TerminalSessionCollection
      Dim result As TerminalSessionCollection = New TerminalSessionCollection()
      Dim dt As DataTable = Nothing
      Dim dh As New DataHandler()

      Try
        dh.CommandText = "select * from tblTerminalSessions"

        dt = dh.ExecuteReader()

        If Not dt Is Nothing Then
          If dt.Rows.Count > 0 Then
            For Each row As DataRow In dt.Rows
              Dim _new As TerminalSession = New TerminalSession(row)
              result.Add(_new)
            Next
          End If
        End If


      Catch ex As Exception
        Connection.LogException(ex)

      Finally
        dh.Dispose()
        dh = Nothing
      End Try

      Return result
    End Function

    ''' <summary>
    ''' The state filter is passed as its Integer value because the enum numbers are what the
    ''' sessionstate column holds, e.g. SessionStates.Logoff is sent as 2.
    ''' </summary>
    Public Shared Function GetListByServer(ByVal ServerID As Integer, ByVal State As SessionStates) As TerminalSessionCollection
      Dim result As TerminalSessionCollection = New TerminalSessionCollection()
      Dim dt As DataTable = Nothing
      Dim dh As New DataHandler()

      Try
        dh.CommandText = "select * from tblTerminalSessions where SessionServer = @serverid and SessionState = @sessionstate"
        dh.Prarameter.Add("@serverid", ServerID)
        dh.Prarameter.Add("@sessionstate", CType(State, Integer))

        dt = dh.ExecuteReader()

        If Not dt Is Nothing Then
          If dt.Rows.Count > 0 Then
            For Each row As DataRow In dt.Rows
              Dim _new As TerminalSession = New TerminalSession(row)
              result.Add(_new)
            Next
          End If
        End If


      Catch ex As Exception
        Connection.LogException(ex)

      Finally
        dh.Dispose()
        dh = Nothing
      End Try

      Return result
    End Function

    ''' <summary>
    ''' All three conditions are combined with AND, so only sessions of that user on that server in
    ''' that state are returned.
    ''' </summary>
    Public Shared Function GetListByUserServer(ByVal UserID As Integer, ByVal ServerID As Integer, ByVal State As SessionStates) As TerminalSessionCollection
      Dim result As TerminalSessionCollection = New TerminalSessionCollection()
      Dim dt As DataTable = Nothing
      Dim dh As New DataHandler()

      Try
        dh.CommandText = "select * from tblTerminalSessions " & _
                         "where sessionuser = @userid and sessionstate = @sessionstate and sessionserver = @serverid"
        dh.Prarameter.Add("@userid", UserID)
        dh.Prarameter.Add("@sessionstate", CType(State, Integer))
        dh.Prarameter.Add("@serverid", ServerID)

        dt = dh.ExecuteReader()

        If Not dt Is Nothing Then
          If dt.Rows.Count > 0 Then
            For Each row As DataRow In dt.Rows
              Dim _new As TerminalSession = New TerminalSession(row)
              result.Add(_new)
            Next
          End If
        End If

      Catch ex As Exception
        Connection.LogException(ex)

      Finally
        dh.Dispose()
        dh = Nothing
      End Try

      Return result
    End Function

    ''' <summary>
    ''' Same as the server-and-user query but across all servers of the user.
    ''' </summary>
    Public Shared Function GetListByUser(ByVal UserID As Integer, ByVal State As SessionStates) As TerminalSessionCollection
      Dim result As TerminalSessionCollection = New TerminalSessionCollection()
      Dim dt As DataTable = Nothing
      Dim dh As New DataHandler()

      Try
        dh.CommandText = "select * from tblTerminalSessions where sessionuser = @userid and sessionstate = @sessionstate"
        dh.Prarameter.Add("@userid", UserID)
        dh.Prarameter.Add("@sessionstate", CType(State, Integer))

        dt = dh.ExecuteReader()

        If Not dt Is Nothing Then
          If dt.Rows.Count > 0 Then
            For Each row As DataRow In dt.Rows
              Dim _new As TerminalSession = New TerminalSession(row)
              result.Add(_new)
            Next
          End If
        End If


      Catch ex As Exception
        Connection.LogException(ex)

      Finally
        dh.Dispose()
        dh = Nothing
      End Try

      Return result
    End Function

    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Expects every listed column in the row; a DBNull in any of them makes the CType conversion
    ''' throw, and the caller's Catch then logs it.
    ''' </summary>
    Public Sub New(ByVal reader As DataRow)
      MyBase.New()
      m_ID = CType(reader("ID"), Integer)
      m_SessionStart = CType(reader("sessionstart"), Date)
      m_SessionServer = CType(reader("sessionserver"), Integer)
      m_SessionUser = CType(reader("sessionuser"), Integer)
      m_SessionLogonUser = CType(reader("sessionlogonuser"), String)
      ' The stored integer becomes the matching SessionStates value, e.g. 4 gives LogonHandled.
      m_CurrentState = CType(reader("sessionstate"), Integer)
      m_SessionClientIP = CType(reader("sessionclientip"), String)
      m_SessionAccess = CType(reader("sessionaccess"), Integer)
      ' Marks the object as loaded, so the next Save runs an update instead of inserting a
      ' duplicate.
      m_IsNewDatabaseObject = False
    End Sub

#End Region

#Region " public methods "
    Public Overridable Sub Save()
      Dim dt As DataTable = Nothing
      Dim dh As New DataHandler

      Try
        If Me.IsNewDatabaseObject Then
          dh.CommandText = "insert into tblTerminalSessions" & _
                             "(SessionStart, SessionServer, SessionUser, SessionLogonUser, SessionState, sessionclientip, sessionaccess) " & _
                             "VALUES " & _
                             "(@SessionStart, @SessionServer, @SessionUser, @SessionLogonUser, @SessionState, @sessionclientip, @sessionaccess) " & _
                             "select @@identity as ID"
        Else
          ' Only the update needs the key; the shared column parameters are added after the branch
          ' for both cases.
          dh.Prarameter.Add("@id", Me.ID)
          dh.CommandText = "update tblTerminalSessions set " & _
                           "SessionStart= @SessionStart, SessionServer=@SessionServer, SessionUser=@SessionUser, SessionLogonUser=@SessionLogonUser, " & _
                           "SessionState=@SessionState, sessionclientip=@sessionclientip, sessionaccess=@sessionaccess " & _
                           "where ID = @ID select @id as ID"
        End If

        dh.Prarameter.Add("@SessionStart", Me.SessionStart)
        dh.Prarameter.Add("@SessionServer", Me.SessionServer)
        dh.Prarameter.Add("@SessionUser", Me.SessionUser)
        dh.Prarameter.Add("@SessionLogonUser", Me.SessionLogonUser)
        ' The enum is sent as its Integer value to match the numeric sessionstate column.
        dh.Prarameter.Add("@SessionState", CType(Me.CurrentState, Integer))
        dh.Prarameter.Add("@sessionclientip", Me.SessionClientIP)
        dh.Prarameter.Add("@sessionaccess", Me.SessionAccess)

        dt = dh.ExecuteReader()

        If Not dt Is Nothing Then
          If dt.Rows.Count > 0 Then
            ' Convert.ToInt32 is used because SQL Server's @@identity comes back as a numeric type
            ' rather than an Integer.
            m_ID = Convert.ToInt32(dt.Rows(0)("ID"))
          End If
        End If

        ' Reached only when no exception occurred, so a failed insert leaves the flag True and a
        ' later Save tries the insert again.
        Me.IsNewDatabaseObject = False

      Catch ex As Exception
        Connection.LogException(ex)

      Finally
        dh.Dispose()
        dh = Nothing
      End Try
    End Sub

#End Region

#Region " properties "

#Region " public "

    ''' <summary>
    ''' The numbers are the values stored in the sessionstate column; GetLogonSessionID looks only
    ''' for 1, Logon.
    ''' </summary>
    Public Enum SessionStates As Integer
      None = 0
      Logon = 1
      Logoff = 2
      Deleted = 3
      LogonHandled = 4
      ByBackendClient = 5
    End Enum

#End Region

#Region " protected "
    Public Overridable Property CurrentState() As SessionStates
      Get
        Return m_CurrentState
      End Get
      Set(ByVal Value As SessionStates)
        m_CurrentState = Value
      End Set
    End Property

    Public Overridable Property ID() As Integer
      Get
        Return m_ID
      End Get
      Set(ByVal Value As Integer)
        m_ID = Value
      End Set
    End Property

    ''' <summary>
    ''' Publicly settable; setting it to True on a loaded object makes the next Save insert a new
    ''' row with a new ID.
    ''' </summary>
    Public Overridable Property IsNewDatabaseObject() As Boolean
      Get
        Return m_IsNewDatabaseObject
      End Get
      Set(ByVal Value As Boolean)
        m_IsNewDatabaseObject = Value
      End Set
    End Property

    Public Property SessionAccess() As Integer
      Get
        Return m_SessionAccess
      End Get
      Set(ByVal Value As Integer)
        m_SessionAccess = Value
      End Set
    End Property

    Public Property SessionClientIP() As String
      Get
        Return m_SessionClientIP
      End Get
      Set(ByVal Value As String)
        m_SessionClientIP = Value
      End Set
    End Property

    Public Overridable Property SessionLogonUser() As String
      Get
        Return m_SessionLogonUser
      End Get
      Set(ByVal Value As String)
        m_SessionLogonUser = Value
      End Set
    End Property

    Public Overridable Property SessionServer() As Integer
      Get
        Return m_SessionServer
      End Get
      Set(ByVal Value As Integer)
        m_SessionServer = Value
      End Set
    End Property

    Public Overridable Property SessionStart() As Date
      Get
        Return m_SessionStart
      End Get
      Set(ByVal Value As Date)
        m_SessionStart = Value
      End Set
    End Property

    Public Overridable Property SessionUser() As Integer
      Get
        Return m_SessionUser
      End Get
      Set(ByVal Value As Integer)
        m_SessionUser = Value
      End Set
    End Property

#End Region

#End Region

  End Class

  ''' <summary>
  ''' Collection von TerminalSession-Elementen.
  ''' </summary>
  ''' <remarks>
  ''' Erstellt durch Generator (0.7)
  ''' </remarks>
  Public Class TerminalSessionCollection
    Inherits CollectionBase

#Region " methods "

    ''' <summary>
    ''' Returns the index at which the session was placed, as given by IList.Add.
    ''' </summary>
    Public Overridable Function Add(ByVal value As TerminalSession) As Integer
      Return (MyBase.List.Add(value))
    End Function

#End Region

    ''' <summary>
    ''' Casts the stored element back to TerminalSession; an index outside 0 to Count - 1 throws
    ''' ArgumentOutOfRangeException from the underlying list.
    ''' </summary>
    Default Public Overridable ReadOnly Property Item(ByVal index As Integer) As TerminalSession
      Get
        Return CType(List.Item(index), TerminalSession)
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Typed collection following the same Add and Item pattern as TerminalSessionCollection, but
  ''' holding TerminalServer elements.
  ''' </summary>
  Public Class TerminalServerCollection
    Inherits CollectionBase

#Region " methods "

    ''' <summary>
    ''' Returns the index of the added element.
    ''' </summary>
    Public Overridable Function Add(ByVal value As TerminalServer) As Integer
      Return (MyBase.List.Add(value))
    End Function

#End Region

    ''' <summary>
    ''' Casts the stored element back to TerminalServer; an out-of-range index throws like the
    ''' session collection.
    ''' </summary>
    Default Public Overridable ReadOnly Property Item(ByVal index As Integer) As TerminalServer
      Get
        Return CType(List.Item(index), TerminalServer)
      End Get
    End Property

  End Class

End Namespace
