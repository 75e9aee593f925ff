' Maps rows of the ttec_rc_isis_terminal table to TerminalCom objects that hold a binary Data
' payload keyed by an ObjectID and SubID pair. The shared Create overloads load one row through
' DataHandler and build the object with the DataRow constructor, which marks it as already stored.
' Delete removes rows by the same key. Save picks INSERT or UPDATE from IsNewDatabaseObject and
' then clears that flag, so a later Save on the same instance updates. Each database method logs
' exceptions through Connection.LogException instead of rethrowing, and disposes its DataHandler
' in Finally.
Imports System.Data.SqlClient


Imports System.Data

Namespace TORBELIO.Terminal.TerminalData

#Region "[ TerminalCom ]"


    Public Class TerminalCom

#Region "[ TerminalCom : Constructors & Deconstructors ]"

        ''' <summary>
        ''' A new object starts with empty GUIDs and zero-length Data, and IsNewDatabaseObject stays
        ''' True from its field initializer, so the first Save inserts and assigns a fresh ObjectID.
        ''' </summary>
        Public Sub New()
            Me.m_ObjectId = Guid.Empty
            Me.m_SubLongID = Guid.Empty
            Me.m_Data = New Byte() {}
        End Sub

        ''' <summary>
        ''' Expects columns ObjectID, Data and SubID; a DBNull in any of them makes its CType cast
        ''' throw, which Create catches and logs, returning Nothing.
        ''' </summary>
        Public Sub New(ByVal reader As DataRow)

            Me.m_ObjectId = CType(reader("ObjectID"), Guid)

            Me.m_Data = CType(reader("Data"), Byte())

            Me.m_SubLongID = CType(reader("SubID"), Guid)

            ' A row read from the database is already stored, so Save on this instance issues an
            ' UPDATE.
            Me.m_IsNewDatabaseObject = False
        End Sub

#End Region

#Region "[ TerminalCom : Shared CRUD Methods ]"

        Public Shared Function Create(ByVal ObjectID As String) As TerminalCom
            ' New Guid throws on a malformed string before any query runs, and that exception is
            ' not caught in these overloads.
            Return Create(New Guid(ObjectID))
        End Function

        Public Shared Function Create(ByVal ObjectID As String, ByVal SubID As String) As TerminalCom
            Return Create(New Guid(ObjectID), New Guid(SubID))
        End Function

        Public Shared Function Create(ByVal ObjectID As Guid) As TerminalCom
            ' Guid.Empty is used as a real key value, so this matches only rows stored with that
            ' SubID, not rows with any SubID.
            Return Create(ObjectID, Guid.Empty)
        End Function

        Public Shared Function Create(ByVal ObjectID As Guid, ByVal SubID As Guid) As TerminalCom

            Dim EntityInstance As TerminalCom = Nothing

            Dim Reader As DataTable = Nothing

            Dim DataHandler As DataHandler = New DataHandler()

            Try

                DataHandler.CommandText = "Select * from ttec_rc_isis_terminal where ObjectID=@ObjectID and SubID=@SubID "
                DataHandler.Prarameter.Add("@ObjectID", ObjectID)
                DataHandler.Prarameter.Add("@SubID", SubID)

                ' EntityInstance stays Nothing when no row matches or when any exception is
                ' logged, so callers must check for Nothing.
                Reader = DataHandler.ExecuteReader()

                If Not Reader Is Nothing Then
                    ' If several rows share the key, only the first one is used.
                    If Reader.Rows.Count >= 1 Then

                        EntityInstance = New TerminalCom(Reader.Rows(0))

                    End If
                End If

            Catch ex As System.Exception
                Connection.LogException(ex)
            Finally

                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            Return (EntityInstance)

        End Function

        Public Shared Function Delete(ByVal ObjectID As Guid) As Integer
            Return Delete(ObjectID, Guid.Empty)
        End Function

        Public Shared Function Delete(ByVal ObjectID As Guid, ByVal SubID As Guid) As Integer

            Dim DataHandler As DataHandler = New DataHandler()

            Try

                DataHandler.CommandText = "Delete from ttec_rc_isis_terminal where ObjectID=@ObjectID and SubID=@SubID "
                DataHandler.Prarameter.Add("@ObjectID", ObjectID)
                DataHandler.Prarameter.Add("@SubID", SubID)

                ' Finally still runs after this Return, so the handler is disposed before the
                ' count reaches the caller; the Return 0 below is reached only after a logged
                ' exception.
                Return DataHandler.ExecuteNonQuery()

            Catch ex As System.Exception
                Connection.LogException(ex)
            Finally

                DataHandler.Dispose()
                DataHandler = Nothing

            End Try

            Return (0)

        End Function

