' Maps rows of the EventLog_V3_6_1 table to TerminalLog objects and writes them back. Shared
' methods each create their own DataHandler, set CommandText and parameters, run the query, and
' turn every returned DataRow into a TerminalLog through the DataRow constructor. The list methods
' gather these into a TerminalLogCollection. Save uses the IsNewDatabaseObject flag to choose
' between INSERT and UPDATE. Shared methods log database errors through Connection.LogException
' and return an empty or default result, while Save lets errors reach its caller.
Namespace TORBELIO.Terminal.TerminalData

    ''' <summary>
    ''' One log entry; an instance built with the parameterless constructor counts as new until Save
    ''' succeeds, and one built from a DataRow counts as already stored.
    ''' </summary>
    Public Class TerminalLog

#Region "enums"
        ''' <summary>
        ''' Stored as an integer in the EventLogType column, so renumbering a member changes how
        ''' rows already in the table are read back. Audit and System have no TraceEventType
        ''' counterpart in ToEventType, so the filter queries can never search for them.
        ''' </summary>
        Public Enum EventTypes
            None = 0
            [Error] = 1
            Critical = 2
            Warning = 3
            Information = 4
            Verbose = 5
            Audit = 6
            System = 7
        End Enum
        ''' <summary>
        ''' Stored as an integer in the EventID column and cast straight back when a row is loaded.
        ''' Numbers are grouped in blocks: 1000s for users, 1100s for sessions, 1200s for scripts,
        ''' 1300s for the remaining events. A stored number with no member here still loads as that
        ''' plain number rather than failing.
        ''' </summary>
        Public Enum EventIDs
            None = 0
            GlobalError = 9999

            'User Management
            UserAdd = 1000
            UserChanged = 1001
            UserDeleted = 1002
            UserLogon = 1003
            UserLogoff = 1004
            UserRequest = 1005
            UserLogonFaild = 1006
            UserLocked = 1007
            UserUnlocked = 1008

            'Session management
            SessionStart = 1101
            SessionEnd = 1102

            ScriptExecute = 1201
            ScriptExecuteEnds = 1202
            ScriptExecuteError = 1203

            SD_Auth = 1301
            ServerMessage = 1302
            SoapRequestFrom = 1303
            HtmlFileNotFound = 1304
        End Enum
#End Region

#Region "members"

        ''' <summary>
        ''' Chooses INSERT (True) or UPDATE (False) in Save; set by the constructors and cleared
        ''' only after Save finishes without an exception.
        ''' </summary>
        Private _isNewDatabaseObject As Boolean = False
        Private _logDate As DateTime
        ''' <summary>
        ''' Stays 0 for a new entry until Save reads the identity of the inserted row back into it.
        ''' </summary>
        Private _logID As Integer = 0
        Private _message As String = ""
        Private _userID As Integer = 0
        Private _serverID As Integer = 0
        Private _softwareID As Integer = 0
        Private _saasServer As String = ""
        ''' <summary>
        ''' Defaults for a new entry that the caller does not set before Save: Verbose and
        ''' GlobalError (9999).
        ''' </summary>
        Private _eventType As EventTypes = EventTypes.Verbose
        Private _eventID As EventIDs = EventIDs.GlobalError
        Private _data As String = ""

#End Region ' members

