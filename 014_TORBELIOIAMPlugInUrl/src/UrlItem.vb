' Maps one row of the plugin's URL table to an object and moves it to and from the database
' through stored procedures on a caller-supplied IDataBaseAccess. The shared lookup, delete and
' list methods each clear the parameter list, set a procedure name, add their parameters and
' execute; lookups pass each returned row to the DataRow constructor. Save chooses insert or
' update from the IsNewDatabaseObject flag and, after an insert, takes the new ID from the
' returned row. Errors are written to the plugin trace; only Save rethrows, while the others
' return Nothing, 0 or a possibly partial list.
Option Explicit On
Option Strict On
Imports TORBELIO.IAM.ServicePlugin.Interfaces

Public Class UrlItem
    Inherits Object

#Region " Fields "
    ''' <summary>
    ''' True until the row is known to exist in the database; the DataRow constructor and Save clear
    ''' it, and Save reads it to pick insert or update.
    ''' </summary>
    Private m_IsNew As Boolean = True
    ''' <summary>
    ''' Stays 0 for a new item until Save reads the ID returned by the insert procedure.
    ''' </summary>
    Private m_ID As Integer = 0 'Id in DB
    Private m_AccessID As Integer = 0
    Private m_UserName As String = ""
    Private m_Password As String = ""
    Private m_UrlUrl As String = ""
    ''' <summary>
    ''' Bit combination of UrlFlags, stored in the database as its integer value.
    ''' </summary>
    Private m_UrlFlag As UrlFlags = UrlFlags.None

    ''' <summary>
    ''' Generic integer and string slots that are saved and loaded column for column; this class
    ''' gives them no meaning of its own.
    ''' </summary>
    Private m_UrlDataInt1 As Integer = 0
    Private m_UrlDataInt2 As Integer = 0
    Private m_UrlDataInt3 As Integer = 0
    Private m_UrlDataStr1 As String = ""
    Private m_UrlDataStr2 As String = ""
    Private m_UrlDataStr3 As String = ""

