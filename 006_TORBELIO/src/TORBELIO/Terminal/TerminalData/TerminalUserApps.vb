' Maps user-to-app assignment records between a database and objects. The shared functions run
' named stored procedures through DataHandler and turn the returned DataRows into instances, and
' Save writes an instance back. Each database call creates its own DataHandler and disposes it in
' Finally. Exceptions are logged through Connection.LogException and not thrown, so callers get
' Nothing, an empty collection or 0. IsNewDatabaseObject links loading and saving: the row
' constructors clear it, so Save updates loaded rows and inserts instances built with New().
' AppData holds the linked TerminalAppsBase, filled either from the same joined row or lazily from
' AppID.
Namespace TORBELIO.Terminal.TerminalData
Public Class TerminalUserApps

#Region "Feaures"

#Region "Feaures (Flags)"

    ''' <summary>
    ''' The values are separate bits, so both options together are 3. The value is stored as an
    ''' integer and read back with CType, which converts any integer without checking it against the
    ''' members.
    ''' </summary>
    Public Enum TerminalUserAppsFlags
        None = 0
        AutoRun = 1
        ShowInStarter = 2
    End Enum

#End Region   'End Region Feaures (Flags)

#End Region    '#End Region "Feaures"

#Region "Feaures (Shared)"

#Region "Feaures (Create Instance)"


    ''' <summary>
    ''' Looks up the record with the given id and uses only the first row of the result. It returns
    ''' Nothing when the procedure returns no rows or any step throws.
    ''' </summary>
    Public Shared Function Create(ByVal iD As Integer) As TerminalUserApps
        Dim ret As TerminalUserApps = Nothing
        Dim dt As DataTable = Nothing
        Dim objDH As DataHandler = New DataHandler
        Try
            objDH.CommandText = "torbelio_CreateTerminalUserApps"
            objDH.Prarameter.Add("@iD", iD)

            dt = objDH.ExecuteReader
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    ret = New TerminalUserApps(dt.Rows(0))
                End If
            End If

        Catch ex As Exception
            ' Exceptions are logged and swallowed here, including cast failures from the row
            ' constructor, so ret stays Nothing.
            Connection.LogException(ex)
        Finally
            ' This runs on every path, including after an exception, so each call releases its own
            ' handler.
            objDH.Dispose()
            objDH = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Follows the same pattern as Create, keyed by user and app; any rows after the first are
    ''' ignored.
    ''' </summary>
    Public Shared Function LoadByUserAndApp(ByVal UserID As Integer, ByVal AppID As Integer) As TerminalUserApps
        Dim ret As TerminalUserApps = Nothing
        Dim dt As DataTable = Nothing
        Dim objDH As DataHandler = New DataHandler
        Try
            objDH.CommandText = "torbelio_LoadTerminalUserAppsByUserAndApp"
            objDH.Prarameter.Add("@UserID", UserID)
            objDH.Prarameter.Add("@AppID", AppID)

            dt = objDH.ExecuteReader
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    ret = New TerminalUserApps(dt.Rows(0))
                End If
            End If

        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            objDH.Dispose()
            objDH = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Follows the same pattern, keyed by access list and app instead of user.
    ''' </summary>
    Public Shared Function LoadByAccessListAndApp(ByVal AccessListID As Integer, ByVal AppID As Integer) As TerminalUserApps
        Dim ret As TerminalUserApps = Nothing
        Dim dt As DataTable = Nothing
        Dim objDH As DataHandler = New DataHandler
        Try
            objDH.CommandText = "torbelio_LoadTerminalUserAppsByAccessListAndApp"
            objDH.Prarameter.Add("@AccessListID", AccessListID)
            objDH.Prarameter.Add("@AppID", AppID)

            dt = objDH.ExecuteReader
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    ret = New TerminalUserApps(dt.Rows(0))
                End If
            End If

        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            objDH.Dispose()
            objDH = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns the count from ExecuteNonQuery. When an exception is logged, the function ends
    ''' without a Return and VB yields the default 0, so 0 means either nothing was deleted or the
    ''' call failed.
    ''' </summary>
    Public Shared Function Delete(ByVal iD As Integer) As Integer
        Dim objDH As DataHandler = New DataHandler
        Try
            objDH.CommandText = "torbelio_DeleteTerminalUserApps"
            objDH.Prarameter.Add("@iD", iD)
            Return objDH.ExecuteNonQuery()

        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            objDH.Dispose()
            objDH = Nothing
        End Try
    End Function

#End Region   'End Region Feaures (Create Instance)

    ''' <summary>
    ''' Adds one instance per row. The collection is created up front, so callers get an empty
    ''' collection rather than Nothing when no rows come back or the call fails. If a row fails to
    ''' convert, the rows already added are kept and the later ones are dropped.
    ''' </summary>
    Public Shared Function GetListByUserAndAccessListID(ByVal UserID As Integer, ByVal AccessListID As Integer) As TerminalUserAppsCollection

        Dim ret As TerminalUserAppsCollection = New TerminalUserAppsCollection
        Dim dt As DataTable = Nothing
        Dim objDH As DataHandler = New DataHandler
        Try
            objDH.CommandText = "torbelio_SelectTerminalUserAppsByUserAndAccessListID"
            objDH.Prarameter.Add("@UserID", UserID)
            objDH.Prarameter.Add("@AccessListID", AccessListID)
            dt = objDH.ExecuteReader
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    For Each r As DataRow In dt.Rows
                        ret.Add(New TerminalUserApps(r))
                    Next r
                End If
            End If

        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            objDH.Dispose()
            objDH = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' The joined result carries both assignment and app columns, so the id comes from "UserAppsID"
    ''' instead of "iD". The same row also builds the TerminalAppsBase.
    ''' </summary>
    Public Shared Function GetListByUserAndAccessListIDWithAppData(ByVal UserID As Integer, ByVal AccessListID As Integer) As TerminalUserAppsCollection

        Dim ret As TerminalUserAppsCollection = New TerminalUserAppsCollection
        Dim dt As DataTable = Nothing
        Dim objDH As DataHandler = New DataHandler
        Try
            objDH.CommandText = "torbelio_SelectTerminalUserAppsByUserAndAccessListIDWithAppData"
            objDH.Prarameter.Add("@UserID", UserID)
            objDH.Prarameter.Add("@AccessListID", AccessListID)
            dt = objDH.ExecuteReader
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    For Each r As DataRow In dt.Rows
                        Dim _tua As TerminalUserApps = New TerminalUserApps(r, "UserAppsID")
                        ' Setting myData directly lets AppData return this object without a
                        ' separate Create call for each item.
                        _tua.myData = New TerminalAppsBase(r)
                        ret.Add(_tua)
                    Next r
                End If
            End If

        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            objDH.Dispose()
            objDH = Nothing
        End Try
        Return ret
    End Function


