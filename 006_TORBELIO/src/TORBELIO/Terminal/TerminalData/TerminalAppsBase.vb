' Maps rows of the d_AppsTerminalServer table to objects holding an application's name,
' description, paths, command arguments, help settings, server ID and flags, and reads, inserts,
' updates and deletes those rows. The shared query methods run SQL through DataHandler, build one
' instance per returned row with the DataRow constructor and collect the instances in a
' TerminalAppsCollection. An instance's IsNewDatabaseObject flag decides whether Save inserts or
' updates. The icon and image columns are not read by the row constructor; GetImages loads them
' lazily on first access, and their setters write them back at once through SaveImages. Database
' errors are logged through Connection.LogException and not rethrown.
Namespace TORBELIO.Terminal.TerminalData
Public Class TerminalAppsBase

#Region "Fields"

    Dim mAppCmdArgs As String
    Dim mAppExecutePath As String
    Dim mAppHelpFile As String
    Dim mAppIconName As String
    Dim mAppName As String
    Dim mAppNameDescription As String
    Dim mID As Integer
    Dim mServerID As Integer
    ''' <summary>
    ''' True until the row constructor or a successful Save clears it; Save uses it to choose INSERT
    ''' or UPDATE, and AppIconName uses it to decide whether a generated name may be returned.
    ''' </summary>
    Dim mIsNewDatabaseObject As Boolean = True
    Dim mShowHelpOnStart As Integer
    Dim mAppWorkingDir As String
    Dim mAppIconFile As String
    ''' <summary>
    ''' Both byte caches start as empty arrays rather than Nothing, so the Length tests in
    ''' AppIconStoreBytes and AppImageStoreBytes have an array to check before any load.
    ''' </summary>
    Dim mAppIconStoreBytes() As Byte = New Byte() {}
    Dim mAppImageStoreBytes() As Byte = New Byte() {}
    Dim mAppIconStore As System.Drawing.Icon
    Dim mAppImageStore As System.Drawing.Bitmap
    Dim mAppFlag As AppFlags = AppFlags.Normal

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Leaves mServerID at 0 and mAppFlag at Normal; ID starts at -1 until Save's INSERT path
    ''' replaces it with the generated identity.
    ''' </summary>
    Public Sub New()

        'Initialize private vars here
        mID = -1
        mAppName = ""
        mAppNameDescription = ""
        mAppIconName = ""
        mAppHelpFile = ""
        mAppIconFile = ""
        mShowHelpOnStart = 0
        mAppExecutePath = ""
        mAppWorkingDir = ""
        mAppCmdArgs = ""
    End Sub

    ''' <summary>
    ''' Each column is converted with CType, so a DBNull value in any of these columns throws
    ''' InvalidCastException to the caller; the AppIcon and AppImage columns are left for GetImages.
    ''' </summary>
    Public Sub New(ByVal reader As DataRow)
        mID = CType(reader(ZB64_AppsTerminalServer.ID), Integer)
        mServerID = CType(reader(ZB64_AppsTerminalServer.ServerID), Integer)
        mAppName = CType(reader(ZB64_AppsTerminalServer.AppName), String)
        mAppNameDescription = CType(reader(ZB64_AppsTerminalServer.AppNameDescription), String)
        mAppIconName = CType(reader(ZB64_AppsTerminalServer.AppIconName), String)
        mAppIconFile = CType(reader(ZB64_AppsTerminalServer.AppIconFile), String)
        mAppHelpFile = CType(reader(ZB64_AppsTerminalServer.AppHelpFile), String)
        mShowHelpOnStart = CType(reader(ZB64_AppsTerminalServer.ShowHelpOnStart), Integer)
        mAppExecutePath = CType(reader(ZB64_AppsTerminalServer.AppExePath), String)
        mAppWorkingDir = CType(reader(ZB64_AppsTerminalServer.AppWorkingDir), String)
        mAppCmdArgs = CType(reader(ZB64_AppsTerminalServer.AppCmdArgs), String)
        ' The stored integer is taken as an AppFlags value, so a stored 6 comes back as RemoteApp
        ' Or AutoStart.
        mAppFlag = CType(reader(ZB64_AppsTerminalServer.AppFlags), AppFlags)

        mIsNewDatabaseObject = False
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row has the ID or when the query or the row conversion throws; the
    ''' exception is only logged.
    ''' </summary>
    Public Shared Function Create(ByVal iD As Integer) As TerminalAppsBase

        Dim result As TerminalAppsBase = Nothing

        Dim data As DataTable = Nothing
        Dim h As New DataHandler
        Try
            h.CommandText = "SELECT *  FROM  d_AppsTerminalServer WHERE (ID = @ID)"
            h.Prarameter.Add("@ID", iD)
            data = h.ExecuteReader

            If Not data Is Nothing AndAlso data.Rows.Count > 0 Then
                result = New TerminalAppsBase(data.Rows(0))
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            h.Dispose()
            h = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the ExecuteNonQuery result, or 0 after a logged exception; the Finally block
    ''' disposes the handler before either return completes.
    ''' </summary>
    Public Shared Function Delete(ByVal iD As Integer) As Integer
        Dim h As New DataHandler
        Try
            h.CommandText = "DELETE FROM d_AppsTerminalServer WHERE (ID = @ID)"
            h.Prarameter.Add("@ID", iD)
            Return h.ExecuteNonQuery()
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            h.Dispose()
            h = Nothing
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Returns an empty collection when the table is empty or the query fails; if a row conversion
    ''' throws part way, the rows already added are returned.
    ''' </summary>
    Public Shared Function GetList() As TerminalAppsCollection
        Dim result As New TerminalAppsCollection

        Dim data As DataTable = Nothing
        Dim h As New DataHandler
        Try
            h.CommandText = "SELECT * FROM  d_AppsTerminalServer  ORDER BY AppName"
            data = h.ExecuteReader

            If Not data Is Nothing AndAlso data.Rows.Count > 0 Then
                For Each dr As DataRow In data.Rows
                    result.Add(New TerminalAppsBase(dr))
                Next
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            h.Dispose()
            h = Nothing
        End Try

        Return result
    End Function

    Public Shared Function GetListByServer(ByVal ServerID As Integer) As TerminalAppsCollection
        Dim result As New TerminalAppsCollection

        Dim data As DataTable = Nothing
        Dim h As New DataHandler
        Try
            ' Rows with ServerID -1 are returned for every requested server, so for ServerID 5 the
            ' result holds the rows of server 5 and the rows stored with -1, merged in AppName
            ' order.
            h.CommandText = "SELECT * FROM d_AppsTerminalServer " & _
                            "WHERE (ServerID = @ServerID OR ServerID=-1) " & _
                            "ORDER BY AppName"
            h.Prarameter.Add("@ServerID", ServerID)
            data = h.ExecuteReader

            If Not data Is Nothing AndAlso data.Rows.Count > 0 Then
                For Each dr As DataRow In data.Rows
                    result.Add(New TerminalAppsBase(dr))
                Next
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            h.Dispose()
            h = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Unlike GetListByServer, rows stored with ServerID -1 are not included.
    ''' </summary>
    Public Shared Function GetListByServerOnly(ByVal ServerID As Integer) As TerminalAppsCollection
        Dim result As New TerminalAppsCollection

        Dim data As DataTable = Nothing
        Dim h As New DataHandler
        Try
            h.CommandText = "SELECT * FROM d_AppsTerminalServer " & _
                            "WHERE (ServerID = @ServerID) " & _
                            "ORDER BY AppName"
            h.Prarameter.Add("@ServerID", ServerID)
            data = h.ExecuteReader

            If Not data Is Nothing AndAlso data.Rows.Count > 0 Then
                For Each dr As DataRow In data.Rows
                    result.Add(New TerminalAppsBase(dr))
                Next
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            h.Dispose()
            h = Nothing
        End Try

        Return result
    End Function

    Public Shared Function GetListByServerRemoteApp(ByVal ServerID As Integer) As TerminalAppsCollection
        Dim result As New TerminalAppsCollection

        Dim data As DataTable = Nothing
        Dim h As New DataHandler
        Try
            ' AppFlags is compared for equality with 2, so a row stored as 6 (RemoteApp Or
            ' AutoStart) or 3 (RemoteApp Or Disabled) is not returned.
            h.CommandText = "SELECT * FROM d_AppsTerminalServer " & _
                            "WHERE (ServerID = @ServerID) AND (AppFlags = 2) " & _
                            "ORDER BY AppName"
            h.Prarameter.Add("@ServerID", ServerID)
            data = h.ExecuteReader

            If Not data Is Nothing AndAlso data.Rows.Count > 0 Then
                For Each dr As DataRow In data.Rows
                    result.Add(New TerminalAppsBase(dr))
                Next
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            h.Dispose()
            h = Nothing
        End Try

        Return result
    End Function

#End Region

#Region "Save"

    Public Overridable Sub Save()
        Dim dad As DataHandler
        Dim data As DataTable = Nothing

        dad = New DataHandler

        Try
            If Me.IsNewDatabaseObject Then
                ' The trailing SELECT returns @@identity as ID, which the ExecuteReader call below
                ' reads back into mID.
                dad.CommandText = "INSERT INTO d_AppsTerminalServer" & _
                    "(AppName, AppNameDescription, AppIconName, AppHelpFile, " & _
                    "ShowHelpOnStart, ServerID, AppIconFile, AppExecutePath, " & _
                    "AppWorkingDir, AppCmdArgs, AppFlags) " & _
                    "VALUES(@AppName, @AppNameDescription, @AppIconName, @AppHelpFile, " & _
                    "@ShowHelpOnStart, @ServerID, @AppIconFile, @AppExecutePath, " & _
                    "@AppWorkingDir, @AppCmdArgs, @AppFlags) " & _
                    "SELECT cast(@@identity as integer) as ID"
            Else
                dad.Prarameter.Add("@ID", ID)
                dad.CommandText = "UPDATE d_AppsTerminalServer " & _
                    "SET AppName=@AppName, AppNameDescription=@AppNameDescription, " & _
                    "AppIconName=@AppIconName, AppHelpFile=@AppHelpFile, " & _
                    "ShowHelpOnStart=@ShowHelpOnStart, ServerID=@ServerID, " & _
                    "AppIconFile = @AppIconFile, AppExecutePath = @AppExecutePath, " & _
                    "AppWorkingDir = @AppWorkingDir, AppCmdArgs = @AppCmdArgs, " & _
                    "AppFlags = @AppFlags " & _
                    "WHERE (ID = @ID)"
            End If

            dad.Prarameter.Add("@AppName", AppName)
            dad.Prarameter.Add("@AppNameDescription", AppNameDescription)
            ' AppIconName is read through its property, so a stored object with an empty icon name
            ' is saved with the generated name, for example tile_42 for ID 42, while a new object
            ' saves its own value, which may be empty.
            dad.Prarameter.Add("@AppIconName", AppIconName)
            dad.Prarameter.Add("@AppHelpFile", AppHelpFile)
            dad.Prarameter.Add("@ShowHelpOnStart", ShowHelpOnStart)
            dad.Prarameter.Add("@ServerID", ServerID)
            dad.Prarameter.Add("@AppIconFile", AppIconFile)
            dad.Prarameter.Add("@AppExecutePath", AppExecutePath)
            dad.Prarameter.Add("@AppWorkingDir", AppWorkingDir)
            dad.Prarameter.Add("@AppCmdArgs", AppCmdArgs)
            dad.Prarameter.Add("@AppFlags", CInt(AppFlag))
            ' ExecuteReader runs in both branches, but only the INSERT ends with a SELECT, so
            ' after an UPDATE mID keeps its value.
            data = dad.ExecuteReader()
            If Not data Is Nothing AndAlso data.Rows.Count > 0 Then
                mID = CType(data.Rows(0).Item(ZB64_AppsTerminalServer.ID), Integer)
            End If

            ' Reached only when nothing above threw, so a failed insert leaves the object marked
            ' as new and a later Save runs the INSERT again.
            IsNewDatabaseObject = False
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            dad.Dispose()
            dad = Nothing
        End Try

    End Sub

#End Region

#Region "Properties"

    Public Property AppCmdArgs() As String
        Get
            Return mAppCmdArgs
        End Get
        Set(ByVal Value As String)
            mAppCmdArgs = Value
        End Set
    End Property

    Public Property AppExecutePath() As String
        Get
            Return mAppExecutePath
        End Get
        Set(ByVal Value As String)
            mAppExecutePath = Value
        End Set
    End Property

    Public Property AppFlag() As AppFlags
        Get
            Return mAppFlag
        End Get
        Set(ByVal value As AppFlags)
            mAppFlag = value
        End Set
    End Property

    Public Overridable Property AppHelpFile() As String
        Get
            Return mAppHelpFile
        End Get
        Set(ByVal Value As String)
            mAppHelpFile = Value
        End Set
    End Property

    Public Property AppIconFile() As String
        Get
            Return mAppIconFile
        End Get
        Set(ByVal Value As String)
            mAppIconFile = Value
        End Set
    End Property

    Public Overridable Property AppIconName() As String
        Get
            ' A generated name is given only to stored objects with no icon name, for example ID
            ' 42 gives tile_42; new objects return the field as it is.
            If String.IsNullOrEmpty(mAppIconName) AndAlso Not mIsNewDatabaseObject Then
                Return "tile_" & CStr(ID)
            Else
                Return mAppIconName
            End If
        End Get
        Set(ByVal Value As String)
            mAppIconName = Value
        End Set
    End Property

    ''' <summary>
    ''' One query fills both the icon and the image caches from columns 0 and 1 of the selected row,
    ''' so reading either one loads the other too; if no row matches, both caches keep their current
    ''' values.
    ''' </summary>
    Private Sub GetImages()
        Dim data As DataTable = Nothing
        Dim dad As New DataHandler
        Try
            dad.CommandText = "SELECT AppIcon, AppImage FROM d_AppsTerminalServer " & _
                "WHERE (ID = @ID)"
            dad.Prarameter.Add("@ID", ID)
            data = dad.ExecuteReader
            If Not data Is Nothing AndAlso data.Rows.Count > 0 Then
                mAppIconStore = Connection.GetIcon(data.Rows(0), 0, mAppIconStoreBytes)
                mAppImageStore = Connection.GetBitmap(data.Rows(0), 1, mAppImageStoreBytes)
            End If
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            dad.Dispose()
            dad = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes both columns from the cached fields and finds the row by ID, so the object needs a
    ''' stored row; an unsaved instance still carries ID -1.
    ''' </summary>
    Private Sub SaveImages()
        Dim dad As New DataHandler
        Try
            dad.CommandText = "UPDATE d_AppsTerminalServer SET AppIcon = @AppIcon, " & _
                "AppImage = @AppImage " & _
                "WHERE (ID = @ID)"
            dad.Prarameter.Add("@ID", ID)
            dad.Prarameter.Add("@AppIcon", Connection.IconToBytes(mAppIconStore))
            dad.Prarameter.Add("@AppImage", Connection.BitmapToPngBytes(mAppImageStore))
            dad.ExecuteNonQuery()
        Catch ex As Exception
            Connection.LogException(ex)
        Finally
            dad.Dispose()
            dad = Nothing
        End Try
    End Sub

    Public Property AppIconStore() As System.Drawing.Icon
        Get
            If mAppIconStore Is Nothing Then
                GetImages()
            End If
            Return mAppIconStore
        End Get
        Set(ByVal Value As System.Drawing.Icon)
            ' Only a reference comparison. Assigning the same object writes nothing, while any
            ' other value is written to the database immediately, together with the image, which
            ' is read first if this instance has not cached it yet.
            If Value Is mAppIconStore Then Exit Property
            ' GetImages overwrites both cached fields, so it has to run before the new icon is
            ' assigned; run afterwards, it would replace Value with the stored icon.
            If mAppImageStore Is Nothing Then GetImages()
            mAppIconStore = Value
            SaveImages()
        End Set
    End Property

    Public ReadOnly Property AppIconStoreBytes() As Byte()
        Get
            ' While the array stays empty, every read runs GetImages again, so each access queries
            ' the database until the array holds data.
            If mAppIconStoreBytes.Length = 0 Then
                GetImages()
            End If
            Return mAppIconStoreBytes
        End Get
    End Property

    Public Property AppImageStore() As System.Drawing.Bitmap
        Get
            If mAppImageStore Is Nothing Then
                GetImages()
            End If
            Return mAppImageStore
        End Get
        Set(ByVal Value As System.Drawing.Bitmap)
            ' Same rule as AppIconStore. The icon is written along with the new image.
            If Value Is mAppImageStore Then Exit Property
            ' As in AppIconStore, the load must come before the assignment so the stored image
            ' cannot replace the new one.
            If mAppIconStore Is Nothing Then GetImages()
            mAppImageStore = Value
            SaveImages()
        End Set
    End Property

    Public ReadOnly Property AppImageStoreBytes() As Byte()
        Get
            ' Same lazy rule as AppIconStoreBytes, applied to the image bytes.
            If mAppImageStoreBytes.Length = 0 Then
                GetImages()
            End If
            Return mAppImageStoreBytes
        End Get
    End Property

    Public Overridable Property AppName() As String
        Get
            Return mAppName
        End Get
        Set(ByVal Value As String)
            mAppName = Value
        End Set
    End Property

    Public Overridable Property AppNameDescription() As String
        Get
            Return mAppNameDescription
        End Get
        Set(ByVal Value As String)
            mAppNameDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns AppName with every LCID_DataTable_Seperator replaced by LCIDIndex; the field itself
    ''' is not changed.
    ''' </summary>
    Public Overridable ReadOnly Property AppNameIndex() As String
        Get
            Return mAppName.Replace(LCID_DataTable_Seperator, LCIDIndex)
        End Get
    End Property

    Public Property AppWorkingDir() As String
        Get
            Return mAppWorkingDir
        End Get
        Set(ByVal Value As String)
            mAppWorkingDir = Value
        End Set
    End Property

    ''' <summary>
    ''' Changing ID on a stored object points Save's UPDATE and the image reads and writes at the
    ''' row with the new ID.
    ''' </summary>
    Public Overridable Property ID() As Integer
        Get
            Return mID
        End Get
        Set(ByVal Value As Integer)
            mID = Value
        End Set
    End Property

    Public Overridable Property IsNewDatabaseObject() As Boolean
        Get
            Return mIsNewDatabaseObject
        End Get
        Set(ByVal Value As Boolean)
            mIsNewDatabaseObject = Value
        End Set
    End Property

    Public Property ServerID() As Integer
        Get
            Return mServerID
        End Get
        Set(ByVal Value As Integer)
            mServerID = Value
        End Set
    End Property

    Public Overridable Property ShowHelpOnStart() As Integer
        Get
            Return mShowHelpOnStart
        End Get
        Set(ByVal Value As Integer)
            mShowHelpOnStart = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Bit values that can be combined, for example RemoteApp Or AutoStart is 6; Normal (0) means
    ''' no bit is set.
    ''' </summary>
    <Flags()> _
    Public Enum AppFlags As Integer
        Normal = 0
        Disabled = 1
        RemoteApp = 2
        AutoStart = 4
    End Enum
End Class
End Namespace