#End Region

    ''' <summary>
    ''' Creates a new Entry 
    ''' </summary>
    Public Sub New()
    End Sub


    ''' <summary>
    ''' Creates a Entry and fills the Object from a DataRow
    ''' </summary>
    ''' <param name="reader">a DataRow</param>
    Public Sub New(ByVal reader As DataRow)
        ' Columns are read by name, so the row must carry every column listed here; a DBNull value
        ' makes CInt or CStr throw, which Create, CreateByAccessID and GetList catch and trace.
        m_ID = CInt(reader("ID"))

        m_AccessID = CInt(reader("AccessID"))
        m_UserName = CStr(reader("UserName"))
        m_Password = CStr(reader("Password"))
        m_UrlUrl = CStr(reader("Url"))
        ' The stored integer is cast straight to the flags enum, so for example 3 becomes
        ' ShowToolbar Or DebugMode.
        m_UrlFlag = CType(reader("UrlFlags"), UrlFlags)

        m_UrlDataInt1 = CInt(reader("UrlDataInt1"))
        m_UrlDataInt2 = CInt(reader("UrlDataInt2"))
        m_UrlDataInt3 = CInt(reader("UrlDataInt3"))
        m_UrlDataStr1 = CStr(reader("UrlDataStr1"))
        m_UrlDataStr2 = CStr(reader("UrlDataStr2"))
        m_UrlDataStr3 = CStr(reader("UrlDataStr3"))

        ' Marks the item as stored so that a later Save updates instead of inserting.
        m_IsNew = False
    End Sub

    ''' <summary>
    ''' Gets a Entry
    ''' </summary>
    ''' <param name="DB">DB Access</param>
    ''' <param name="iD">ID of the object</param>
    ''' <returns>the Entry or Nothing if not Exits</returns>
    Public Shared Function Create(ByVal DB As IDataBaseAccess, ByVal iD As Integer) As UrlItem
        ' Stays Nothing when the procedure returns no table or no rows, or when it throws.
        Dim chk As UrlItem = Nothing
        Dim Result As DataTable = Nothing

        Try
            ' The DB object is reused between calls, so parameters left over from the previous
            ' command are removed first.
            DB.Prarameter.Clear()
            DB.CommandType = CommandType.StoredProcedure
            DB.CommandText = "PluginUrl_Get"
            DB.Prarameter.Add("@ID", iD)
            Result = DB.ExecuteReader()
            If Result Is Nothing Then Exit Try
            If Result.Rows.Count <= 0 Then Exit Try

            ' Only the first row is used.
            chk = New UrlItem(Result.Rows(0))
        Catch ex As Exception
            Call PlugInInformation.WriteTraceLine("Error on UrlItem.Create: " & ex.ToString)
        End Try
        Return chk
    End Function

    ''' <summary>
    ''' Works like Create but looks up by AccessID through a separate procedure; if several rows
    ''' match, only the first becomes the result.
    ''' </summary>
    Public Shared Function CreateByAccessID(ByVal DB As IDataBaseAccess, ByVal AccessID As Integer) As UrlItem
        Dim chk As UrlItem = Nothing
        Dim Result As DataTable = Nothing

        Try
            DB.Prarameter.Clear()
            DB.CommandType = CommandType.StoredProcedure
            DB.CommandText = "UrlItem_GetByAccessID"
            DB.Prarameter.Add("@AccessID", AccessID)
            Result = DB.ExecuteReader()
            If Result Is Nothing Then Exit Try
            If Result.Rows.Count <= 0 Then Exit Try

            chk = New UrlItem(Result.Rows(0))
        Catch ex As Exception
            Call PlugInInformation.WriteTraceLine("Error on UrlItem.Create: " & ex.ToString)
        End Try
        Return chk
    End Function

    ''' <summary>
    ''' Deletes a Entry
    ''' </summary>
    ''' <param name="DB">DB Access</param>
    ''' <param name="iD">ID of the object</param>
    ''' <returns>the number of affected rows, 0 on error</returns>
    Public Shared Function Delete(ByVal DB As IDataBaseAccess, ByVal iD As Integer) As Integer
        Try
            DB.Prarameter.Clear()
            DB.CommandType = CommandType.StoredProcedure
            DB.CommandText = "PluginUrl_Delete"
            DB.Prarameter.Add("@ID", iD)
            ' Returns the affected-row count reported by the database.
            Return DB.ExecuteNonQuery()
        Catch ex As Exception
            Call PlugInInformation.WriteTraceLine("Error on UrlItem.Create: " & ex.ToString)
        End Try
        ' Nothing converts to 0 for an Integer, so a call that throws returns 0.
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes rows by AccessID with the same error handling as Delete, returning 0 when the call
    ''' throws.
    ''' </summary>
    Public Shared Function DeleteByAccessID(ByVal DB As IDataBaseAccess, ByVal AccessiD As Integer) As Integer
        Try
            DB.Prarameter.Clear()
            DB.CommandType = CommandType.StoredProcedure
            DB.CommandText = "UrlItem_DeleteByAccessID"
            DB.Prarameter.Add("@AccessID", AccessiD)
            Return DB.ExecuteNonQuery()
        Catch ex As Exception
            Call PlugInInformation.WriteTraceLine("Error on UrlItem.Create: " & ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets a List with all UrlItem
    ''' </summary>
    ''' <param name="DB">DB Access</param>
    ''' <returns>a list of UrlItem</returns>
    Public Shared Function GetList(ByVal DB As IDataBaseAccess) As UrlItemCollection
        ' Created before the query so the caller always gets a collection, empty when nothing is
        ' found.
        Dim theList As New UrlItemCollection
        Dim Result As DataTable = Nothing

        Try
            DB.Prarameter.Clear()
            DB.CommandType = CommandType.StoredProcedure
            DB.CommandText = "PluginUrl_List"
            Result = DB.ExecuteReader()
            If Result Is Nothing Then Exit Try
            If Result.Rows.Count <= 0 Then Exit Try

            For Each row As DataRow In Result.Rows
                ' If one row fails to convert, the loop stops and the rows already added are still
                ' returned.
                theList.Add(New UrlItem(row))
            Next
        Catch ex As Exception
            Call PlugInInformation.WriteTraceLine("Error on UrlItem.Create: " & ex.ToString)
        End Try

        Return theList
    End Function

    ''' <summary>
    ''' Saves the UrlItem into the Database and Update the ID of the Base.
    ''' Executes a new insert or update
    ''' </summary>
    ''' <param name="DB">DB Access</param>
    ''' <remarks>After Call the ID of the Base is the DB ID!!</remarks>
    Public Overridable Sub Save(ByVal DB As IDataBaseAccess)

        Dim result As DataTable = Nothing
        Try
            DB.Prarameter.Clear()

            DB.CommandType = CommandType.StoredProcedure
            ' An insert sends no @ID, while an update adds the current ID first so the procedure
            ' knows which row to change.
            If IsNewDatabaseObject = True Then
                DB.CommandText = "PluginUrl_New"
            Else
                DB.Prarameter.Add("@ID", ID)
                DB.CommandText = "PluginUrl_Change"
            End If

            DB.Prarameter.Add("@AccessID", AccessID)
            DB.Prarameter.Add("@UserName", UserName)
            DB.Prarameter.Add("@Password", Password)

            DB.Prarameter.Add("@Url", UrlUrl)
            ' Flags are sent as an integer; for example, ShowToolbar Or DebugMode goes out as 3.
            DB.Prarameter.Add("@UrlFlags", CInt(UrlFlag))
            DB.Prarameter.Add("@UrlDataInt1", UrlDataInt1)
            DB.Prarameter.Add("@UrlDataInt2", UrlDataInt2)
            DB.Prarameter.Add("@UrlDataInt3", UrlDataInt3)
            DB.Prarameter.Add("@UrlDataStr1", UrlDataStr1)
            DB.Prarameter.Add("@UrlDataStr2", UrlDataStr2)
            DB.Prarameter.Add("@UrlDataStr3", UrlDataStr3)


            ' Executed as a reader so that a returned row can supply the ID.
            result = DB.ExecuteReader()

            If Not result Is Nothing Then
                If result.Rows.Count > 0 Then
                    ' m_ID is replaced only when a row comes back; otherwise it keeps its previous
                    ' value.
                    m_ID = Convert.ToInt32(result.Rows(0)("ID"))
                End If
            End If

            ' Set even when no ID row came back, so the next Save updates using whatever ID is
            ' current.
            IsNewDatabaseObject = False
        Catch ex As Exception
            Call PlugInInformation.WriteTraceLine("Error on UrlItem.Create: " & ex.ToString)
            ' Unlike the other methods, Save rethrows after tracing so the caller learns that the
            ' write failed.
            Throw
        End Try
    End Sub

