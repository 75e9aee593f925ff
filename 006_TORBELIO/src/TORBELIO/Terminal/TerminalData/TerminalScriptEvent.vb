' Represents one queued run of a terminal script as a row of the AGTERM_SCRIPTEVENTS table, with
' up to two target objects, each given by a type code and an ID. Rows become objects through the
' DataRow constructor, which Create and the list functions use. Save writes an object back as an
' INSERT that reads the new identity, or as an UPDATE keyed by ID, and then clears
' IsNewDatabaseObject. Script, DataObject and DataObject1 load their targets on first read, cache
' them, and are left out of XML serialization. Every database method disposes its DataHandler and
' logs exceptions through Connection.LogException instead of throwing, so callers see failures
' only as empty collections, a zero or False return, Nothing, or an unchanged IsNewDatabaseObject
' flag after Save.
Imports TORBELIO.Terminal.TerminalHelper
Imports System.Xml.Serialization

Namespace TORBELIO.Terminal.TerminalData
Public Class TerminalScriptEvent
#Region " Declarations "
    ''' <summary>
    ''' Values are stored as their integer codes, so member order matters: SetAllOpenToState filters
    ''' on state 0, which is Created.
    ''' </summary>
    Public Enum States
        Created
        Running
        Finished
        [Error]
        Deleted
    End Enum
    ''' <summary>
    ''' Stored as integer codes in the DataObjectType columns. Only User, TerminalServer, TSG,
    ''' Application, UserPool and Access resolve to an object in DataObject and DataObject1; None,
    ''' PrgrammCode, DirectScript and Client always give Nothing there.
    ''' </summary>
    Public Enum OjectTypes
        None
        User
        TerminalServer
        TSG
        Application
        UserPool
        Access
        PrgrammCode
        DirectScript
        Client
    End Enum

    ''' <summary>
    ''' True until the object is read from a row or saved successfully; Save uses it to choose
    ''' between INSERT and UPDATE.
    ''' </summary>
    Private m_IsNewDatabaseObject As Boolean = True
    Private m_ID As Integer = 0
    ''' <summary>
    ''' Both dates default to the moment of construction, so a new event saved without setting them
    ''' stores its creation time as its execution time.
    ''' </summary>
    Private m_CreatedDate As DateTime = DateTime.Now
    Private m_ExecuteDate As DateTime = DateTime.Now
    Private m_State As States = States.Created
    Private m_TServerID As Integer = 0
    Private m_ScriptID As Integer = 0
    Private m_DataObjectType As OjectTypes = OjectTypes.None
    Private m_DataObjectID As Integer = 0
    Private m_DataObjectType1 As OjectTypes = OjectTypes.None
    Private m_DataObjectID1 As Integer = 0
    ''' <summary>
    ''' Caches for the lazily loaded targets. The setters of the matching type and ID properties do
    ''' not reset them, so an object already loaded keeps being returned after those values change.
    ''' </summary>
    Private m_DataObject As Object = Nothing
    Private m_DataObject1 As Object = Nothing
    Private m_Script As TerminalScript = Nothing
    Private m_Result As String = ""
#End Region

#Region " Constructors "
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Columns are read by name and converted implicitly. State and the two type columns map to the
    ''' enums by their integer value, and a DBNull in a numeric or date column cannot convert and
    ''' throws. Linked objects are not loaded here.
    ''' </summary>
    Public Sub New(ByVal reader As DataRow)
        m_ID = reader("ID")
        m_CreatedDate = reader("CreatedDate")
        m_ExecuteDate = reader("ExecuteDate")
        m_State = reader("State")
        m_TServerID = reader("TServerID")
        m_ScriptID = reader("ScriptID")
        m_DataObjectType = reader("DataObjectType")
        m_DataObjectID = reader("DataObjectID")
        m_DataObjectType1 = reader("DataObjectType1")
        m_DataObjectID1 = reader("DataObjectID1")
        m_Result = reader("Result")

        ' Marks the object as an existing row so a later Save issues an UPDATE for this ID.
        m_IsNewDatabaseObject = False
    End Sub
