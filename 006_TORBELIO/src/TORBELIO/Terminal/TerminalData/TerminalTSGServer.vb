' Maps one stored server record to a TerminalTSGServer object and back, and provides a typed
' collection for lists. Each shared lookup and Save follows the same pattern: create a
' DataHandler, set a stored procedure name and its Prarameter entries, and run it. Each returned
' DataRow becomes an object through the DataRow constructor. Any exception is logged through
' Connection.LogException, and the handler is disposed in Finally. Exceptions inside the Try are
' not rethrown, so callers get Nothing, 0 or an empty collection instead. IsNewDatabaseObject
' decides whether Save inserts or updates.
Option Explicit On 

Imports System.Data.SqlClient

Namespace TORBELIO.Terminal.TerminalData
#Region "TerminalTSGServer"
Public Class TerminalTSGServer

    ''' <summary>
    ''' Leaves every field at its declared default, including IsNewDatabaseObject True, so a later
    ''' Save runs the insert procedure.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies the columns into the fields by name with implicit conversion, so the row must carry
    ''' all seven columns with values convertible to each field's type or the assignment throws. It
    ''' then marks the object as already stored so Save updates it.
    ''' </summary>
    Public Sub New(ByVal reader As DataRow)
        m_ID = reader("ID")
        m_TSGServerName = reader("TSGServerName")
        m_TSGAddress = reader("TSGAddress")
        m_TSGDescription = reader("TSGDescription")
        m_TSGType = reader("TSGType")
        m_TSGCertFile = reader("TSGCertFile")
        m_Enabled = reader("Enabled")

        m_IsNewDatabaseObject = False
    End Sub

    ''' <summary>
    ''' Only the first returned row is used; the result is Nothing when no row comes back or when an
    ''' exception was logged.
    ''' </summary>
    Public Shared Function Create(ByVal iD As Integer) As TerminalTSGServer
        Dim ret As TerminalTSGServer = Nothing
        Dim reader As DataTable = Nothing
        Dim handler As New DataHandler

        Try
            With handler
                .CommandText = ("Terminal_TSGServer_GetByID")
                .Prarameter.Add("ID", iD)
                reader = .ExecuteReader()
                If Not reader Is Nothing AndAlso reader.Rows.Count > 0 Then ret = New TerminalTSGServer(reader.Rows(0))
            End With
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            handler.Dispose()
            handler = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns the ExecuteNonQuery result of the delete procedure, or 0 when an exception was
    ''' logged.
    ''' </summary>
    Public Shared Function Delete(ByVal iD As Integer) As Integer
        Dim handler As New DataHandler
        Try
            With handler
                .CommandText = ("Terminal_TSGServer_Delete")
                .Prarameter.Add("ID", iD)
                ' A Return inside Try still runs the Finally block before leaving, so the handler
                ' is disposed on this path too.
                Return .ExecuteNonQuery()
            End With
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            handler.Dispose()
            handler = Nothing
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Matches on the TSGAddress parameter and builds an object from the first row only, or returns
    ''' Nothing when there is no row or an exception was logged.
    ''' </summary>
    Public Shared Function GetByAddress(ByVal Address As String) As TerminalTSGServer
        Dim ret As TerminalTSGServer = Nothing
        Dim reader As DataTable = Nothing
        Dim handler As New DataHandler

        Try
            With handler
                .CommandText = ("Terminal_TSGServer_GetByAddress")
                .Prarameter.Add("TSGAddress", Address)
                reader = .ExecuteReader()
                If Not reader Is Nothing Then
                    If (reader.Rows.Count > 0) Then ret = New TerminalTSGServer(reader.Rows(0))
                End If
            End With
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            handler.Dispose()
            handler = Nothing
        End Try
        Return ret
    End Function

    Public Shared Function GetByName(ByVal Name As String) As TerminalTSGServer
        ' Backslashes are removed before the lookup, so AB\CD is searched as ABCD. A Nothing Name
        ' throws here, outside the Try, so that exception reaches the caller without being logged.
        Name = Name.Replace("\", "")
        Dim ret As TerminalTSGServer = Nothing
        Dim reader As DataTable = Nothing
        Dim handler As New DataHandler

        Try
            With handler
                .CommandText = ("Terminal_TSGServer_GetByName")
                .Prarameter.Add("TSGServerName", Name)
                reader = .ExecuteReader()

                If Not reader Is Nothing Then
                    If reader.Rows.Count > 0 Then
                        ret = New TerminalTSGServer(reader.Rows(0))

                    End If
                End If
            End With
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            handler.Dispose()
            handler = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' The collection is created before the Try, so callers get an empty collection, never Nothing,
    ''' when there are no rows or an exception was logged. If a later row fails to convert, the rows
    ''' already added are still returned.
    ''' </summary>
    Public Shared Function GetList() As TerminalTSGServerCollection
        Dim ret As New TerminalTSGServerCollection()
        Dim reader As DataTable = Nothing
        Dim handler As New DataHandler

        Try
            With handler
                .CommandText = ("Terminal_TSGServer_GetList")
                reader = .ExecuteReader()

                If Not reader Is Nothing AndAlso reader.Rows.Count > 0 Then
                    Dim drow As DataRow
                    For Each drow In reader.Rows
                        ret.Add(New TerminalTSGServer(drow))
                    Next
                End If
            End With
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            handler.Dispose()
            handler = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Differs from GetList only in the stored procedure it runs.
    ''' </summary>
    Public Shared Function GetListEnable() As TerminalTSGServerCollection
        Dim ret As New TerminalTSGServerCollection()
        Dim reader As DataTable = Nothing
        Dim handler As New DataHandler

        Try
            With handler
                .CommandText = ("Terminal_TSGServer_GetListEnable")
                reader = .ExecuteReader()

                If Not reader Is Nothing AndAlso reader.Rows.Count > 0 Then
                    Dim drow As DataRow
                    For Each drow In reader.Rows
                        ret.Add(New TerminalTSGServer(drow))
                    Next
                End If
            End With
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            handler.Dispose()
            handler = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Inserts when IsNewDatabaseObject is True and otherwise updates the row with this ID. ID is
    ''' sent only for the update, and the same six value parameters follow in both cases.
    ''' </summary>
    Public Overridable Sub Save()
        Dim reader As DataTable = Nothing
        Dim handler As New DataHandler
        Try
            If (Me.IsNewDatabaseObject) Then
                handler.CommandText = ("Terminal_TSGServer_Insert")
            Else
                handler.Prarameter.Add("ID", Me.ID)
                handler.CommandText = ("Terminal_TSGServer_Update")
            End If

            handler.Prarameter.Add("TSGServerName", Me.TSGServerName)
            handler.Prarameter.Add("TSGAddress", Me.TSGAddress)
            handler.Prarameter.Add("TSGDescription", Me.TSGDescription)
            handler.Prarameter.Add("TSGCertFile", Me.TSGCertFile)
            handler.Prarameter.Add("Enabled", Me.Enabled)
            handler.Prarameter.Add("TSGType", Me.TSGType)

            ' ExecuteReader lets the procedure return the row's ID. When at least one row comes
            ' back, its ID column replaces m_ID; for example, an insert returning 42 leaves ID =
            ' 42.
            reader = handler.ExecuteReader()

            If Not reader Is Nothing AndAlso reader.Rows.Count > 0 Then m_ID = Convert.ToInt32(reader.Rows(0)("ID"))
            ' Reached only when nothing above threw, so a failed insert leaves the flag True and
            ' the next Save tries the insert again.
            Me.IsNewDatabaseObject = False

        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            handler.Dispose()
            handler = Nothing
        End Try
    End Sub

#Region "Attributes"
    Private m_Enabled As Boolean
    Private m_ID As Integer = 0
    ''' <summary>
    ''' True for objects built with the parameterless constructor; the DataRow constructor and a
    ''' successful Save set it False.
    ''' </summary>
    Private m_IsNewDatabaseObject As Boolean = True
    Private m_TSGAddress As String = ""
    Private m_TSGCertFile As String = ""
    Private m_TSGDescription As String = ""
    Private m_TSGServerName As String = ""
    Private m_TSGType As Integer = 0

#End Region

    Public Overridable Property Enabled() As Boolean
        Get
            Return m_Enabled
        End Get
        Set(ByVal value As Boolean)
            m_Enabled = value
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

    Public Overridable Property IsNewDatabaseObject() As Boolean
        Get
            Return m_IsNewDatabaseObject
        End Get
        Set(ByVal value As Boolean)
            m_IsNewDatabaseObject = value
        End Set
    End Property

    Public Overridable Property TSGAddress() As String
        Get
            Return m_TSGAddress
        End Get
        Set(ByVal value As String)
            m_TSGAddress = value
        End Set
    End Property

    Public Overridable Property TSGCertFile() As String
        Get
            Return m_TSGCertFile
        End Get
        Set(ByVal Value As String)
            m_TSGCertFile = Value
        End Set
    End Property

    Public Overridable Property TSGDescription() As String
        Get
            Return m_TSGDescription
        End Get
        Set(ByVal value As String)
            m_TSGDescription = value
        End Set
    End Property

    Public Overridable Property TSGServerName() As String
        Get
            Return m_TSGServerName
        End Get
        Set(ByVal value As String)
            m_TSGServerName = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the name unchanged when Enabled and with a suffix otherwise, so a disabled server
    ''' named Gate1 shows as Gate1(Disable).
    ''' </summary>
    Public Overridable ReadOnly Property TSGServerNameState() As String
        Get
            If Me.Enabled Then
                Return m_TSGServerName
            Else
                Return m_TSGServerName & "(Disable)"
            End If
        End Get
    End Property
    Public Overridable Property TSGType() As Integer
        Get
            Return m_TSGType
        End Get
        Set(ByVal Value As Integer)
            m_TSGType = Value
        End Set
    End Property

End Class
#End Region

#Region "TerminalTSGServerCollection"
''' <summary>
''' Typed CollectionBase wrapper for TerminalTSGServer items, filled by GetList and GetListEnable.
''' </summary>
Public Class TerminalTSGServerCollection
    Inherits CollectionBase
    Public Overridable Function Add(ByVal value As TerminalTSGServer) As Integer
        ' Returns the zero-based position where the item was appended.
        Return (MyBase.List.Add(value))
    End Function

    Default Public Overridable ReadOnly Property Item(ByVal index As Integer) As TerminalTSGServer
        Get
            ' CollectionBase throws ArgumentOutOfRangeException for an index outside 0 to Count -
            ' 1.
            Return CType(MyBase.List.Item(index), TerminalTSGServer)
        End Get
    End Property

End Class
#End Region

End Namespace