#Region " Properties "
    Public Overridable Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Integer)
            m_ID = Value
        End Set
    End Property

    ''' <summary>
    ''' Decides whether Save inserts or updates; setting it True on a loaded item makes the next
    ''' Save insert a new row.
    ''' </summary>
    Public Overridable Property IsNewDatabaseObject() As Boolean
        Get
            Return m_IsNew
        End Get
        Set(ByVal Value As Boolean)
            m_IsNew = Value
        End Set
    End Property

    ''' <summary>
    ''' Values are combined bitwise, so any new member needs its own bit.
    ''' </summary>
    <Flags()> _
    Public Enum UrlFlags
        None = 0
        ShowToolbar = 1
        DebugMode = 2
    End Enum

    Public Property AccessID() As Integer
        Get
            Return m_AccessID
        End Get
        Set(ByVal Value As Integer)
            m_AccessID = Value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return m_UserName
        End Get
        Set(ByVal Value As String)
            m_UserName = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return m_Password
        End Get
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property
    Public Property UrlFlag() As UrlFlags
        Get
            Return m_UrlFlag
        End Get
        Set(ByVal Value As UrlFlags)
            m_UrlFlag = Value
        End Set
    End Property
    Public Property UrlDataInt1() As Integer
        Get
            Return m_UrlDataInt1
        End Get
        Set(ByVal Value As Integer)
            m_UrlDataInt1 = Value
        End Set
    End Property
    Public Property UrlDataInt2() As Integer
        Get
            Return m_UrlDataInt2
        End Get
        Set(ByVal Value As Integer)
            m_UrlDataInt2 = Value
        End Set
    End Property
    Public Property UrlDataInt3() As Integer
        Get
            Return m_UrlDataInt3
        End Get
        Set(ByVal Value As Integer)
            m_UrlDataInt3 = Value
        End Set
    End Property
    Public Property UrlDataStr1() As String
        Get
            Return m_UrlDataStr1
        End Get
        Set(ByVal Value As String)
            m_UrlDataStr1 = Value
        End Set
    End Property
    Public Property UrlDataStr2() As String
        Get
            Return m_UrlDataStr2
        End Get
        Set(ByVal Value As String)
            m_UrlDataStr2 = Value
        End Set
    End Property
    Public Property UrlDataStr3() As String
        Get
            Return m_UrlDataStr3
        End Get
        Set(ByVal Value As String)
            m_UrlDataStr3 = Value
        End Set
    End Property

    Public Property UrlUrl() As String
        Get
            Return m_UrlUrl
        End Get
        Set(ByVal Value As String)
            m_UrlUrl = Value
        End Set
    End Property

#End Region
End Class