#End Region

#Region " Properties "
    Public Overridable Property IsNewDatabaseObject() As Boolean
        Get
            Return m_IsNewDatabaseObject
        End Get
        Set(ByVal value As Boolean)
            m_IsNewDatabaseObject = value
        End Set
    End Property
    Public Overridable Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal value As Integer)
            m_ID = value
        End Set
    End Property
    Public Overridable Property CreatedDate() As DateTime
        Get
            Return m_CreatedDate
        End Get
        Set(ByVal value As DateTime)
            m_CreatedDate = value
        End Set
    End Property
    Public Overridable Property ExecuteDate() As DateTime
        Get
            Return m_ExecuteDate
        End Get
        Set(ByVal value As DateTime)
            m_ExecuteDate = value
        End Set
    End Property
    Public Property Result() As String
        Get
            Return m_Result
        End Get
        Set(ByVal value As String)
            m_Result = value
        End Set
    End Property
    Public Overridable Property State() As States
        Get
            Return m_State
        End Get
        Set(ByVal value As States)
            m_State = value
        End Set
    End Property
    Public Overridable Property TServerID() As Integer
        Get
            Return m_TServerID
        End Get
        Set(ByVal value As Integer)
            m_TServerID = value
        End Set
    End Property
    Public Overridable Property ScriptID() As Integer
        Get
            Return m_ScriptID
        End Get
        Set(ByVal value As Integer)
            m_ScriptID = value
        End Set
    End Property
    Public Overridable Property DataObjectType() As OjectTypes
        Get
            Return m_DataObjectType
        End Get
        Set(ByVal value As OjectTypes)
            m_DataObjectType = value
        End Set
    End Property
    Public Overridable Property DataObjectID() As Integer
        Get
            Return m_DataObjectID
        End Get
        Set(ByVal value As Integer)
            m_DataObjectID = value
        End Set
    End Property
    Public Overridable Property DataObjectType1() As OjectTypes
        Get
            Return m_DataObjectType1
        End Get
        Set(ByVal value As OjectTypes)
            m_DataObjectType1 = value
        End Set
    End Property
    Public Overridable Property DataObjectID1() As Integer
        Get
            Return m_DataObjectID1
        End Get
        Set(ByVal value As Integer)
            m_DataObjectID1 = value
        End Set
    End Property
    <XmlIgnore()> _
    Public ReadOnly Property DataObject() As Object
        Get
            ' A load happens only when a type is set, the ID is positive and nothing is cached
            ' yet. Example: type User with ID 12 calls TerminalUser.Create(12) once, and later
            ' reads return the cached result. If Create returns Nothing, the next read tries
            ' again.
            If m_DataObjectType <> OjectTypes.None AndAlso m_DataObjectID > 0 AndAlso m_DataObject Is Nothing Then
                Select Case m_DataObjectType
                    Case OjectTypes.Application
                        m_DataObject = TerminalAppsBase.Create(m_DataObjectID)
                    Case OjectTypes.TerminalServer
                        m_DataObject = TerminalServer.Create(m_DataObjectID)
                    Case OjectTypes.TSG
                        m_DataObject = TerminalTSGServer.Create(m_DataObjectID)
                    Case OjectTypes.User
                        m_DataObject = TerminalUser.Create(m_DataObjectID)
                    Case OjectTypes.UserPool
                        m_DataObject = TerminalUserPool.Create(m_DataObjectID)
                    Case OjectTypes.Access
                        m_DataObject = TerminalAllowServerUser.Create(m_DataObjectID)
                End Select
            End If
            Return m_DataObject
        End Get
    End Property
    <XmlIgnore()> _
    Public ReadOnly Property DataObject1() As Object
        Get
            ' Same rules as DataObject, applied to the second type and ID pair.
            If m_DataObjectType1 <> OjectTypes.None AndAlso m_DataObjectID1 > 0 AndAlso m_DataObject1 Is Nothing Then
                Select Case m_DataObjectType1
                    Case OjectTypes.Application
                        m_DataObject1 = TerminalAppsBase.Create(m_DataObjectID1)
                    Case OjectTypes.TerminalServer
                        m_DataObject1 = TerminalServer.Create(m_DataObjectID1)
                    Case OjectTypes.TSG
                        m_DataObject1 = TerminalTSGServer.Create(m_DataObjectID1)
                    Case OjectTypes.User
                        m_DataObject1 = TerminalUser.Create(m_DataObjectID1)
                    Case OjectTypes.UserPool
                        m_DataObject1 = TerminalUserPool.Create(m_DataObjectID1)
                    Case OjectTypes.Access
                        m_DataObject1 = TerminalAllowServerUser.Create(m_DataObjectID1)
                End Select
            End If
            Return m_DataObject1
        End Get
    End Property
    <XmlIgnore()> _
    Public ReadOnly Property Script() As TerminalScript
        Get
            ' A ScriptID of zero or less returns Nothing without a lookup; otherwise the script is
            ' fetched once and cached.
            If m_ScriptID > 0 AndAlso m_Script Is Nothing Then
                m_Script = TerminalScript.Create(m_ScriptID)
            End If
            Return m_Script
        End Get
    End Property