#End Region

#Region "[ TerminalCom : Save Methods ]"

        Public Overridable Sub Save()

            Dim DataHandler As DataHandler = New DataHandler()

            Try

                If Me.IsNewDatabaseObject = True Then
                    ' A key is generated only when ObjectID is empty, so an ObjectID set by the
                    ' caller before the first Save is kept.
                    If Me.m_ObjectId.Equals(Guid.Empty) Then
                        Me.m_ObjectId = Guid.NewGuid()
                    End If
                    DataHandler.CommandText = "Insert into ttec_rc_isis_terminal(" & vbCrLf & " ObjectID, " & vbCrLf & " Data, " & vbCrLf & " SubID " & vbCrLf & ") values (" & vbCrLf & " @ObjectID, " & vbCrLf & " @Data, " & vbCrLf & " @SubID " & vbCrLf & ") " & vbCrLf & ""
                Else
                    ' The WHERE clause uses the object's current ObjectID and SubID, so the row
                    ' updated is the one matching those present values.
                    DataHandler.CommandText = "Update ttec_rc_isis_terminal " & vbCrLf & "Set " & vbCrLf & " ObjectID=@ObjectID, " & vbCrLf & " Data=@Data, " & vbCrLf & " SubID=@SubID " & vbCrLf & " Where ObjectID=@ObjectID and SubID=@SubID " & vbCrLf & ""
                End If

                DataHandler.Prarameter.Add("@ObjectID", Me.m_ObjectId)

                DataHandler.Prarameter.Add("@Data", Me.m_Data)

                DataHandler.Prarameter.Add("@SubID", Me.m_SubLongID)

                Dim RESULT As Integer

                RESULT = DataHandler.ExecuteNonQuery()

                ' The flag is cleared only if ExecuteNonQuery did not throw; after a failed insert
                ' it stays True, so the next Save retries the insert with the ObjectID already
                ' generated.
                Me.IsNewDatabaseObject = False
            Catch ex As Exception
                Connection.LogException(ex)
            Finally

                DataHandler.Dispose()
                DataHandler = Nothing

            End Try

        End Sub

#End Region

#Region "[ TerminalCom : Public Properties ]"

        Private m_Data As Byte()
        Public Overridable Property Data() As Byte()
            Get
                Return m_Data
            End Get
            Set(ByVal value As Byte())
                m_Data = value
            End Set
        End Property

        Private m_ObjectId As Guid
        Public Overridable Property ObjectiD() As Guid
            Get
                Return m_ObjectId
            End Get
            Set(ByVal value As Guid)
                m_ObjectId = value
            End Set
        End Property

        ''' <summary>
        ''' Backs the SubiD property and is written to the SubID column.
        ''' </summary>
        Private m_SubLongID As Guid
        Public Overridable Property SubiD() As Guid
            Get
                Return m_SubLongID
            End Get
            Set(ByVal value As Guid)
                m_SubLongID = value
            End Set
        End Property

#End Region

#Region "[ TerminalCom : Private Properties ]"

        Private m_IsNewDatabaseObject As Boolean = True
        Public Overridable Property IsNewDatabaseObject() As Boolean
            Get
                Return m_IsNewDatabaseObject
            End Get
            Set(ByVal value As Boolean)
                m_IsNewDatabaseObject = value
            End Set
        End Property

#End Region

    End Class

#End Region

#Region "[ TerminalData ]"


#End Region


End Namespace
