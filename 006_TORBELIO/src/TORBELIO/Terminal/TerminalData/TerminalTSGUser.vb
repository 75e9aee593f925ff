' Maps one stored user record to a TerminalTSGUser object and back, and provides a typed
' collection for lists. The record ties a UserID and a TSGServer value to TSGUser and TSGPassword,
' plus Enabled and IsPoolUser flags. It follows the same pattern as the server class: each shared
' lookup and Save creates a DataHandler, names a stored procedure, adds Prarameter entries and
' converts returned rows through the DataRow constructor. Exceptions inside the Try are logged
' through Connection.LogException without being rethrown, and the handler is disposed in Finally.
' IsNewDatabaseObject chooses insert or update in Save.
Option Explicit On 

Imports System.Data.SqlClient

Namespace TORBELIO.Terminal.TerminalData
#Region "TerminalTSGUser"
Public Class TerminalTSGUser

    Public Sub New()
    End Sub


    ''' <summary>
    ''' Reads seven columns by name with implicit conversion; a missing column or an unconvertible
    ''' value throws. Inside the lookups' Try blocks that exception is logged, so Create returns
    ''' Nothing and a list returns only the rows added before the failure.
    ''' </summary>
    Public Sub New(ByVal reader As DataRow)
        m_ID = reader("ID")
        m_TSGServer = reader("TSGServer")
        m_UserID = reader("UserID")
        m_TSGUser = reader("TSGUser")
        m_TSGPassword = reader("TSGPassword")
        m_Enabled = reader("Enabled")
        m_IsPoolUser = reader("IsPoolUser")

        m_IsNewDatabaseObject = False
    End Sub

    ''' <summary>
    ''' Builds the user from the first returned row, or returns Nothing when no row comes back or an
    ''' exception was logged.
    ''' </summary>
    Public Shared Function Create(ByVal iD As Integer) As TerminalTSGUser
        Dim ret As TerminalTSGUser = Nothing
        Dim reader As DataTable = Nothing
        Dim handler As New DataHandler

        Try
            With handler
                .CommandText = ("Terminal_TSGUser_GetByID")
                .Prarameter.Add("ID", iD)
                reader = .ExecuteReader()
                If Not reader Is Nothing Then
                    If (reader.Rows.Count > 0) Then ret = New TerminalTSGUser(reader.Rows(0))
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
    ''' Returns the ExecuteNonQuery result of the delete procedure, or 0 after a logged exception;
    ''' Finally still disposes the handler after the Return inside Try.
    ''' </summary>
    Public Shared Function Delete(ByVal iD As Integer) As Integer
        Dim handler As New DataHandler
        Try
            With handler
                .CommandText = ("Terminal_TSGUser_Delete")
                .Prarameter.Add("ID", iD)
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
    ''' The collection exists before the Try, so an empty collection, not Nothing, comes back when
    ''' there are no rows or the call fails.
    ''' </summary>
    Public Shared Function GetList() As TerminalTSGUserCollection
        Dim ret As New TerminalTSGUserCollection()
        Dim reader As DataTable = Nothing
        Dim handler As New DataHandler

        Try
            With handler
                .CommandText = ("Terminal_TSGUser_GetList")
                reader = .ExecuteReader()

                If Not reader Is Nothing Then
                    If (reader.Rows.Count > 0) Then
                        Dim drow As DataRow
                        For Each drow In reader.Rows
                            ret.Add(New TerminalTSGUser(drow))
                        Next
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
    ''' Sends ServerID under the same parameter name that Save fills from the TSGServer property.
    ''' Like GetList, it returns an empty collection rather than Nothing.
    ''' </summary>
    Public Shared Function GetListByServerID(ByVal ServerID As Integer) As TerminalTSGUserCollection
        Dim ret As New TerminalTSGUserCollection()
        Dim reader As DataTable = Nothing
        Dim handler As New DataHandler

        Try
            With handler
                .CommandText = ("Terminal_TSGUser_GetListByServerID")
                .Prarameter.Add("TSGServer", ServerID)
                reader = .ExecuteReader()

                If Not reader Is Nothing Then
                    If (reader.Rows.Count > 0) Then
                        Dim drow As DataRow
                        For Each drow In reader.Rows
                            ret.Add(New TerminalTSGUser(drow))
                        Next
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
    ''' Sends ID only for the update, then the six value parameters. When a row comes back, its ID
    ''' column replaces m_ID. The flag is cleared only when nothing threw, so a failed insert is
    ''' retried as an insert on the next Save.
    ''' </summary>
    Public Overridable Sub Save()
        Dim reader As DataTable = Nothing
        Dim handler As New DataHandler
        Try
            If (IsNewDatabaseObject = True) Then
                handler.CommandText = ("Terminal_TSGUser_Insert")
            Else
                handler.Prarameter.Add("ID", Me.ID)
                handler.CommandText = ("Terminal_TSGUser_Update")
            End If

            handler.Prarameter.Add("TSGServer", Me.TSGServer)
            handler.Prarameter.Add("UserID", Me.UserID)
            handler.Prarameter.Add("TSGUser", Me.TSGUser)
            handler.Prarameter.Add("TSGPassword", Me.TSGPassword)
            handler.Prarameter.Add("Enabled", Me.Enabled)
            handler.Prarameter.Add("IsPoolUser", Me.IsPoolUser)
            reader = handler.ExecuteReader()
            If Not reader Is Nothing AndAlso reader.Rows.Count > 0 Then m_ID = Convert.ToInt32(reader.Rows(0)("ID"))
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
    Private m_IsPoolUser As Boolean = False
    ''' <summary>
    ''' TSGPassword and TSGUser default to Nothing rather than an empty string, so a new object
    ''' saved without setting them passes Nothing to Prarameter.Add.
    ''' </summary>
    Private m_TSGPassword As String = Nothing
    Private m_TSGServer As Integer = 0
    Private m_TSGUser As String = Nothing
    Private m_UserID As Integer = 0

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

    Public Overridable Property IsPoolUser() As Boolean
        Get
            Return m_IsPoolUser
        End Get
        Set(ByVal value As Boolean)
            m_IsPoolUser = value
        End Set
    End Property

    Public Overridable Property TSGPassword() As String
        Get
            Return m_TSGPassword
        End Get
        Set(ByVal value As String)
            m_TSGPassword = value
        End Set
    End Property

    Public Overridable Property TSGServer() As Integer
        Get
            Return m_TSGServer
        End Get
        Set(ByVal value As Integer)
            m_TSGServer = value
        End Set
    End Property

    Public Overridable Property TSGUser() As String
        Get
            Return m_TSGUser
        End Get
        Set(ByVal value As String)
            m_TSGUser = value
        End Set
    End Property

    Public Overridable Property UserID() As Integer
        Get
            Return m_UserID
        End Get
        Set(ByVal value As Integer)
            m_UserID = value
        End Set
    End Property

End Class
#End Region

#Region "TerminalTSGUserCollection"
''' <summary>
''' Typed CollectionBase wrapper for TerminalTSGUser items, returned by GetList and
''' GetListByServerID.
''' </summary>
Public Class TerminalTSGUserCollection
    Inherits CollectionBase
    Public Overridable Function Add(ByVal value As TerminalTSGUser) As Integer
        Return (MyBase.List.Add(value))
    End Function

    Default Public Overridable ReadOnly Property Item(ByVal index As Integer) As TerminalTSGUser
        Get
            ' An index outside 0 to Count - 1 throws ArgumentOutOfRangeException from
            ' CollectionBase.
            Return CType(MyBase.List.Item(index), TerminalTSGUser)
        End Get
    End Property

End Class
#End Region

End Namespace