#End Region    '#End Region "Feaures (Shared)"

#Region "Feaures (Structuur)"
    ''' <summary>
    ''' IsNewDatabaseObject keeps its initializer value True, so the first Save of such an instance
    ''' inserts.
    ''' </summary>
    Public Sub New()
        myiD = 0
        myUserID = 0
        myAccessListID = 0
        myAppAccessFlags = TerminalUserAppsFlags.None
        myData = Nothing
        myOrderNr = 0
    End Sub

    ''' <summary>
    ''' Plain table rows name their id column "iD".
    ''' </summary>
    Public Sub New(ByVal reader As DataRow)
        Me.New(reader, "iD")
    End Sub

    ''' <summary>
    ''' Every listed column must exist. A DBNull in any of them makes CType or CInt throw, and the
    ''' loader that called this logs the exception. NameID lets joined results supply a renamed id
    ''' column.
    ''' </summary>
    Public Sub New(ByVal reader As DataRow, ByVal NameID As String)
        myiD = 0
        myUserID = 0
        myAccessListID = 0
        myAppAccessFlags = TerminalUserAppsFlags.None
        myData = Nothing
        myiD = CType(reader(NameID), Int32)
        myUserID = CType(reader("UserID"), Int32)
        myAppID = CType(reader("AppID"), Int32)
        myAccessListID = CType(reader("AccessListID"), Int32)
        myAppAccessFlags = CType(reader("AccessAppFlags"), TerminalUserAppsFlags)
        myAppCmdArgs = CType(reader("AppCmdArgs"), String)
        myOrderNr = CInt(reader("OrderNr"))
        ' Marks the instance as already stored, so Save updates it by id instead of inserting it.
        myIsNewDatabaseObject = False
    End Sub

    ''' <summary>
    ''' Copies every instance field declared on TerminalUserApps by reflection. The copy is shallow,
    ''' so the clone shares the same TerminalAppsBase in myData. It also keeps myiD and
    ''' myIsNewDatabaseObject, so saving a clone of a loaded row updates that same row. Fields added
    ''' by a derived class are not copied, and the result is always a plain TerminalUserApps.
    ''' </summary>
    Public Function Clone() As TerminalUserApps
        Dim objNew As TerminalUserApps = New TerminalUserApps
        Dim miArray As System.Reflection.FieldInfo() = GetType(TerminalUserApps).GetFields(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
        Dim mi As System.Reflection.FieldInfo
        For Each mi In miArray
            mi.SetValue(objNew, mi.GetValue(Me))
        Next
        Return objNew
    End Function

#End Region  'End Region "Feaures (Structuur)"

#Region "Feaures (Properties)"
#Region "ID"
    Private myiD As Int32 = 0
    Public Overridable Property ID() As Int32
        Get
            Return myiD
        End Get
        Set(ByVal Value As Int32)
            myiD = Value
        End Set
    End Property
#End Region ' iD

#Region "IsNewDatabaseObject"
    ''' <summary>
    ''' Stays True until a row constructor or a completed Save clears it; Save reads it to choose
    ''' between insert and update.
    ''' </summary>
    Private myIsNewDatabaseObject As Boolean = True
    Public Overridable Property IsNewDatabaseObject() As Boolean
        Get
            Return myIsNewDatabaseObject
        End Get
        Set(ByVal Value As Boolean)
            myIsNewDatabaseObject = Value
        End Set
    End Property
#End Region ' IsNewDatabaseObject

#Region "UserID"
    Private myUserID As Int32 = 0
    Public Property UserID() As Int32
        Get
            Return myUserID
        End Get
        Set(ByVal Value As Int32)
            myUserID = Value
        End Set
    End Property
#End Region ' UserID

#Region "OrderNr"
    Private myOrderNr As Int32 = 0
    Public Property OrderNr() As Int32
        Get
            Return myOrderNr
        End Get
        Set(ByVal Value As Int32)
            myOrderNr = Value
        End Set
    End Property
#End Region ' OrderNr

#Region "AppID"
    Private myAppID As Int32 = 0
    Public Property AppID() As Int32
        Get
            Return myAppID
        End Get
        Set(ByVal Value As Int32)
            myAppID = Value
        End Set
    End Property
#End Region ' AppID

#Region "AccessListID"
    Private myAccessListID As Int32 = 0
    Public Property AccessListID() As Int32
        Get
            Return myAccessListID
        End Get
        Set(ByVal Value As Int32)
            myAccessListID = Value
        End Set
    End Property
#End Region ' AccessListID

#Region "AppCmdArgs"
    Private myAppCmdArgs As String = ""
    Public Property AppCmdArgs() As String
        Get
            Return myAppCmdArgs
        End Get
        Set(ByVal Value As String)
            myAppCmdArgs = Value
        End Set
    End Property
#End Region ' AppCmdArgs

#Region "AccessAppFlags"
    ''' <summary>
    ''' Has no initializer, so it starts at None (0) until set.
    ''' </summary>
    Private myAppAccessFlags As TerminalUserAppsFlags
    Public Property AccessAppFlags() As TerminalUserAppsFlags
        Get
            Return myAppAccessFlags
        End Get
        Set(ByVal Value As TerminalUserAppsFlags)
            myAppAccessFlags = Value
        End Set
    End Property
#End Region ' AccessAppFlags

#Region "AppData"
    Private myData As TerminalAppsBase = Nothing
    Public ReadOnly Property AppData() As TerminalAppsBase
        Get

            ' Loads lazily, and only when AppID is positive. If Create returns Nothing, the lookup
            ' repeats on each access. Once myData is set, changing AppID does not reload it.
            If myData Is Nothing Then

                If myAppID > 0 Then
                    myData = TerminalAppsBase.Create(myAppID)
                End If
            End If
            Return myData
        End Get
    End Property

#End Region   'End Region AppData

#End Region ' Feaures (Properties)


#Region "Feaures (Save, Load)"

    Public Overridable Sub Save()
        Dim dt As DataTable = Nothing
        Dim objDH As DataHandler = New DataHandler
        Try

            ' Updates send the id, while inserts send none and take the id from the returned row.
            If IsNewDatabaseObject Then
                objDH.CommandText = "torbelio_InsertTerminalUserApps"
            Else
                objDH.Prarameter.Add("@iD", ID)
                objDH.CommandText = "torbelio_UpdateTerminalUserApps"
            End If
            objDH.Prarameter.Add("@UserID", UserID)
            objDH.Prarameter.Add("@AppID", AppID)
            objDH.Prarameter.Add("@AccessListID", AccessListID)
            ' Flags are sent as their integer value; for example, AutoRun with ShowInStarter goes
            ' as 3.
            objDH.Prarameter.Add("@AccessAppFlags", CInt(AccessAppFlags))
            objDH.Prarameter.Add("@AppCmdArgs", AppCmdArgs)
            objDH.Prarameter.Add("@OrderNr", OrderNr)
            dt = objDH.ExecuteReader
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    ' Reads column "iD" of the first returned row, which gives a new insert its
                    ' generated id. If no row comes back, myiD keeps its old value.
                    myiD = CInt(dt.Rows(0)("iD"))
                End If
            End If
            ' This is reached only when nothing threw, so a failed insert stays new and a later
            ' Save inserts again. It is cleared even when no row came back.
            IsNewDatabaseObject = False
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            objDH.Dispose()
            objDH = Nothing
        End Try
    End Sub

#End Region ' Feaures (Save, Delete, Load)

End Class

End Namespace