#End Region

#Region " Functions/Events "
    ''' <summary>
    ''' Returns Nothing for script types other than TerminalServer and UserSystem, when no script is
    ''' found, or when the script has events disabled. The event is not saved, and TServerID and the
    ''' related objects are left for the caller to set.
    ''' </summary>
    Public Shared Function CreateEvent(ByVal ScriptType As TerminalScript.ScriptTypes, ByVal EventType As Integer, ByVal ParentID As Integer) As TerminalScriptEvent
        Dim evt As TerminalScriptEvent = Nothing
        Dim ts As TerminalScript = Nothing
        Select Case ScriptType
            Case TerminalScript.ScriptTypes.TerminalServer
                ' ParentID is read as a server ID here and as a user ID in the UserSystem branch;
                ' EventType is passed unchanged to the lookup.
                ts = TerminalScript.GetScriptsForServer(ParentID, EventType)
            Case TerminalScript.ScriptTypes.UserSystem
                ts = TerminalScript.GetScriptsForUser(ParentID, EventType)
        End Select
        ' The new event keeps IsNewDatabaseObject True, so its first Save inserts a row, and both
        ' of its dates are the time it was constructed here.
        If ts IsNot Nothing AndAlso ts.ScriptEventEnable Then
            evt = New TerminalScriptEvent
            evt.ScriptID = ts.ID
            evt.State = States.Created
        End If
        Return evt
    End Function
#End Region

#Region " Commands "
    Public Shared Function SetAllOpenToState(ByVal ScriptID As Integer, ByVal State As TerminalScriptEvent.States) As Boolean
        Dim dh As New DataHandler
        Try
            ' Changes only events of this script that are still in state 0 (Created) and have
            ' DataObjectID 0, so events tied to a first target object are left alone. Returns True
            ' whenever the statement runs, even if no row matched.
            dh.CommandText = "UPDATE AGTERM_SCRIPTEVENTS SET	State = :STATE WHERE ScriptID = :SCRIPTID and state in (0) and DataObjectID=0"
            dh.CommandType = CommandType.Text
            dh.Prarameter.Add(":SCRIPTID", ScriptID)
            dh.Prarameter.Add(":STATE", CInt(State))
            dh.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            dh.Dispose()
            dh = Nothing
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns the value of ExecuteNonQuery, or 0 after a logged exception. It removes only the
    ''' database row; any object already loaded for that ID is not marked.
    ''' </summary>
    Public Shared Function Delete(ByVal iD As Integer) As Integer
        Dim dh As New DataHandler
        Try
            dh.CommandText = "Delete from AGTERM_SCRIPTEVENTS	WHERE ID = :parID"
            dh.Prarameter.Add(":parID", iD)
            Return dh.ExecuteNonQuery()
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            dh.Dispose()
            dh = Nothing
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Returns Nothing when no row matches or the query fails; otherwise it builds the event from
    ''' the first row returned.
    ''' </summary>
    Public Shared Function Create(ByVal iD As Integer) As TerminalScriptEvent
        Dim ret As TerminalScriptEvent = Nothing
        Dim dt As DataTable = Nothing
        Dim dh As New DataHandler
        Try
            dh.CommandText = "SELECT * from AGTERM_SCRIPTEVENTS WHERE ID = :parID"
            dh.Prarameter.Add(":parID", iD)
            dt = dh.ExecuteReader
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then ret = New TerminalScriptEvent(dt.Rows(0))
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            dh.Dispose()
            dh = Nothing
        End Try
        Return ret
    End Function
    Public Overridable Sub Save()
        Dim dt As DataTable = Nothing
        Dim dh As New DataHandler
        Try
            ' The INSERT is followed by SELECT SCOPE_IDENTITY(), so ExecuteReader returns one row
            ' holding the new ID. The UPDATE returns no rows, which leaves m_ID unchanged.
            If IsNewDatabaseObject Then
                dh.CommandText = "INSERT INTO AGTERM_SCRIPTEVENTS ( CREATEDDATE, EXECUTEDATE, [STATE], TSERVERID, SCRIPTID, DataObjectType, DataObjectID, DataObjectType1, DataObjectID1, Result ) VALUES ( :CREATEDDATE, :EXECUTEDATE, :STATE, :TSERVERID, :SCRIPTID, :DataObjectType, :DataObjectID, :DataObjectType1, :DataObjectID1, :Result ); SELECT SCOPE_IDENTITY() AS ID"
            Else
                ' The UPDATE is keyed on the current ID property, so changing ID before saving
                ' redirects the write to another row.
                dh.Prarameter.Add(":parID", ID)
                dh.CommandText = "UPDATE AGTERM_SCRIPTEVENTS SET	CREATEDDATE = :CREATEDDATE, EXECUTEDATE = :EXECUTEDATE, [STATE] = :STATE, TSERVERID = :TSERVERID, SCRIPTID = :SCRIPTID, DataObjectType = :DataObjectType, DataObjectID = :DataObjectID, DataObjectType1 = :DataObjectType1, DataObjectID1 = :DataObjectID1, Result = :Result WHERE ID = :parID "
            End If
            dh.Prarameter.Add(":CREATEDDATE", CreatedDate)
            dh.Prarameter.Add(":EXECUTEDATE", ExecuteDate)
            ' Enums are passed as integers so they match the codes the DataRow constructor
            ' converts back.
            dh.Prarameter.Add(":STATE", CInt(State))
            dh.Prarameter.Add(":TSERVERID", TServerID)
            dh.Prarameter.Add(":SCRIPTID", ScriptID)
            dh.Prarameter.Add(":DataObjectType", CInt(DataObjectType))
            dh.Prarameter.Add(":DataObjectID", DataObjectID)
            dh.Prarameter.Add(":DataObjectType1", CInt(DataObjectType1))
            dh.Prarameter.Add(":DataObjectID1", DataObjectID1)
            dh.Prarameter.Add(":Result", Result)
            ' ExecuteReader is used for both statements so the identity row from the insert can be
            ' read.
            dt = dh.ExecuteReader
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then m_ID = Convert.ToInt32(dt.Rows(0).Item("ID"))
            ' Reached only when the statement did not throw. After an exception the flag stays
            ' True, so saving again attempts another INSERT.
            IsNewDatabaseObject = False
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            dh.Dispose()
            dh = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Matches TServerID and state exactly. Returns an empty collection when nothing matches or the
    ''' query fails.
    ''' </summary>
    Public Shared Function GetListByServerState(ByVal ServerID As Integer, ByVal State As States) As TerminalScriptEventCollection
        Dim ret As New TerminalScriptEventCollection
        Dim dt As DataTable = Nothing
        Dim dh As New DataHandler
        Try
            dh.CommandText = "SELECT * FROM AGTERM_SCRIPTEVENTS WHERE TServerID = :parTServerID and state=:STATE"
            dh.Prarameter.Add(":parTServerID", ServerID)
            dh.Prarameter.Add(":STATE", CInt(State))
            dt = dh.ExecuteReader
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each _reader As DataRow In dt.Rows
                    ret.Add(New TerminalScriptEvent(_reader))
                Next
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            dh.Dispose()
            dh = Nothing
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Runs the query without parameters.
    ''' </summary>
    Public Shared Function GetListSQL(ByVal SQL As String) As TerminalScriptEventCollection
        Return GetListSQL(SQL, Nothing)
    End Function
    ''' <summary>
    ''' The SQL runs exactly as given, and each returned row goes through the DataRow constructor.
    ''' The result must therefore contain every column that constructor reads, for example by using
    ''' SELECT * FROM AGTERM_SCRIPTEVENTS. A null or empty SQL returns an empty collection without
    ''' creating a DataHandler.
    ''' </summary>
    Public Shared Function GetListSQL(ByVal SQL As String, ByVal Parameter As Dictionary(Of String, Object)) As TerminalScriptEventCollection
        Dim ret As New TerminalScriptEventCollection
        If String.IsNullOrEmpty(SQL) Then Return ret
        Dim dt As DataTable = Nothing
        Dim dh As New DataHandler
        Try
            dh.CommandText = SQL
            dh.CommandType = CommandType.Text
            If Parameter IsNot Nothing AndAlso Parameter.Count > 0 Then
                For Each key As String In Parameter.Keys
                    ' Keys are used as parameter names unchanged, so they must match the
                    ' placeholders in the SQL, for example ":STATE".
                    dh.Prarameter(key) = Parameter.Item(key)
                Next
            End If
            dt = dh.ExecuteReader
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each _reader As DataRow In dt.Rows
                    ret.Add(New TerminalScriptEvent(_reader))
                Next
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            dh.Dispose()
            dh = Nothing
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Loads the whole table with the highest ID first; an error yields an empty collection.
    ''' </summary>
    Public Shared Function GetList() As TerminalScriptEventCollection
        Dim ret As New TerminalScriptEventCollection
        Dim dt As DataTable = Nothing
        Dim dh As New DataHandler
        Try
            dh.CommandText = "SELECT * FROM AGTERM_SCRIPTEVENTS ORDER BY ID DESC"
            dt = dh.ExecuteReader
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each _reader As DataRow In dt.Rows
                    ret.Add(New TerminalScriptEvent(_reader))
                Next
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            dh.Dispose()
            dh = Nothing
        End Try
        Return ret
    End Function
#End Region

End Class
''' <summary>
''' A typed list over CollectionBase that holds query results.
''' </summary>
Public Class TerminalScriptEventCollection
    Inherits CollectionBase

    Public Overridable Default ReadOnly Property Item(ByVal index As Integer) As TerminalScriptEvent
        Get
            ' Out-of-range indexes throw from the underlying list, and the cast throws if a
            ' non-event object was stored through the base IList.
            Return CType(List(index), TerminalScriptEvent)
        End Get
    End Property

    Public Overridable Function Add(ByVal value As TerminalScriptEvent) As Integer
        ' Returns the index at which the event was added.
        Return (List.Add(value))
    End Function

End Class
End Namespace