#Region "constructor"

        ''' <summary>
        ''' New entry stamped with the local time of construction; every other field keeps its
        ''' declared default until the caller sets it.
        ''' </summary>
        Sub New()
            _isNewDatabaseObject = True
            _logDate = System.DateTime.Now
        End Sub

        ''' <summary>
        ''' Loads one stored entry. The row must contain all ten columns by these exact names and
        ''' none of them may be DBNull, because CType cannot turn DBNull into an Integer or a
        ''' DateTime.
        ''' </summary>
        Sub New(ByVal reader As DataRow)
            Try
                _logID = CType(reader("EventLogID"), Integer)
                _logDate = CType(reader("EventLogDate"), DateTime)
                _userID = CType(reader("EventUserID"), Integer)
                _message = CType(reader("EventLogMessage"), String)
                _serverID = CType(reader("ServerID"), Integer) ' Added with version 3.6.1
                _softwareID = CType(reader("SoftwareID"), Integer) ' Added with version 3.6.1
                _saasServer = CType(reader("SaaSServer"), String) ' Added with version 3.6.1
                ' The integers are cast straight to the enums without a range check, so a stored
                ' value such as 12 becomes EventTypes 12 and not None.
                _eventType = CType(reader("EventLogType"), EventTypes) ' Added with version 3.6.1
                _eventID = CType(reader("EventID"), EventIDs) ' Added with version 3.6.1
                _data = CType(reader("EventData"), String) ' Added with version 3.6.1

                ' Cleared only after every column has been read, so a later Save issues an UPDATE
                ' keyed on _logID.
                _isNewDatabaseObject = False

            Catch ex As Exception
                ' The failure is traced with the method tag and then passed on, so the list
                ' methods' catch blocks receive it and log it again.
                Trace.WriteLine("[TerminalLog.New] " & ex.ToString)
                Throw ex
            End Try
        End Sub

#End Region 'constructors

#Region "static functions"

        ''' <summary>
        ''' Returns Nothing when no row has that ID and also when the query throws; the error is
        ''' logged, not passed on. If several rows matched, only the first would be used.
        ''' </summary>
        Public Shared Function Create(ByVal logID As Integer) As TerminalLog

            Dim _item As TerminalLog = Nothing
            Dim _dt As DataTable = Nothing
            Dim _eh As DataHandler = New DataHandler

            Try
                With _eh
                    .CommandText = "SELECT * FROM EventLog_V3_6_1 WHERE EventLogID=@EventLogID"
                    .Prarameter.Add("@EventLogID", logID)
                    Debug.WriteLine(.CommandText)
                    _dt = .ExecuteReader
                    If Not _dt Is Nothing Then
                        If _dt.Rows.Count > 0 Then
                            ' The DataRow constructor can throw on a bad column; that lands in the
                            ' catch below and the result stays Nothing.
                            _item = New TerminalLog(_dt.Rows(0))
                        End If
                    End If
                End With
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                ' Runs on success and on failure, so the handler is disposed even when
                ' ExecuteReader throws.
                _eh.Dispose()
                _eh = Nothing
            End Try

            Return _item

        End Function

        ''' <summary>
        ''' Returns whatever ExecuteNonQuery reports, or 0 when the command throws, because _res is
        ''' only assigned after a successful call.
        ''' </summary>
        Public Shared Function Delete(ByVal logID As Integer) As Integer

            Dim _eh As DataHandler = New DataHandler
            Dim _res As Integer = 0

            Try
                With _eh
                    .CommandText = "DELETE FROM EventLog_V3_6_1 WHERE EventLogID=@EventLogID"
                    .Prarameter.Add("@EventLogID", logID)
                    Debug.WriteLine(.CommandText)
                    _res = .ExecuteNonQuery
                End With
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                _eh.Dispose()
                _eh = Nothing
            End Try

            Return _res

        End Function

        ''' <summary>
        ''' Same as the two-argument overload with no parameters.
        ''' </summary>
        Public Shared Function GetListSQL(ByVal SQL As String) As TerminalLogCollection
            Return GetListSQL(SQL, Nothing)
        End Function

        Public Shared Function GetListSQL(ByVal SQL As String, ByVal Parameter As Dictionary(Of String, Object)) As TerminalLogCollection

            Dim _itemCollection As New TerminalLogCollection

            ' A Nothing or empty SQL string skips the database entirely and returns an empty
            ' collection.
            If Not String.IsNullOrEmpty(SQL) Then

                Dim _dt As DataTable = Nothing
                Dim _eh As DataHandler = New DataHandler

                Try
                    With _eh
                        .CommandText = SQL
                        .CommandType = CommandType.Text

                        ' A Nothing or empty dictionary sends the command with no parameters.
                        If Not Parameter Is Nothing Then
                            If Parameter.Count > 0 Then
                                For Each key As String In Parameter.Keys
                                    ' Values are stored through the indexer by key, unlike the
                                    ' fixed queries, which call Add.
                                    .Prarameter.Item(key) = Parameter(key)
                                Next
                            End If
                        End If

                        Debug.WriteLine(.CommandText)
                        _dt = .ExecuteReader
                        If Not _dt Is Nothing Then
                            If _dt.Rows.Count > 0 Then
                                For Each _dr As DataRow In _dt.Rows
                                    ' If one row fails to convert, the loop stops there and the
                                    ' catch logs the error, so the returned collection holds only
                                    ' the rows before it.
                                    _itemCollection.Add(New TerminalLog(_dr))
                                Next
                            End If
                        End If
                    End With
                Catch ex As Exception
                    Connection.LogException(ex)
                Finally
                    _eh.Dispose()
                    _eh = Nothing
                End Try

            End If

            Return _itemCollection

        End Function

        ''' <summary>
        ''' Loads every row of the table with no filter or order; an error is logged and whatever
        ''' had been collected so far is returned.
        ''' </summary>
        Public Shared Function GetList() As TerminalLogCollection

            Dim _itemCollection As New TerminalLogCollection
            Dim _dt As DataTable = Nothing
            Dim _eh As DataHandler = New DataHandler

            Try
                With _eh
                    .CommandText = "SELECT * FROM EventLog_V3_6_1"
                    Debug.WriteLine(.CommandText)
                    _dt = .ExecuteReader
                    If Not _dt Is Nothing Then
                        If _dt.Rows.Count > 0 Then
                            For Each _dr As DataRow In _dt.Rows
                                _itemCollection.Add(New TerminalLog(_dr))
                            Next
                        End If
                    End If
                End With
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                _eh.Dispose()
                _eh = Nothing
            End Try

            Return _itemCollection

        End Function

        ''' <summary>
        ''' Entries for one software ID whose date lies in the range. SQL BETWEEN includes both
        ''' ends, so a ToDate at midnight includes entries stamped exactly at midnight but none
        ''' later that day. FromDate later than ToDate matches nothing.
        ''' </summary>
        Public Shared Function GetListBySoftwareIDByDate(ByVal SoftwareID As Integer, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As TerminalLogCollection

            Dim _itemCollection As New TerminalLogCollection
            Dim _dt As DataTable = Nothing
            Dim _eh As DataHandler = New DataHandler

            Try
                With _eh
                    .CommandText = "SELECT * FROM EventLog_V3_6_1 WHERE SoftwareID=@SoftwareID AND EventLogDate BETWEEN @EventLogDateFrom AND @EventLogDateTo"
                    .Prarameter.Add("@SoftwareID", SoftwareID)
                    .Prarameter.Add("@EventLogDateFrom", FromDate)
                    .Prarameter.Add("@EventLogDateTo", ToDate)
                    Debug.WriteLine(.CommandText)
                    _dt = .ExecuteReader
                    If Not _dt Is Nothing Then
                        If _dt.Rows.Count > 0 Then
                            For Each _dr As DataRow In _dt.Rows
                                _itemCollection.Add(New TerminalLog(_dr))
                            Next
                        End If
                    End If
                End With
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                _eh.Dispose()
                _eh = Nothing
            End Try

            Return _itemCollection

        End Function

        ''' <summary>
        ''' Every entry for one software ID, with no date limit; errors are logged and an empty or
        ''' partly filled collection is returned.
        ''' </summary>
        Public Shared Function GetListBySoftwareID(ByVal SoftwareID As Integer) As TerminalLogCollection

            Dim _itemCollection As New TerminalLogCollection
            Dim _dt As DataTable = Nothing
            Dim _eh As DataHandler = New DataHandler

            Try
                With _eh
                    .CommandText = "SELECT * FROM EventLog_V3_6_1 WHERE SoftwareID=@SoftwareID"
                    .Prarameter.Add("@SoftwareID", SoftwareID)
                    Debug.WriteLine(.CommandText)
                    _dt = .ExecuteReader
                    If Not _dt Is Nothing Then
                        If _dt.Rows.Count > 0 Then
                            For Each _dr As DataRow In _dt.Rows
                                _itemCollection.Add(New TerminalLog(_dr))
                            Next
                        End If
                    End If
                End With
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                _eh.Dispose()
                _eh = Nothing
            End Try

            Return _itemCollection

        End Function

        ''' <summary>
        ''' Entries for one server ID within an inclusive date range, with the same BETWEEN
        ''' behaviour as the software query.
        ''' </summary>
        Public Shared Function GetListByServerIDByDate(ByVal ServerID As Integer, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As TerminalLogCollection

            Dim _itemCollection As New TerminalLogCollection
            Dim _dt As DataTable = Nothing
            Dim _eh As DataHandler = New DataHandler

            Try
                With _eh
                    .CommandText = "SELECT * FROM EventLog_V3_6_1 WHERE ServerID=@ServerID AND EventLogDate BETWEEN @EventLogDateFrom AND @EventLogDateTo"
                    .Prarameter.Add("@ServerID", ServerID)
                    .Prarameter.Add("@EventLogDateFrom", FromDate)
                    .Prarameter.Add("@EventLogDateTo", ToDate)
                    Debug.WriteLine(.CommandText)
                    _dt = .ExecuteReader
                    If Not _dt Is Nothing Then
                        If _dt.Rows.Count > 0 Then
                            For Each _dr As DataRow In _dt.Rows
                                _itemCollection.Add(New TerminalLog(_dr))
                            Next
                        End If
                    End If
                End With
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                _eh.Dispose()
                _eh = Nothing
            End Try

            Return _itemCollection

        End Function

        ''' <summary>
        ''' Every entry for one server ID, with no date limit.
        ''' </summary>
        Public Shared Function GetListByServerID(ByVal ServerID As Integer) As TerminalLogCollection

            Dim _itemCollection As New TerminalLogCollection
            Dim _dt As DataTable = Nothing
            Dim _eh As DataHandler = New DataHandler

            Try
                With _eh
                    .CommandText = "SELECT * FROM EventLog_V3_6_1 WHERE ServerID=@ServerID"
                    .Prarameter.Add("@ServerID", ServerID)
                    Debug.WriteLine(.CommandText)
                    _dt = .ExecuteReader
                    If Not _dt Is Nothing Then
                        If _dt.Rows.Count > 0 Then
                            For Each _dr As DataRow In _dt.Rows
                                _itemCollection.Add(New TerminalLog(_dr))
                            Next
                        End If
                    End If
                End With
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                _eh.Dispose()
                _eh = Nothing
            End Try

            Return _itemCollection

        End Function

        ''' <summary>
        ''' Entries written for one user within an inclusive date range; the user ID is compared
        ''' with the EventUserID column.
        ''' </summary>
        Public Shared Function GetListByUserIDByDate(ByVal SUserID As Integer, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As TerminalLogCollection

            Dim _itemCollection As New TerminalLogCollection
            Dim _dt As DataTable = Nothing
            Dim _eh As DataHandler = New DataHandler

            Try
                With _eh
                    .CommandText = "SELECT * FROM EventLog_V3_6_1 WHERE EventUserID=@EventUserID AND EventLogDate BETWEEN @EventLogDateFrom AND @EventLogDateTo"
                    .Prarameter.Add("@EventUserID", SUserID)
                    .Prarameter.Add("@EventLogDateFrom", FromDate)
                    .Prarameter.Add("@EventLogDateTo", ToDate)
                    Debug.WriteLine(.CommandText)
                    _dt = .ExecuteReader
                    If Not _dt Is Nothing Then
                        If _dt.Rows.Count > 0 Then
                            For Each _dr As DataRow In _dt.Rows
                                _itemCollection.Add(New TerminalLog(_dr))
                            Next
                        End If
                    End If
                End With
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                _eh.Dispose()
                _eh = Nothing
            End Try

            Return _itemCollection

        End Function


        ''' <summary>
        ''' All three conditions must match. EventType is converted to the matching EventTypes
        ''' value and compared with EventLogType as stored by Save.
        ''' </summary>
        Public Shared Function GetFilterListByUserID(ByVal UserID As Integer, ByVal EventType As TraceEventType, ByVal EventID As EventIDs) As TerminalLogCollection

            ' The user is matched against EventUserID, the column that Save fills from UserID.
            Dim _itemCollection As New TerminalLogCollection
            Dim _dt As DataTable = Nothing
            Dim _eh As DataHandler = New DataHandler

            Try
                With _eh
                    .CommandText = "SELECT * FROM EventLog_V3_6_1 WHERE EventUserID=@EventUserID AND EventLogType=@EventLogType AND EventID=@EventID"
                    .Prarameter.Add("@EventUserID", UserID)
                    ' A TraceEventType with no match, such as Start or Stop, becomes None (0), so
                    ' the query then only finds rows stored with type 0.
                    .Prarameter.Add("@EventLogType", CType(ToEventType(EventType), Integer))
                    .Prarameter.Add("@EventID", CType(EventID, Integer))
                    Debug.WriteLine(.CommandText)
                    _dt = .ExecuteReader
                    If Not _dt Is Nothing Then
                        If _dt.Rows.Count > 0 Then
                            For Each _dr As DataRow In _dt.Rows
                                _itemCollection.Add(New TerminalLog(_dr))
                            Next
                        End If
                    End If
                End With
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                _eh.Dispose()
                _eh = Nothing
            End Try

            Return _itemCollection

        End Function

        ''' <summary>
        ''' All three conditions must match. EventType is converted to the matching EventTypes
        ''' value and compared with EventLogType as stored by Save.
        ''' </summary>
        Public Shared Function GetFilterListByServerID(ByVal ServerID As Integer, ByVal EventType As TraceEventType, ByVal EventID As EventIDs) As TerminalLogCollection

            ' The same three-condition filter as the user version, keyed on ServerID.
            Dim _itemCollection As New TerminalLogCollection
            Dim _dt As DataTable = Nothing
            Dim _eh As DataHandler = New DataHandler

            Try
                With _eh
                    .CommandText = "SELECT * FROM EventLog_V3_6_1 WHERE ServerID=@ServerID AND EventLogType=@EventLogType AND EventID=@EventID"
                    .Prarameter.Add("@ServerID", ServerID)
                    .Prarameter.Add("@EventLogType", CType(ToEventType(EventType), Integer))
                    .Prarameter.Add("@EventID", CType(EventID, Integer))
                    Debug.WriteLine(.CommandText)
                    _dt = .ExecuteReader
                    If Not _dt Is Nothing Then
                        If _dt.Rows.Count > 0 Then
                            For Each _dr As DataRow In _dt.Rows
                                _itemCollection.Add(New TerminalLog(_dr))
                            Next
                        End If
                    End If
                End With
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                _eh.Dispose()
                _eh = Nothing
            End Try

            Return _itemCollection

        End Function


        ''' <summary>
        ''' Maps by name, not by number: TraceEventType.Critical is 1 in the framework but becomes
        ''' EventTypes.Critical, which is stored as 2, and TraceEventType.Error becomes 1. Copying
        ''' the framework's number across would therefore swap Critical and Error.
        ''' </summary>
        Private Shared Function ToEventType(ByVal value As TraceEventType) As EventTypes
            Select Case value
                Case TraceEventType.Critical
                    Return EventTypes.Critical
                Case TraceEventType.Error
                    Return EventTypes.Error
                Case TraceEventType.Warning
                    Return EventTypes.Warning
                Case TraceEventType.Information
                    Return EventTypes.Information
                Case TraceEventType.Verbose
                    Return EventTypes.Verbose
                ' Start, Stop, Suspend, Resume and Transfer all fall here.
                Case Else
                    Return EventTypes.None
            End Select
        End Function

        ''' <summary>
        ''' Every entry for one user, compared with EventUserID, with no date limit.
        ''' </summary>
        Public Shared Function GetListByUserID(ByVal SUserID As Integer) As TerminalLogCollection

            Dim _itemCollection As New TerminalLogCollection
            Dim _dt As DataTable = Nothing
            Dim _eh As DataHandler = New DataHandler

            Try
                With _eh
                    .CommandText = "SELECT * FROM EventLog_V3_6_1 WHERE EventUserID=@EventUserID"
                    .Prarameter.Add("@EventUserID", SUserID)
                    Debug.WriteLine(.CommandText)
                    _dt = .ExecuteReader
                    If Not _dt Is Nothing Then
                        If _dt.Rows.Count > 0 Then
                            For Each _dr As DataRow In _dt.Rows
                                _itemCollection.Add(New TerminalLog(_dr))
                            Next
                        End If
                    End If
                End With
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                _eh.Dispose()
                _eh = Nothing
            End Try

            Return _itemCollection

        End Function

#End Region ' static functions

#Region "general functions"

        'Required function to create new object or save existing
        Public Overridable Sub Save()

            ' Writes the entry: INSERT when IsNewDatabaseObject is set, otherwise UPDATE of the
            ' row with LogID. There is no catch, so a database error reaches the caller and the
            ' flag keeps its value, which means a retry inserts again instead of updating.
            Dim _dt As DataTable = Nothing
            Dim _eh As New DataHandler

            Try
                With _eh
                    If IsNewDatabaseObject Then
                        ' The trailing SELECT returns the inserted row, using SCOPE_IDENTITY to
                        ' find the ID it was just given, so that ExecuteReader below can read its
                        ' new EventLogID.
                        .CommandText = "INSERT INTO EventLog_V3_6_1 (EventLogDate,EventUserID,EventLogMessage,ServerID,SoftwareID,SaaSServer,EventLogType,EventID,EventData) VALUES (@EventLogDate,@EventUserID,@EventLogMessage,@ServerID,@SoftwareID,@SaaSServer,@EventLogType,@EventID,@EventData); SELECT * FROM EventLog_V3_6_1 WHERE EventLogID=SCOPE_IDENTITY()"
                    Else
                        ' The UPDATE is keyed on the current LogID; changing LogID before Save
                        ' redirects the update to that row, and an ID with no row changes nothing.
                        .Prarameter.Add("@EventLogID", LogID)
                        .CommandText = "UPDATE EventLog_V3_6_1 SET EventLogDate=@EventLogDate, EventUserID=@EventUserID, EventLogMessage=@EventLogMessage,ServerID=@ServerID,SoftwareID=@SoftwareID,SaaSServer=@SaaSServer,EventLogType=@EventLogType,EventID=@EventID,EventData=@EventData WHERE EventLogID=@EventLogID"
                    End If
                    .Prarameter.Add("@EventLogDate", LogDate)
                    .Prarameter.Add("@EventUserID", UserID)
                    .Prarameter.Add("@EventLogMessage", Message)
                    .Prarameter.Add("@ServerID", ServerID)
                    .Prarameter.Add("@SoftwareID", SoftwareID)
                    .Prarameter.Add("@SaaSServer", SaaSServer)
                    ' The enums are sent as integers, which are the same values the DataRow
                    ' constructor casts back when the row is loaded.
                    .Prarameter.Add("@EventLogType", CType(EventType, Integer))
                    .Prarameter.Add("@EventID", CType(EventID, Integer))
                    .Prarameter.Add("@EventData", Data)
                    Debug.WriteLine(.CommandText)
                    _dt = .ExecuteReader()
                    ' Only the INSERT path returns rows, so an UPDATE leaves _logID as it was.
                    If Not _dt Is Nothing Then
                        If _dt.Rows.Count > 0 Then
                            Me._logID = Convert.ToInt32(_dt.Rows(0)("EventLogID"))
                        End If
                    End If
                End With
                ' Reached only if the command did not throw; from now on each Save of this
                ' instance issues an UPDATE.
                IsNewDatabaseObject = False
            Finally
                _eh.Dispose()
                _eh = Nothing
            End Try

        End Sub

#End Region ' general functions

#Region "properties"

        ''' <summary>
        ''' Free text written to the EventData column.
        ''' </summary>
        Public Property Data() As String
            Get
                Return _data
            End Get
            Set(ByVal Value As String)
                _data = Value
            End Set
        End Property
        Public Property EventID() As EventIDs
            Get
                Return _eventID
            End Get
            Set(ByVal Value As EventIDs)
                _eventID = Value
            End Set
        End Property
        Public Property EventType() As EventTypes
            Get
                Return _eventType
            End Get
            Set(ByVal Value As EventTypes)
                _eventType = Value
            End Set
        End Property
        ''' <summary>
        ''' Overridable; flipping it by hand makes Save insert a duplicate or update by LogID
        ''' instead.
        ''' </summary>
        Public Overridable Property IsNewDatabaseObject() As Boolean
            Get
                Return _isNewDatabaseObject
            End Get
            Set(ByVal Value As Boolean)
                _isNewDatabaseObject = Value
            End Set
        End Property
        Public Overridable Property LogDate() As DateTime
            Get
                Return _logDate
            End Get
            Set(ByVal Value As DateTime)
                _logDate = Value
            End Set
        End Property
        ''' <summary>
        ''' Identity of the stored row, read back from the INSERT by Save or loaded from the row; it
        ''' is also the key used by UPDATE.
        ''' </summary>
        Public Overridable Property LogID() As Integer
            Get
                Return _logID
            End Get
            Set(ByVal Value As Integer)
                _logID = Value
            End Set
        End Property

        Public Overridable Property Message() As String
            Get
                Return _message
            End Get
            Set(ByVal Value As String)
                _message = Value
            End Set
        End Property
        ''' <summary>
        ''' Written to and read from the SaaSServer column unchanged.
        ''' </summary>
        Public Property SaaSServer() As String
            Get
                Return _saasServer
            End Get
            Set(ByVal Value As String)
                _saasServer = Value
            End Set
        End Property
        Public Property ServerID() As Integer
            Get
                Return _serverID
            End Get
            Set(ByVal Value As Integer)
                _serverID = Value
            End Set
        End Property
        Public Property SoftwareID() As Integer
            Get
                Return _softwareID
            End Get
            Set(ByVal Value As Integer)
                _softwareID = Value
            End Set
        End Property
        ''' <summary>
        ''' Stored in the EventUserID column, which the user queries filter on.
        ''' </summary>
        Public Overridable Property UserID() As Integer
            Get
                Return _userID
            End Get
            Set(ByVal Value As Integer)
                _userID = Value
            End Set
        End Property

#End Region ' properties

        ' end class TerminalLog
    End Class

    ' end namespace TORBELIO.Terminal.TerminalData
End Namespace
