' Maps one row of the TerminalAllowServerUser table onto an object and back. Each row ties a user
' ID to a server ID and carries connection options, logon data, and app and template settings. The
' shared query methods create a DataHandler, run parameterised SQL against the table or the
' TerminalAllowServerUserComplete view, turn each returned DataRow into an instance through the
' DataRow constructor, log any exception through Connection.LogException and dispose the handler.
' Save inserts or updates depending on IsNewDatabaseObject and, when CreateEvents is True, records
' a TerminalScriptEvent for the server. Delete can record an event the same way before it removes
' a row. The logon fields are kept in StringCipher form and decrypted only in the property
' getters, while the list captions, the app list and the icon are loaded lazily and cached in
' fields.
Option Explicit On
Option Strict On

Imports App.Scripts

Namespace TORBELIO.Terminal.TerminalData
Public Class TerminalAllowServerUser

#Region "Fields"

  ''' <summary>
  ''' The Allow...Map integers and the other Integer options are stored and written back as plain
  ''' numbers with no checks. Their defaults come from the constructors, not from these
  ''' declarations.
  ''' </summary>
  Private mAllowClipBoardMap As Integer
  Private mAllowDevicesMap As Integer
  Private mAllowDriveMap As Integer
  Private mAllowPortsMap As Integer
  Private mAllowPOSDevicesMap As Integer
  Private mAllowPrinterMap As Integer
  Private mAllowSmartCardsMap As Integer
  ''' <summary>
  ''' Holds Nothing until it is loaded. The DataRow constructor fills it straight away, and AppList
  ''' fills it on first read for saved objects.
  ''' </summary>
  Private mAppList As TerminalUserAppsCollection
  Private mAudioMap As Integer
  Private mCollorDepth As Integer
  Private mDesktopSizeMode As Integer
  Private mEnabled As Boolean
  Private mID As Integer
  ''' <summary>
  ''' Decides between INSERT and UPDATE in Save and guards the icon load and save. It is True for
  ''' objects made by New() and False once the object has been loaded from a row or saved
  ''' successfully.
  ''' </summary>
  Private mIsNewDatabaseObject As Boolean
  ''' <summary>
  ''' Cache behind ListDescription, where Nothing means not built yet. Once built, nothing in this
  ''' class resets it.
  ''' </summary>
  Private mListDescription As String
  ''' <summary>
  ''' Cache behind ListUser, following the same rule as the ListDescription cache.
  ''' </summary>
  Private mListUser As String
  ''' <summary>
  ''' mLogonDomain, mLogonPassword and mLogonUser hold StringCipher.Encrypt output. They are read
  ''' from and written to the database in that form, and only the matching properties decrypt them.
  ''' </summary>
  Private mLogonDomain As String
  Private mLogonPassword As String
  Private mLogonUser As String
  Private mNoOptions As Boolean
  Private mPerformanceFlags As Integer
  Private mScreenMode As Integer
  Private mServerID As Integer
  Private mStartProgram As String
  Private mStartProgramArgs As String
  Private mToConsole As Boolean
  Private mTransParentMode As Boolean
  Private mTransParentModeColor As String
  Private mTSGByPassIfLocal As Boolean
  ''' <summary>
  ''' mTSGServer and mTSGServerUser default to -1 in both constructors, not to 0.
  ''' </summary>
  Private mTSGServer As Integer
  Private mTSGServerUser As Integer
  Private mUserID As Integer
  ''' <summary>
  ''' Read from an Integer column. The DataRow constructor turns a stored -1 into 1.
  ''' </summary>
  Private mUseUserPool As Integer
  Private mWorkingDir As String
  Private mUseAppMode As Boolean
  Private mAppAddProgGroup As Boolean
  Private mAppAddDesktop As Boolean
  Private mAppDoNotRemoveLinks As Boolean
  Private mAppProgGroup As String
  Private mAppPrefix As String
  Private mAllowMultiScreen As Boolean
  Private mRemoteAppHostAppDir As String
  ''' <summary>
  ''' The icon decoded from the database on the first IconStore read. It stays Nothing until then,
  ''' or when no icon data comes back.
  ''' </summary>
  Private mIconStore As System.Drawing.Icon

  ''' <summary>
  ''' Defaults to True, so Save raises a script event unless a caller switches this off first.
  ''' </summary>
  Private mCreateEvents As Boolean = True
  ''' <summary>
  ''' mDataID and mDataStr are free keys that GetByDataID, GetByDataStr and GetByDataIDandDataStr
  ''' match on. This class gives them no further meaning.
  ''' </summary>
  Private mDataID As Integer = 0
  Private mDataStr As String = ""
  ''' <summary>
  ''' Matched by GetByExternalUserID. It defaults to 0 when the object is not loaded from a row.
  ''' </summary>
  Private mExternalUserID As Integer = 0
  ''' <summary>
  ''' Holds StringCipher output like the logon fields, and the LastLogonUser property decrypts it on
  ''' each read.
  ''' </summary>
  Private mLastLogonUser As String = ""
  Private mTermFlags As TerminalAccessFlags = TerminalAccessFlags.None
  Private mAppCreatePath1 As String = ""
  Private mAppCreatePath2 As String = ""
  Private mAppFlags As TerminalAccessAppFlags = TerminalAccessAppFlags.None
  Private mDescriptionSource As TerminalDescriptSource = TerminalDescriptSource.Server
  Private mDescriptionShort As String = ""
  Private mDescription As String = ""
  ''' <summary>
  ''' An empty array means the icon bytes are not loaded yet. IconStoreBytes calls LoadIconStore
  ''' whenever the length is 0.
  ''' </summary>
  Private mIconStoreBytes As Byte() = New Byte() {}
  Private mPlugInClass As String = ""
  Private mTemplateName As String = ""
  ''' <summary>
  ''' Declared as Long, but the DataRow constructor reads its column through CInt, so loaded values
  ''' stay within Integer range.
  ''' </summary>
  Private mTemplateUseID As Long = 0
  Private mTemplateFlag As TemplateFlags = TemplateFlags.None
  Private mBaseColor As String = ""
  Private mHtmlStarterTemplate As String = ""
  ''' <summary>
  ''' Written by Save and filled only from rows that carry the template column group. Otherwise it
  ''' stays 0.
  ''' </summary>
  Private mOrderNr As Integer = 0
  Private mAllowedDrives As String = ""
  Private mAllowedPrinters As String = ""
  ''' <summary>
  ''' Stays Guid.Empty until a database row supplies a value. The class never generates a UID
  ''' itself; it reads one back in the row constructor and after an insert in Save.
  ''' </summary>
  Private mUID As Guid = Guid.Empty
  Private mMessageBoxTemplate As String = ""
  Private mClientScriptTemplate As String = ""

#End Region

#Region "Constructors"

  ''' <summary>
  ''' Builds an unsaved object with defaults and no database access, so the first Save inserts.
  ''' Clone also uses it as a blank target.
  ''' </summary>
  Public Sub New()
    mIsNewDatabaseObject = True
    mID = 0
    mUserID = 0
    mServerID = 0
    mEnabled = True
    mLogonUser = ""
    mLogonDomain = ""
    mLogonPassword = ""
    mTSGServer = -1
    mTSGServerUser = -1
    mNoOptions = False
    mTSGByPassIfLocal = False
    mAllowDriveMap = 64
    mAllowDevicesMap = 64
    mAllowPrinterMap = 0
    mAllowSmartCardsMap = 64
    mAllowPortsMap = 64
    mAllowPOSDevicesMap = 64
    mAllowClipBoardMap = 0
    mCollorDepth = 16
    ' Defaults to 111 here, while the DataRow constructor starts from 47 and then replaces that
    ' with the column value.
    mPerformanceFlags = 111
    mAudioMap = 64
    mDesktopSizeMode = 0
    mScreenMode = 0
    mToConsole = False
    mStartProgram = ""
    mStartProgramArgs = ""
    mWorkingDir = ""
    mUseUserPool = 0
    mTransParentMode = False
    ' The default texts for the transparency colour, the app prefix and the program group come
    ' from StringTable by number.
    mTransParentModeColor = StringTable.GetString(18369)
    ' Nothing marks the two list caches and the app list as not yet built, so the lazy properties
    ' fill them on first use.
    mListDescription = Nothing
    mListUser = Nothing
    mAppList = Nothing
    mAppPrefix = StringTable.GetString(18384)
    mAppProgGroup = StringTable.GetString(18409)
    mAppAddProgGroup = True
    mAppAddDesktop = True
    mAppDoNotRemoveLinks = False
    mAllowMultiScreen = True
    mRemoteAppHostAppDir = ""
    mAppCreatePath1 = ""
    mAppCreatePath2 = ""
    mAppFlags = TerminalAccessAppFlags.None
    mDescriptionSource = TerminalDescriptSource.Server
    mDescriptionShort = ""
    mDescription = ""
    mPlugInClass = ""
    mTemplateFlag = TemplateFlags.None
    mTemplateName = ""
    mTemplateUseID = 0
    mHtmlStarterTemplate = ""
    mBaseColor = ""
    mAllowedDrives = ""
    mAllowedPrinters = ""
    mUID = Guid.Empty
  End Sub

  ''' <summary>
  ''' Builds an object from one DataRow of the base table or the TerminalAllowServerUserComplete
  ''' view, with column names taken from StringTable. A missing required column throws, and so does
  ''' a DBNull value passed to CInt, CBool or CStr. The shared query methods catch that, log it and
  ''' return whatever objects they added before the failure.
  ''' </summary>
  Public Sub New(ByVal reader As System.Data.DataRow)
    ' Defaults are set first so that fields filled only from optional columns keep a known value
    ' when those columns are absent. Most of the fields are then overwritten from the row.
    mIsNewDatabaseObject = True
    mID = 0
    mUserID = 0
    mServerID = 0
    mEnabled = True
    mLogonUser = ""
    mLogonDomain = ""
    mLogonPassword = ""
    mTSGServer = -1
    mTSGServerUser = -1
    mNoOptions = False
    mTSGByPassIfLocal = False
    mAllowDriveMap = 64
    mAllowDevicesMap = 64
    mAllowPrinterMap = 0
    mAllowSmartCardsMap = 64
    mAllowPortsMap = 64
    mAllowPOSDevicesMap = 64
    mAllowClipBoardMap = 0
    mCollorDepth = 16
    mPerformanceFlags = 47
    mAudioMap = 64
    mDesktopSizeMode = 0
    mScreenMode = 0
    mToConsole = False
    mStartProgram = ""
    mStartProgramArgs = ""
    mWorkingDir = ""
    mUseUserPool = 0
    mTransParentMode = False
    mTransParentModeColor = StringTable.GetString(18369)
    mAppPrefix = StringTable.GetString(18384)
    mAppProgGroup = StringTable.GetString(18409)
    mAppAddProgGroup = True
    mAppAddDesktop = True
    mAppDoNotRemoveLinks = False
    mListDescription = Nothing
    mAllowMultiScreen = True
    mAllowedDrives = ""
    mAllowedPrinters = ""
    mAppList = Nothing

    ' ID and UserID must be read before the app list lookup further down, which keys on both.
    mID = CInt(reader(StringTable.GetString(9943)))
    mUserID = CInt(reader(StringTable.GetString(9948)))
    mServerID = CInt(reader(StringTable.GetString(18442)))
    mEnabled = CBool(reader(StringTable.GetString(18459)))
    mLogonUser = CStr(reader(StringTable.GetString(18474)))
    mLogonDomain = CStr(reader(StringTable.GetString(18493)))
    mLogonPassword = CStr(reader(StringTable.GetString(18516)))
    mTSGServer = CInt(reader(StringTable.GetString(18543)))
    mTSGServerUser = CInt(reader(StringTable.GetString(18562)))
    mTSGByPassIfLocal = CBool(reader(StringTable.GetString(18589)))
    mNoOptions = CBool(reader(StringTable.GetString(18622)))
    mAllowDriveMap = CInt(reader(StringTable.GetString(18641)))
    mAllowDevicesMap = CInt(reader(StringTable.GetString(18668)))
    mAllowPrinterMap = CInt(reader(StringTable.GetString(18699)))
    mAllowSmartCardsMap = CInt(reader(StringTable.GetString(18730)))
    mAllowPortsMap = CInt(reader(StringTable.GetString(18767)))
    mAllowPOSDevicesMap = CInt(reader(StringTable.GetString(18794)))
    mAllowClipBoardMap = CInt(reader(StringTable.GetString(18831)))
    mCollorDepth = CInt(reader(StringTable.GetString(18866)))
    mPerformanceFlags = CInt(reader(StringTable.GetString(18889)))
    mAudioMap = CInt(reader(StringTable.GetString(18922)))
    mDesktopSizeMode = CInt(reader(StringTable.GetString(18939)))
    mScreenMode = CInt(reader(StringTable.GetString(18970)))
    ' The value is turned into text and then into a Boolean. This accepts a bit value, which
    ' becomes "True" or "False", as well as numeric text such as "1".
    mToConsole = CBool(CStr(reader(StringTable.GetString(18991))))
    mStartProgram = CStr(reader(StringTable.GetString(19010)))
    mStartProgramArgs = CStr(reader(StringTable.GetString(19035)))
    mWorkingDir = CStr(reader(StringTable.GetString(19068)))
    mUseUserPool = CInt(reader(StringTable.GetString(19089)))
    ' A stored -1 is normalised to 1, so a column value of -1 gives UseUserPool = 1. Every other
    ' value, including 0, passes through unchanged.
    If mUseUserPool = -1 Then
      mUseUserPool = 1
    End If
    ' Runs a further query for each row, so the list methods that build many objects issue one
    ' extra app lookup per row returned.
    mAppList = TerminalUserApps.GetListByUserAndAccessListIDWithAppData(mUserID, mID)
    mTransParentMode = CBool(reader(StringTable.GetString(19112)))
    mTransParentModeColor = CStr(reader(StringTable.GetString(19143)))
    mUseAppMode = CBool(reader(StringTable.GetString(19184)))
    mAppPrefix = CStr(reader(StringTable.GetString(19205)))
    mAppProgGroup = CStr(reader(StringTable.GetString(19224)))
    mAppAddProgGroup = CBool(reader(StringTable.GetString(19249)))
    mAppAddDesktop = CBool(reader(StringTable.GetString(19280)))
    mAppDoNotRemoveLinks = CBool(reader(StringTable.GetString(19307)))
    mAllowMultiScreen = CBool(reader(StringTable.GetString(19346)))
    mRemoteAppHostAppDir = CStr(reader(StringTable.GetString(19379)))
    mDataID = CInt(reader(StringTable.GetString(19418)))
    mDataStr = CStr(reader(StringTable.GetString(19431)))
    mExternalUserID = CInt(reader(StringTable.GetString(19446)))
    mLastLogonUser = CStr(reader(StringTable.GetString(19475)))
    ' The integer is cast to the flags enum without any check, so unknown bits are kept. For
    ' example, 6 becomes AutoStart Or HideSession.
    mTermFlags = CType(CInt(reader(StringTable.GetString(14365))), TerminalAccessFlags)
    ' Optional column group. Rows from sources without this column keep the field defaults for the
    ' app paths, app flags and descriptions instead of throwing. When this first column exists,
    ' the other five are assumed to exist as well.
    If reader.Table.Columns.Contains(StringTable.GetString(19502)) Then
      mAppCreatePath1 = CStr(reader(StringTable.GetString(19502)))
      mAppCreatePath2 = CStr(reader(StringTable.GetString(19531)))
      mAppFlags = CType(CInt(reader(StringTable.GetString(19560))), TerminalAccessAppFlags)
      mDescriptionSource = CType(CInt(reader(StringTable.GetString(14072))), TerminalDescriptSource)
      mDescriptionShort = CStr(reader(StringTable.GetString(19577)))
      mDescription = CStr(reader(StringTable.GetString(19610)))
    End If
    ' The PlugInClass column is optional on its own.
    If reader.Table.Columns.Contains(StringTable.GetString(13635)) Then
      mPlugInClass = CStr(reader(StringTable.GetString(13635)))
    End If
    ' Template group keyed on the template name column. If that column exists, the flag, use ID,
    ' HTML starter template, base colour, order number, allowed drives and allowed printers
    ' columns must also exist.
    If reader.Table.Columns.Contains(StringTable.GetString(11821)) Then
      mTemplateFlag = CType(CInt(reader(StringTable.GetString(19633))), TemplateFlags)
      mTemplateName = CStr(reader(StringTable.GetString(11821)))
      mTemplateUseID = CInt(reader(StringTable.GetString(19658)))
      mHtmlStarterTemplate = CStr(reader(StringTable.GetString(19685)))
      mBaseColor = CStr(reader(StringTable.GetString(19724)))
      mOrderNr = CInt(reader(StringTable.GetString(10047)))
      mAllowedDrives = CStr(reader(StringTable.GetString(11717)))
      mAllowedPrinters = CStr(reader(StringTable.GetString(19743)))
    End If
    ' UID, MessageBoxTemplate and ClientScriptTemplate are read without a column check, so every
    ' row source passed here must include them.
    Me.mUID = CType(reader(StringTable.GetString(11479)), Guid)
    mMessageBoxTemplate = CStr(reader(StringTable.GetString(11288)))
    mClientScriptTemplate = CStr(reader(StringTable.GetString(19774)))
    ' Cleared last, so the object counts as saved only after every read has succeeded. A later
    ' Save then updates row mID.
    mIsNewDatabaseObject = False
  End Sub

  ''' <summary>
  ''' Copies every instance field, public or private, through reflection. The copy keeps ID, UID,
  ''' IsNewDatabaseObject, the encrypted logon fields and the caches exactly. Reference fields such
  ''' as mAppList, mIconStore and mIconStoreBytes end up shared with the original. Because
  ''' IsNewDatabaseObject is copied, calling Save on a clone of a loaded object updates the same
  ''' row. Set IsNewDatabaseObject to True first to insert a new row.
  ''' </summary>
  Public Function Clone() As TerminalAllowServerUser
    ' The parameterless constructor runs only to obtain an instance, and the loop overwrites each
    ' of its defaults.
    Dim NewItem As New TerminalAllowServerUser
    ' Instance combined with Public and NonPublic returns each instance field declared on this
    ' class, including the private m-fields behind all the properties.
    Dim Fields As System.Reflection.FieldInfo() = GetType(TerminalAllowServerUser).GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
    For Each tmpField As System.Reflection.FieldInfo In Fields
      tmpField.SetValue(NewItem, tmpField.GetValue(Me))
    Next
    Return NewItem
  End Function

#End Region

#Region "public Fuctions"

  ''' <summary>
  ''' Returns all rows whose DataID and DataStr both match. The result is never Nothing: no match or
  ''' a logged database error gives an empty collection, and a conversion failure partway through
  ''' gives the objects built before it.
  ''' </summary>
  Public Shared Function GetByDataIDandDataStr(ByVal DataID As Integer, ByVal DataStr As String) As TerminalAllowServerUserCollection
    Dim ReturnItems As New TerminalAllowServerUserCollection
    Dim tmpDataTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "SELECT * FROM TerminalAllowServerUser WHERE (DataID = @DataID AND DataStr = @DataStr)"
      DBData.Prarameter.Add("@DataID", DataID)
      DBData.Prarameter.Add("@DataStr", DataStr)
      tmpDataTable = DBData.ExecuteReader
      ' The Nothing and row-count checks leave the collection empty, rather than throwing, when no
      ' table or no rows come back.
      If Not tmpDataTable Is Nothing Then
        If tmpDataTable.Rows.Count > 0 Then
          For Each tmpRow As System.Data.DataRow In tmpDataTable.Rows
            ReturnItems.Add(New TerminalAllowServerUser(tmpRow))
          Next
        End If
      End If
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      ' Dispose runs in Finally, so the handler is released after success and after a logged
      ' failure alike. Every database method in this class closes the same way.
      DBData.Dispose()
      DBData = Nothing
    End Try
    Return ReturnItems
  End Function

  ''' <summary>
  ''' Same flow as GetByDataIDandDataStr but filtered on DataID alone, so rows with any DataStr
  ''' value for that ID are included.
  ''' </summary>
  Public Shared Function GetByDataID(ByVal DataID As Integer) As TerminalAllowServerUserCollection
    Dim ReturnItems As New TerminalAllowServerUserCollection
    Dim tmpDataTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "SELECT * FROM TerminalAllowServerUser WHERE (DataID = @DataID)"
      DBData.Prarameter.Add("@DataID", DataID)
      tmpDataTable = DBData.ExecuteReader
      If Not tmpDataTable Is Nothing Then
        If tmpDataTable.Rows.Count > 0 Then
          For Each tmpRow As System.Data.DataRow In tmpDataTable.Rows
            ReturnItems.Add(New TerminalAllowServerUser(tmpRow))
          Next
        End If
      End If
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
    Return ReturnItems
  End Function

  ''' <summary>
  ''' Filters the base table on ExternalUserID. No match or an error gives an empty collection.
  ''' </summary>
  Public Shared Function GetByExternalUserID(ByVal ExternalUserID As Integer) As TerminalAllowServerUserCollection
    Dim ReturnItems As New TerminalAllowServerUserCollection
    Dim tmpDataTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "SELECT * FROM TerminalAllowServerUser WHERE (ExternalUserID = @ExternalUserID)"
      DBData.Prarameter.Add("@ExternalUserID", ExternalUserID)
      tmpDataTable = DBData.ExecuteReader
      If Not tmpDataTable Is Nothing Then
        If tmpDataTable.Rows.Count > 0 Then
          For Each tmpRow As System.Data.DataRow In tmpDataTable.Rows
            ReturnItems.Add(New TerminalAllowServerUser(tmpRow))
          Next
        End If
      End If
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
    Return ReturnItems
  End Function


  ''' <summary>
  ''' Filters on DataStr alone, across all DataID values.
  ''' </summary>
  Public Shared Function GetByDataStr(ByVal DataStr As String) As TerminalAllowServerUserCollection
    Dim ReturnItems As New TerminalAllowServerUserCollection
    Dim tmpDataTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "SELECT * FROM TerminalAllowServerUser WHERE ( DataStr = @DataStr)"
      DBData.Prarameter.Add("@DataStr", DataStr)
      tmpDataTable = DBData.ExecuteReader
      If Not tmpDataTable Is Nothing Then
        If tmpDataTable.Rows.Count > 0 Then
          For Each tmpRow As System.Data.DataRow In tmpDataTable.Rows
            ReturnItems.Add(New TerminalAllowServerUser(tmpRow))
          Next
        End If
      End If
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
    Return ReturnItems
  End Function

  ''' <summary>
  ''' Looks up one entry in the view by its UserNumber and Servernumber columns, matched against the
  ''' given names. It returns Nothing when there is no row or the query fails. With several matches
  ''' only the first row is used, and without an ORDER BY the database decides which row comes
  ''' first.
  ''' </summary>
  Public Shared Function GetByUserAndServer(ByVal UserName As String, ByVal ServerName As String) As TerminalAllowServerUser
    Dim ReturnValue As TerminalAllowServerUser = Nothing
    Dim tmpDataTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "SELECT * FROM TerminalAllowServerUserComplete WHERE (UserNumber = @UserName AND Servernumber = @ServerName)"
      DBData.Prarameter.Add("@UserName", UserName)
      DBData.Prarameter.Add("@ServerName", ServerName)
      tmpDataTable = DBData.ExecuteReader
      If Not tmpDataTable Is Nothing Then
        If tmpDataTable.Rows.Count > 0 Then
          ReturnValue = New TerminalAllowServerUser(tmpDataTable.Rows(0))
        End If
      End If
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
    Return ReturnValue
  End Function

  ''' <summary>
  ''' Loads one entry from the base table by its UID, or returns Nothing when there is no match or
  ''' after a logged error. The table must supply every column the DataRow constructor reads without
  ''' a check.
  ''' </summary>
  Public Shared Function Create(ByVal UiD As Guid) As TerminalAllowServerUser
    Dim ReturnValue As TerminalAllowServerUser = Nothing
    Dim tmpDataTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "SELECT * FROM TerminalAllowServerUser WHERE ( UID = @UID)"
      DBData.Prarameter.Add("@UID", UiD)
      tmpDataTable = DBData.ExecuteReader
      If Not tmpDataTable Is Nothing Then
        If tmpDataTable.Rows.Count > 0 Then
          ReturnValue = New TerminalAllowServerUser(tmpDataTable.Rows(0))
        End If
      End If
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
    Return ReturnValue
  End Function

  ''' <summary>
  ''' Loads one entry by its integer ID. Delete uses it to find the entry's server and user before
  ''' raising the delete event.
  ''' </summary>
  Public Shared Function Create(ByVal iD As Integer) As TerminalAllowServerUser
    Dim ReturnValue As TerminalAllowServerUser = Nothing
    Dim tmpDataTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "SELECT * FROM TerminalAllowServerUser WHERE ( ID = @ID)"
      DBData.Prarameter.Add("@ID", iD)
      tmpDataTable = DBData.ExecuteReader
      If Not tmpDataTable Is Nothing Then
        If tmpDataTable.Rows.Count > 0 Then
          ReturnValue = New TerminalAllowServerUser(tmpDataTable.Rows(0))
        End If
      End If
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
    Return ReturnValue
  End Function

#End Region

#Region "public DELETE"

  ''' <summary>
  ''' Deletes with events switched on.
  ''' </summary>
  Public Shared Function Delete(ByVal iD As Integer) As Integer
    Return Delete(iD, True)
  End Function

  ''' <summary>
  ''' Removes the row with the given ID and returns ExecuteNonQuery's result, or 0 after a logged
  ''' error. When CreateEvents is True the row is loaded first so the event can name its server and
  ''' user. The event is saved before the DELETE runs, so it exists even if the delete then fails or
  ''' matches no row. If the row is not found, no event is raised, but the DELETE still runs.
  ''' </summary>
  Public Shared Function Delete(ByVal iD As Integer, ByVal CreateEvents As Boolean) As Integer
    If CreateEvents = True Then
      Dim DelObject As TerminalAllowServerUser = TerminalAllowServerUser.Create(iD)
      If Not DelObject Is Nothing Then
        Dim tmpEvents As TerminalScriptEvent = Nothing
        ' Event 2002 is created for the entry's server, while Save uses 2001 and 2003 with the
        ' same script type. If CreateEvent gives back Nothing, the event is skipped.
        tmpEvents = TerminalScriptEvent.CreateEvent(TerminalScript.ScriptTypes.TerminalServer, 2002, DelObject.ServerID)
        If Not tmpEvents Is Nothing Then
          tmpEvents.TServerID = DelObject.ServerID
          ' The event's primary object is the user and its secondary object is the server. Save
          ' instead names the access entry itself.
          tmpEvents.DataObjectID = DelObject.UserID
          tmpEvents.DataObjectType = TerminalScriptEvent.OjectTypes.User
          tmpEvents.DataObjectID1 = DelObject.ServerID
          tmpEvents.DataObjectType1 = TerminalScriptEvent.OjectTypes.TerminalServer
          tmpEvents.State = TerminalScriptEvent.States.Created
          tmpEvents.Save()
        End If
        tmpEvents = Nothing
      End If
      DelObject = Nothing
    End If

    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "DELETE FROM TerminalAllowServerUser WHERE ID = @ID"
      DBData.Prarameter.Add("@ID", iD)
      ' Returning inside Try still runs Finally, so the handler is disposed before the result
      ' reaches the caller.
      Return DBData.ExecuteNonQuery
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
    ' Only reached when the Try block threw.
    Return 0
  End Function

#End Region

#Region "App Functions"

  ''' <summary>
  ''' Returns the AppID values that TerminalserverUserApps links to access entry ID and app list
  ''' APPListID, as boxed Integers in OrderNr order. No rows or a logged error gives an empty
  ''' ArrayList.
  ''' </summary>
  Public Shared Function GetAppByUserID(ByVal ID As Integer, ByVal APPListID As Integer) As ArrayList
    Dim ReturnItems As New ArrayList
    Dim tmpDataTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "select AppID from TerminalserverUserApps where (AllowServerUser=@AllowServerUser And AccessList=@AccessList) order by OrderNr"
      DBData.Prarameter.Add("@AllowServerUser", ID)
      DBData.Prarameter.Add("@AccessList", APPListID)
      tmpDataTable = DBData.ExecuteReader
      If Not tmpDataTable Is Nothing Then
        If tmpDataTable.Rows.Count > 0 Then
          For Each tmpRow As System.Data.DataRow In tmpDataTable.Rows
            ' Takes the first selected column, AppID. A DBNull there makes Convert.ToInt32 throw
            ' into the Catch, which ends the list early.
            ReturnItems.Add(Convert.ToInt32(tmpRow.Item(0)))
          Next
        End If
      End If
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
    Return ReturnItems
  End Function

  ''' <summary>
  ''' Runs the same query as GetAppByUserID and also yields boxed Integer AppIDs in OrderNr order.
  ''' </summary>
  Public Shared Function GetAppByUserIDAsApps(ByVal ID As Integer, ByVal APPListID As Integer) As ArrayList
    Dim ReturnItems As New ArrayList
    Dim tmpDataTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "select AppID from TerminalserverUserApps where (AllowServerUser=@AllowServerUser And AccessList=@AccessList) order by OrderNr"
      DBData.Prarameter.Add("@AllowServerUser", ID)
      DBData.Prarameter.Add("@AccessList", APPListID)
      tmpDataTable = DBData.ExecuteReader
      If Not tmpDataTable Is Nothing Then
        If tmpDataTable.Rows.Count > 0 Then
          For Each tmpRow As System.Data.DataRow In tmpDataTable.Rows
            ReturnItems.Add(Convert.ToInt32(tmpRow.Item(0)))
          Next
        End If
      End If
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
    Return ReturnItems
  End Function

#End Region

#Region "LIST functions"


  ''' <summary>
  ''' Returns the view rows whose LogonUserName equals ByUSer as a copied DataTable. A query with no
  ''' matches still returns an empty copy, while a logged error or no table at all returns Nothing.
  ''' </summary>
  Public Shared Function GetListAsTable(ByVal ByUSer As String) As System.Data.DataTable
    Dim ReturnTable As System.Data.DataTable = Nothing
    Dim tmpDataTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler

    Try
      DBData.CommandText = "SELECT * FROM TerminalAllowServerUserComplete WHERE LogonUserName = @LogonUserName"
      DBData.Prarameter.Add("@LogonUserName", ByUSer)
      DBData.CommandType = CommandType.Text
      tmpDataTable = DBData.ExecuteReader
      If Not tmpDataTable Is Nothing Then
        ' Copy gives the caller a table with its own rows, independent of the handler that is
        ' disposed in Finally.
        ReturnTable = tmpDataTable.Copy
      End If
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
    Return ReturnTable
  End Function


  ''' <summary>
  ''' Returns every view row sorted by Servernumber, then UserNumBer, then AccessString descending,
  ''' as a copied DataTable, or Nothing on failure.
  ''' </summary>
  Public Shared Function GetListAsTable() As System.Data.DataTable
    Dim ReturnTable As System.Data.DataTable = Nothing
    Dim tmpDataTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "SELECT * FROM TerminalAllowServerUserComplete ORDER BY Servernumber asc,UserNumBer asc, AccessString DESC"
      DBData.CommandType = CommandType.Text
      tmpDataTable = DBData.ExecuteReader
      If Not tmpDataTable Is Nothing Then
        ReturnTable = tmpDataTable.Copy
      End If
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
    Return ReturnTable
  End Function

  ''' <summary>
  ''' Applies the same sort to an inner join of TerminalAllowServerUser with TerminalUsers and
  ''' TerminalServer instead of the view. Because of SELECT *, the result carries the columns of all
  ''' three tables. Only entries whose user row and server row both exist appear.
  ''' </summary>
  Public Shared Function GetListAsDataTable() As System.Data.DataTable
    Dim ReturnTable As System.Data.DataTable = Nothing
    Dim tmpDataTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "SELECT * FROM TerminalAllowServerUser ,TerminalUsers,TerminalServer WHERE TerminalAllowServerUser.UserID=TerminalUsers.ID AND TerminalAllowServerUser.ServerID=TerminalServer.ID ORDER BY Servernumber asc,UserNumBer asc, AccessString DESC"
      DBData.CommandType = CommandType.Text
      tmpDataTable = DBData.ExecuteReader
      If Not tmpDataTable Is Nothing Then
        ReturnTable = tmpDataTable.Copy
      End If
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
    Return ReturnTable
  End Function

  ''' <summary>
  ''' Loads every view row into objects, unsorted. Each row also triggers the app list query in the
  ''' constructor.
  ''' </summary>
  Public Shared Function GetList() As TerminalAllowServerUserCollection
    Dim ReturnItems As New TerminalAllowServerUserCollection
    Dim tmpDataTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "SELECT * FROM TerminalAllowServerUserComplete"
      tmpDataTable = DBData.ExecuteReader
      If Not tmpDataTable Is Nothing Then
        If tmpDataTable.Rows.Count > 0 Then
          For Each tmpRow As System.Data.DataRow In tmpDataTable.Rows
            ReturnItems.Add(New TerminalAllowServerUser(tmpRow))
          Next
        End If
      End If
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
    Return ReturnItems
  End Function

  ''' <summary>
  ''' Loads the view rows for one LogonUserName into objects, with the same empty-collection rules
  ''' as the other collection queries.
  ''' </summary>
  Public Shared Function GetList(ByVal ByUSer As String) As TerminalAllowServerUserCollection
    Dim ReturnItems As New TerminalAllowServerUserCollection
    Dim tmpDataTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "SELECT * FROM TerminalAllowServerUserComplete WHERE LogonUserName = @LogonUserName"
      DBData.Prarameter.Add("@LogonUserName", ByUSer)
      tmpDataTable = DBData.ExecuteReader
      If Not tmpDataTable Is Nothing Then
        If tmpDataTable.Rows.Count > 0 Then
          For Each tmpRow As System.Data.DataRow In tmpDataTable.Rows
            ReturnItems.Add(New TerminalAllowServerUser(tmpRow))
          Next
        End If
      End If
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
    Return ReturnItems
  End Function

  ''' <summary>
  ''' Sets only the LastLogonUser column of row ID, without loading or changing any instance. The
  ''' value is stored exactly as passed, while the LastLogonUser property of a loaded object runs
  ''' the column value through StringCipher.Decrypt. Errors are logged, not thrown.
  ''' </summary>
  Public Shared Sub UpdateLastUser(ByVal ID As Integer, ByVal LastUser As String)
    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "Update TerminalAllowServerUser SET LastLogonUser = @LastLogonUser WHERE ID = @ID"
      DBData.Prarameter.Add("@ID", ID)
      DBData.Prarameter.Add("@LastLogonUser", LastUser)
      DBData.ExecuteNonQuery()
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
  End Sub

#End Region

#Region "User Functions"

  ''' <summary>
  ''' Loads every view row for one UserID, giving one object per server entry that user has.
  ''' </summary>
  Public Shared Function GetListByUserID(ByVal ID As Integer) As TerminalAllowServerUserCollection
    Dim ReturnItems As New TerminalAllowServerUserCollection
    Dim tmpDataTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "SELECT * FROM TerminalAllowServerUserComplete WHERE (UserID = @UserID)"
      DBData.Prarameter.Add("@UserID", ID)
      tmpDataTable = DBData.ExecuteReader
      If Not tmpDataTable Is Nothing Then
        If tmpDataTable.Rows.Count > 0 Then
          For Each tmpRow As System.Data.DataRow In tmpDataTable.Rows
            ReturnItems.Add(New TerminalAllowServerUser(tmpRow))
          Next
        End If
      End If
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
    Return ReturnItems
  End Function

  ''' <summary>
  ''' Narrows GetListByUserID to rows whose LogonUserName also matches ByUser.
  ''' </summary>
  Public Shared Function GetListByUserID(ByVal ID As Integer, ByVal ByUser As String) As TerminalAllowServerUserCollection
    Dim ReturnItems As New TerminalAllowServerUserCollection
    Dim tmpDataTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler
    Try
      DBData.CommandText = "SELECT * From TerminalAllowServerUserComplete WHERE (UserID = @UserID AND LogonUserName = @LogonUserName)"
      DBData.Prarameter.Add("@UserID", ID)
      DBData.Prarameter.Add("@LogonUserName", ByUser)
      tmpDataTable = DBData.ExecuteReader
      If Not tmpDataTable Is Nothing Then
        If tmpDataTable.Rows.Count > 0 Then
          For Each tmpRow As System.Data.DataRow In tmpDataTable.Rows
            ReturnItems.Add(New TerminalAllowServerUser(tmpRow))
          Next
        End If
      End If
    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
    Return ReturnItems
  End Function


#End Region

#Region "Save"

  ''' <summary>
  ''' Writes the object to TerminalAllowServerUser: an INSERT when IsNewDatabaseObject is True,
  ''' otherwise an UPDATE of row ID. Exceptions are logged and swallowed. A caller can only spot a
  ''' failed first save because IsNewDatabaseObject stays True and ID keeps its old value. The icon
  ''' is not written here; only the IconStore setter stores it.
  ''' </summary>
  Public Overridable Sub Save()
    Dim tmpTable As System.Data.DataTable = Nothing
    Dim DBData As New DataHandler
    Try
      If IsNewDatabaseObject = True Then
        ' The INSERT is followed by a SELECT of the row whose ID equals SCOPE_IDENTITY(), so
        ' ExecuteReader returns the new row. The generated ID and UID are read back in the same
        ' round trip. Column names such as TmeplateName and LogonPasswort must match the table
        ' exactly.
        DBData.CommandText = "INSERT into TerminalAllowServerUser (UserID, ServerID, " & _
             "Enabled, UseUserPool, LogonUserName, LogonDomainName, " & _
             "LogonPasswort, TSGServer, TSGServerUser, TSGActiveProfile, NoOptions, " & _
             "AllowDriveMap, AllowDevicesMap, AllowPrinterMap, AllowSmartCardsMap, " & _
             "AllowPortsMap, AllowPOSDevicesMap, AllowClipBoardMap, CollorDepth, " & _
             "PerformanceFlags, AudioMap, DesktopSizeMode, ScreenMode, ToConsole, " & _
             "TransParentMode, TransParentModeColor, UseAppMode, AppPrefix, " & _
             "AppProgGroup, AppAddProgGroup, AppAddDesktop, AppDoNotRemoveLinks, " & _
             "AllowMultiScreen, RemoteAppHostAppDir, " & _
             "DataID, DataStr, ExternalUserID, LastLogonUser, TermFlags, " & _
             "AppCreatePath2, AppCreatePath1, AppFlags, DescriptSource, DescriptShort, " & _
             "Description, PlugInClass, TemplateFlag, TmeplateName, TemplateUseID, " & _
             "HtmlStarterTemplate, BaseColor, OrderNr, AllowedDrives, AllowedPrinters, " & _
             "MessageBoxTemplate, ClientScriptTemplate)" & _
             " values " & _
             "(@UserID, @ServerID, @Enabled, @UseUserPool, @LogonUserName, @LogonDomainName," & _
             " @LogonPasswort, @TSGServer, @TSGServerUser, @TSGActiveProfile, @NoOptions, " & _
             "@AllowDriveMap, @AllowDevicesMap, @AllowPrinterMap, @AllowSmartCardsMap, " & _
             "@AllowPortsMap, @AllowPOSDevicesMap, @AllowClipBoardMap, @CollorDepth, " & _
             "@PerformanceFlags, @AudioMap, @DesktopSizeMode, @ScreenMode, @ToConsole, " & _
             "@TransParentMode, @TransParentModeColor, @UseAppMode, @AppPrefix, " & _
             "@AppProgGroup, @AppAddProgGroup, @AppAddDesktop, @AppDoNotRemoveLinks, " & _
             "@AllowMultiScreen, @RemoteAppHostAppDir, " & _
             "@DataID, @DataStr, @ExternalUserID, @LastLogonUser, @TermFlags, " & _
             "@AppCreatePath2, @AppCreatePath1, @AppFlags, @DescriptSource, @DescriptShort, " & _
             "@Description, @PlugInClass, @TemplateFlag, @TemplateName, @TemplateUseID, " & _
             "@HtmlStarterTemplate, @BaseColor, @OrderNr, @AllowedDrives, @AllowedPrinters, " & _
             "@MessageBoxTemplate, @ClientScriptTemplate)SELECT * FROM TerminalAllowServerUser WHERE ID = SCOPE_IDENTITY()"
      Else
        ' @ID is needed only by the UPDATE. Parameters are matched by name, so adding it before
        ' the command text makes no difference.
        DBData.Prarameter.Add("@ID", ID)
        DBData.CommandText = "UPDATE TerminalAllowServerUser SET UserID= @UserID, ServerID = @ServerID, " & _
             "Enabled = @Enabled, UseUserPool = @UseUserPool, " & _
             "LogonUserName = @LogonUserName, LogonDomainName = @LogonDomainName, " & _
             "LogonPasswort = @LogonPasswort, TSGServer = @TSGServer, " & _
             "TSGServerUser = @TSGServerUser, TSGActiveProfile = @TSGActiveProfile, NoOptions = @NoOptions, " & _
             "AllowDriveMap = @AllowDriveMap, AllowDevicesMap = @AllowDevicesMap, " & _
             "AllowPrinterMap = @AllowPrinterMap, AllowSmartCardsMap = @AllowSmartCardsMap, " & _
             "AllowPortsMap = @AllowPortsMap, AllowPOSDevicesMap = @AllowPOSDevicesMap, " & _
             "AllowClipBoardMap = @AllowClipBoardMap, CollorDepth = @CollorDepth, " & _
             "PerformanceFlags = @PerformanceFlags, AudioMap = @AudioMap, " & _
             "DesktopSizeMode = @DesktopSizeMode, ScreenMode = @ScreenMode, ToConsole = @ToConsole, " & _
             "TransParentMode = @TransParentMode, TransParentModeColor = @TransParentModeColor, " & _
             "UseAppMode = @UseAppMode, AppPrefix = @AppPrefix, " & _
             "AppProgGroup = @AppProgGroup, " & _
             "AppAddProgGroup = @AppAddProgGroup, AppAddDesktop = @AppAddDesktop, " & _
             "AppDoNotRemoveLinks = @AppDoNotRemoveLinks, AllowMultiScreen = @AllowMultiScreen, " & _
             "RemoteAppHostAppDir = @RemoteAppHostAppDir, " & _
             "DataID = @DataID, DataStr = @DataStr, " & _
             "ExternalUserID = @ExternalUserID, LastLogonUser = @LastLogonUser, " & _
             "TermFlags = @TermFlags, AppCreatePath2 = @AppCreatePath2, " & _
             "AppCreatePath1 = @AppCreatePath1, AppFlags = @AppFlags, " & _
             "DescriptSource = @DescriptSource, DescriptShort = @DescriptShort, " & _
             "Description = @Description, PlugInClass = @PlugInClass, " & _
             "TemplateFlag = @TemplateFlag, TmeplateName = @TemplateName, " & _
             "TemplateUseID = @TemplateUseID, " & _
             "HtmlStarterTemplate = @HtmlStarterTemplate, BaseColor = @BaseColor, " & _
             "OrderNr = @OrderNr, " & _
             "AllowedDrives = @AllowedDrives, AllowedPrinters = @AllowedPrinters, " & _
             "MessageBoxTemplate=@MessageBoxTemplate, ClientScriptTemplate=@ClientScriptTemplate WHERE ID = @ID"
      End If

      ' Parameters are added after the branch, so INSERT and UPDATE share one list. Each @name
      ' used in either statement has to be added here.
      DBData.Prarameter.Add("@UserID", UserID)
      DBData.Prarameter.Add("@ServerID", ServerID)
      DBData.Prarameter.Add("@Enabled", Enabled)
      DBData.Prarameter.Add("@UseUserPool", UseUserPool)
      ' The logon user, domain, password and last logon user are passed as raw fields, not through
      ' the properties. The columns therefore receive the StringCipher form, which the row
      ' constructor later reads back unchanged.
      DBData.Prarameter.Add("@LogonUserName", mLogonUser)
      DBData.Prarameter.Add("@LogonDomainName", mLogonDomain)
      DBData.Prarameter.Add(StringTable.GetString(16631), mStartProgram)
      DBData.Prarameter.Add(StringTable.GetString(16658), mStartProgramArgs)
      DBData.Prarameter.Add(StringTable.GetString(16693), mWorkingDir)
      DBData.Prarameter.Add("@LogonPasswort", mLogonPassword)
      DBData.Prarameter.Add("@TSGServer", TSGServer)
      DBData.Prarameter.Add("@TSGServerUser", TSGServerUser)
      DBData.Prarameter.Add("@TSGActiveProfile", TSGByPassIfLocal)
      DBData.Prarameter.Add("@NoOptions", NoOptions)
      DBData.Prarameter.Add("@AllowDriveMap", AllowDriveMap)
      DBData.Prarameter.Add("@AllowDevicesMap", AllowDevicesMap)
      DBData.Prarameter.Add("@AllowPrinterMap", AllowPrinterMap)
      DBData.Prarameter.Add("@AllowSmartCardsMap", AllowSmartCardsMap)
      DBData.Prarameter.Add("@AllowPortsMap", AllowPortsMap)
      DBData.Prarameter.Add("@AllowPOSDevicesMap", AllowPOSDevicesMap)
      DBData.Prarameter.Add("@AllowClipBoardMap", AllowClipBoardMap)
      DBData.Prarameter.Add("@CollorDepth", CollorDepth)
      DBData.Prarameter.Add("@PerformanceFlags", PerformanceFlags)
      DBData.Prarameter.Add("@AudioMap", AudioMap)
      DBData.Prarameter.Add("@DesktopSizeMode", DesktopSizeMode)
      DBData.Prarameter.Add("@ScreenMode", ScreenMode)
      DBData.Prarameter.Add("@ToConsole", ToConsole)
      DBData.Prarameter.Add("@TransParentMode", TransParentMode)
      DBData.Prarameter.Add("@TransParentModeColor", TransParentModeColor)
      DBData.Prarameter.Add("@UseAppMode", UseAppMode)
      DBData.Prarameter.Add("@AppPrefix", AppPrefix)
      DBData.Prarameter.Add("@AppProgGroup", AppProgGroup)
      DBData.Prarameter.Add("@AppAddProgGroup", AppAddProgGroup)
      DBData.Prarameter.Add("@AppAddDesktop", AppAddDesktop)
      DBData.Prarameter.Add("@AppDoNotRemoveLinks", AppDoNotRemoveLinks)
      DBData.Prarameter.Add("@AllowMultiScreen", AllowMultiScreen)
      DBData.Prarameter.Add("@RemoteAppHostAppDir", RemoteAppHostAppDir)
      DBData.Prarameter.Add("@DataID", DataID)
      DBData.Prarameter.Add("@DataStr", DataStr)
      DBData.Prarameter.Add("@ExternalUserID", ExternalUserID)
      DBData.Prarameter.Add("@LastLogonUser", mLastLogonUser)
      ' Enum values go through CInt so the integer columns receive their numeric value. For
      ' example, AutoStart Or HideSession is written as 6.
      DBData.Prarameter.Add("@TermFlags", CInt(TermFlags))
      DBData.Prarameter.Add("@AppCreatePath2", AppCreatePath2)
      DBData.Prarameter.Add("@AppCreatePath1", AppCreatePath1)
      DBData.Prarameter.Add("@AppFlags", CInt(AppFlags))
      DBData.Prarameter.Add("@DescriptSource", CInt(DescriptionSource))
      DBData.Prarameter.Add("@DescriptShort", DescriptionShort)
      DBData.Prarameter.Add("@Description", Description)
      DBData.Prarameter.Add("@PlugInClass", PlugInClass)
      DBData.Prarameter.Add("@TemplateFlag", TemplateFlag)
      DBData.Prarameter.Add("@TemplateName", TemplateName)
      DBData.Prarameter.Add("@TemplateUseID", TemplateUseID)
      DBData.Prarameter.Add("@HtmlStarterTemplate", HtmlStarterTemplate)
      DBData.Prarameter.Add("@BaseColor", BaseColor)
      DBData.Prarameter.Add("@OrderNr", mOrderNr)
      DBData.Prarameter.Add("@AllowedDrives", mAllowedDrives)
      DBData.Prarameter.Add("@AllowedPrinters", mAllowedPrinters)
      DBData.Prarameter.Add("@MessageBoxTemplate", mMessageBoxTemplate)
      DBData.Prarameter.Add("@ClientScriptTemplate", mClientScriptTemplate)

      ' For an INSERT this returns the new row. ID and UID are taken from the result only when a
      ' row comes back, so an UPDATE that returns no rows leaves them unchanged.
      tmpTable = DBData.ExecuteReader
      If Not tmpTable Is Nothing Then
        If tmpTable.Rows.Count > 0 Then
          mID = CInt(tmpTable.Rows(0).Item(StringTable.GetString(9943)))
          Me.mUID = CType(tmpTable.Rows(0).Item(StringTable.GetString(11479)), Guid)
        End If
      End If
      ' The handler is reset after the main statement. The event below is saved through
      ' TerminalScriptEvent, not through this handler.
      DBData.Prarameter.Clear()
      DBData.CommandType = CommandType.Text
      If CreateEvents = True Then
        ' 2003 is used after an update and 2001 after an insert. IsNewDatabaseObject must still
        ' hold its old value at this point, which is why it is cleared only after the event.
        Dim CreatEventID As Integer = 2003
        If IsNewDatabaseObject = True Then
          CreatEventID = 2001
        End If

        Dim tmpEvents As TerminalScriptEvent = TerminalScriptEvent.CreateEvent(TerminalScript.ScriptTypes.TerminalServer, CreatEventID, ServerID)
        If Not tmpEvents Is Nothing Then
          tmpEvents.TServerID = ServerID
          ' The event names the access entry by its ID, which for a new row is the identity just
          ' read back.
          tmpEvents.DataObjectID = ID
          tmpEvents.DataObjectType = TerminalScriptEvent.OjectTypes.Access
          tmpEvents.State = TerminalScriptEvent.States.Created
          tmpEvents.Save()
        End If
        tmpEvents = Nothing
      End If
      ' Only reached if the statement and the event code did not throw. A failed first save
      ' therefore leaves the object marked new, and a retry inserts again.
      IsNewDatabaseObject = False

    Catch ex As Exception
      Connection.LogException(ex)
    Finally
      DBData.Dispose()
      DBData = Nothing
    End Try
  End Sub

#End Region

#Region "Properties"

  Public Overridable Property MessageBoxTemplate() As String
    Get
      Return mMessageBoxTemplate
    End Get
    Set(ByVal value As String)
      mMessageBoxTemplate = value
    End Set
  End Property

  Public Overridable Property ClientScriptTemplate() As String
    Get
      Return mClientScriptTemplate
    End Get
    Set(ByVal value As String)
      mClientScriptTemplate = value
    End Set
  End Property

  Public Overridable Property AllowClipBoardMap() As Integer
    Get
      Return mAllowClipBoardMap
    End Get
    Set(ByVal value As Integer)
      mAllowClipBoardMap = value
    End Set
  End Property

  Public Overridable Property AllowDevicesMap() As Integer
    Get
      Return mAllowDevicesMap
    End Get
    Set(ByVal value As Integer)
      mAllowDevicesMap = value
    End Set
  End Property

  Public Overridable Property AllowDriveMap() As Integer
    Get
      Return mAllowDriveMap
    End Get
    Set(ByVal value As Integer)
      mAllowDriveMap = value
    End Set
  End Property

  Public Property AllowMultiScreen() As Boolean
    Get
      Return mAllowMultiScreen
    End Get
    Set(ByVal value As Boolean)
      mAllowMultiScreen = value
    End Set
  End Property

  Public Overridable Property AllowPortsMap() As Integer
    Get
      Return mAllowPortsMap
    End Get
    Set(ByVal value As Integer)
      mAllowPortsMap = value
    End Set
  End Property

  Public Overridable Property AllowPOSDevicesMap() As Integer
    Get
      Return mAllowPOSDevicesMap
    End Get
    Set(ByVal value As Integer)
      mAllowPOSDevicesMap = value
    End Set
  End Property

  Public Overridable Property AllowedDrives() As String
    Get
      Return mAllowedDrives
    End Get
    Set(ByVal value As String)
      mAllowedDrives = value
    End Set
  End Property

  Public Overridable Property AllowedPrinters() As String
    Get
      Return mAllowedPrinters
    End Get
    Set(ByVal value As String)
      mAllowedPrinters = value
    End Set
  End Property

  Public Overridable Property AllowPrinterMap() As Integer
    Get
      Return mAllowPrinterMap
    End Get
    Set(ByVal value As Integer)
      mAllowPrinterMap = value
    End Set
  End Property

  Public Overridable Property AllowSmartCardsMap() As Integer
    Get
      Return mAllowSmartCardsMap
    End Get
    Set(ByVal value As Integer)
      mAllowSmartCardsMap = value
    End Set
  End Property

  Public Property AppAddDesktop() As Boolean
    Get
      Return mAppAddDesktop
    End Get
    Set(ByVal value As Boolean)
      mAppAddDesktop = value
    End Set
  End Property

  Public Property AppAddProgGroup() As Boolean
    Get
      Return mAppAddProgGroup
    End Get
    Set(ByVal value As Boolean)
      mAppAddProgGroup = value
    End Set
  End Property

  Public Property AppDoNotRemoveLinks() As Boolean
    Get
      Return mAppDoNotRemoveLinks
    End Get
    Set(ByVal value As Boolean)
      mAppDoNotRemoveLinks = value
    End Set
  End Property

  Public Property AppPrefix() As String
    Get
      Return mAppPrefix
    End Get
    Set(ByVal value As String)
      mAppPrefix = value
    End Set
  End Property

  Public Property AppProgGroup() As String
    Get
      Return mAppProgGroup
    End Get
    Set(ByVal value As String)
      mAppProgGroup = value
    End Set
  End Property

  Public Overridable Property AudioMap() As Integer
    Get
      Return mAudioMap
    End Get
    Set(ByVal value As Integer)
      mAudioMap = value
    End Set
  End Property

  Public Overridable Property CollorDepth() As Integer
    Get
      Return mCollorDepth
    End Get
    Set(ByVal value As Integer)
      mCollorDepth = value
    End Set
  End Property

  ''' <summary>
  ''' Only Save reads this. Delete takes its own CreateEvents argument instead.
  ''' </summary>
  Public Property CreateEvents() As Boolean
    Get
      Return mCreateEvents
    End Get
    Set(ByVal value As Boolean)
      mCreateEvents = value
    End Set
  End Property

  Public Property DataID() As Integer
    Get
      Return mDataID
    End Get
    Set(ByVal value As Integer)
      mDataID = value
    End Set
  End Property

  Public Property DataStr() As String
    Get
      Return mDataStr
    End Get
    Set(ByVal value As String)
      mDataStr = value
    End Set
  End Property

  Public Overridable Property DesktopSizeMode() As Integer
    Get
      Return mDesktopSizeMode
    End Get
    Set(ByVal value As Integer)
      mDesktopSizeMode = value
    End Set
  End Property

  Public Overridable Property Enabled() As Boolean
    Get
      Return mEnabled
    End Get
    Set(ByVal value As Boolean)
      mEnabled = value
    End Set
  End Property

  Public Property ExternalUserID() As Integer
    Get
      Return mExternalUserID
    End Get
    Set(ByVal value As Integer)
      mExternalUserID = value
    End Set
  End Property

  Public Overridable Property ID() As Integer
    Get
      Return mID
    End Get
    Set(ByVal value As Integer)
      mID = value
    End Set
  End Property

  ''' <summary>
  ''' Read-only. It is set only from database rows in the row constructor and after an insert, or
  ''' copied by Clone.
  ''' </summary>
  Public Overridable ReadOnly Property UID() As Guid
    Get
      Return mUID
    End Get
  End Property

  ''' <summary>
  ''' Setting this to True on a loaded object makes the next Save insert a new row with the same
  ''' values instead of updating row ID.
  ''' </summary>
  Public Overridable Property IsNewDatabaseObject() As Boolean
    Get
      Return mIsNewDatabaseObject
    End Get
    Set(ByVal value As Boolean)
      mIsNewDatabaseObject = value
    End Set
  End Property

  ''' <summary>
  ''' The getter decrypts and the setter encrypts through StringCipher on each access, so the field
  ''' holds the encrypted form that Save writes directly.
  ''' </summary>
  Public Property LastLogonUser() As String
    Get
      Return StringCipher.Decrypt(mLastLogonUser)
    End Get
    Set(ByVal value As String)
      mLastLogonUser = StringCipher.Encrypt(value)
    End Set
  End Property

  ''' <summary>
  ''' On first read, builds a caption from the user's NumberUser and the server's DescriptionShort,
  ''' then caches it. For each part, an ID of 0 or below, or any exception from the lookup,
  ''' substitutes StringTable fallback text. A disabled entry gets a further suffix. Because the
  ''' result is cached, later changes to UserID, ServerID or Enabled do not change the caption.
  ''' </summary>
  Public Overridable ReadOnly Property ListDescription() As String
    Get
      If mListDescription Is Nothing Then
        If UserID > 0 Then
          Try
            ' If TerminalUser.Create returns Nothing, the member access throws, and the Catch
            ' turns that into the fallback text.
            mListDescription = TerminalUser.Create(UserID).NumberUser
          Catch ex As Exception
            mListDescription = StringTable.GetString(18114)
          End Try
        Else
          mListDescription = StringTable.GetString(18114)
        End If
        If ServerID > 0 Then
          Try
            mListDescription = mListDescription & StringTable.GetString(18125) & TerminalServer.Create(ServerID).DescriptionShort
          Catch ex As Exception
            mListDescription &= StringTable.GetString(18138)
          End Try
        Else
          mListDescription &= StringTable.GetString(18138)
        End If
        If Not Enabled Then
          mListDescription &= StringTable.GetString(18161)
        End If
      End If
      Return mListDescription
    End Get
  End Property

  ''' <summary>
  ''' Builds and caches a caption for the list. When DescriptionSource is Server, it uses the
  ''' server's DescriptionShort; otherwise it uses this entry's own DescriptionShort. The prefix is
  ''' chosen by culture. Failures and a ServerID of 0 or below fall back to one StringTable text,
  ''' and a disabled entry gets the same suffix as ListDescription. Like ListDescription, it is
  ''' never rebuilt once set.
  ''' </summary>
  Public Overridable ReadOnly Property ListUser() As String
    Get
      If mListUser Is Nothing Then
        If mDescriptionSource = TerminalDescriptSource.Server Then
          If ServerID > 0 Then
            Try
              ' LCID 1031 is German (Germany). Any other culture, including other German locales,
              ' takes the second prefix.
              If System.Threading.Thread.CurrentThread.CurrentCulture.LCID = 1031 Then
                mListUser = StringTable.GetString(18182) & TerminalServer.Create(ServerID).DescriptionShort
              Else
                mListUser = StringTable.GetString(18207) & TerminalServer.Create(ServerID).DescriptionShort
              End If
            Catch ex As Exception
              mListUser = StringTable.GetString(18228)
            End Try
          Else
            mListUser = StringTable.GetString(18228)
          End If
        Else
          Try
            If System.Threading.Thread.CurrentThread.CurrentCulture.LCID = 1031 Then
              mListUser = StringTable.GetString(18241) & mDescriptionShort
            Else
              mListUser = StringTable.GetString(18258) & mDescriptionShort
            End If
          Catch ex As Exception
            mListUser = StringTable.GetString(18228)
          End Try
        End If
        If Not Enabled Then
          mListUser &= StringTable.GetString(18161)
        End If
      End If
      Return mListUser
    End Get
  End Property

  ''' <summary>
  ''' As with LogonUser and LogonPassword, the stored field is StringCipher output and the getter
  ''' decrypts it on each read.
  ''' </summary>
  Public Overridable Property LogonDomain() As String
    Get
      Return StringCipher.Decrypt(mLogonDomain)
    End Get
    Set(ByVal value As String)
      mLogonDomain = StringCipher.Encrypt(value)
    End Set
  End Property

  Public Overridable Property LogonPassword() As String
    Get
      Return StringCipher.Decrypt(mLogonPassword)
    End Get
    Set(ByVal value As String)
      mLogonPassword = StringCipher.Encrypt(value)
    End Set
  End Property

  ''' <summary>
  ''' Assigning a value replaces the stored encrypted form, which Save writes to the LogonUserName
  ''' column.
  ''' </summary>
  Public Overridable Property LogonUser() As String
    Get
      Return StringCipher.Decrypt(mLogonUser)
    End Get
    Set(ByVal value As String)
      mLogonUser = StringCipher.Encrypt(value)
    End Set
  End Property

  Public Overridable Property NoOptions() As Boolean
    Get
      Return mNoOptions
    End Get
    Set(ByVal value As Boolean)
      mNoOptions = value
    End Set
  End Property

  Public Overridable Property PerformanceFlags() As Integer
    Get
      Return mPerformanceFlags
    End Get
    Set(ByVal value As Integer)
      mPerformanceFlags = value
    End Set
  End Property

  Public Property RemoteAppHostAppDir() As String
    Get
      Return mRemoteAppHostAppDir
    End Get
    Set(ByVal value As String)
      mRemoteAppHostAppDir = value
    End Set
  End Property

  Public Overridable Property ScreenMode() As Integer
    Get
      Return mScreenMode
    End Get
    Set(ByVal value As Integer)
      mScreenMode = value
    End Set
  End Property

  Public Overridable Property AppCreatePath1() As String
    Get
      Return mAppCreatePath1
    End Get
    Set(ByVal value As String)
      mAppCreatePath1 = value
    End Set
  End Property

  Public Overridable Property AppCreatePath2() As String
    Get
      Return mAppCreatePath2
    End Get
    Set(ByVal value As String)
      mAppCreatePath2 = value
    End Set
  End Property

  Public Overridable Property OrderNr() As Integer
    Get
      Return mOrderNr
    End Get
    Set(ByVal value As Integer)
      mOrderNr = value
    End Set
  End Property

  Public Overridable Property AppFlags() As TerminalAccessAppFlags
    Get
      Return mAppFlags
    End Get
    Set(ByVal value As TerminalAccessAppFlags)
      mAppFlags = value
    End Set
  End Property

  Public Overridable Property DescriptionSource() As TerminalDescriptSource
    Get
      Return mDescriptionSource
    End Get
    Set(ByVal value As TerminalDescriptSource)
      mDescriptionSource = value
    End Set
  End Property

  ''' <summary>
  ''' Loads the apps linked to this user and entry on first read. For an unsaved object it stays
  ''' Nothing, so callers must handle Nothing. Once loaded, it is cached and not refreshed when
  ''' UserID or ID change.
  ''' </summary>
  Public Overridable ReadOnly Property AppList() As TerminalUserAppsCollection
    Get
      If mAppList Is Nothing Then
        If Not IsNewDatabaseObject Then
          mAppList = TerminalUserApps.GetListByUserAndAccessListIDWithAppData(mUserID, mID)
        End If
      End If
      Return mAppList
    End Get
  End Property

  ''' <summary>
  ''' Values longer than 50 characters are cut to their first 50, so a 60-character text keeps
  ''' characters 1 to 50. Assigning Nothing throws when Length is read.
  ''' </summary>
  Public Overridable Property DescriptionShort() As String
    Get
      Return mDescriptionShort
    End Get
    Set(ByVal value As String)
      If value.Length > 50 Then
        value = value.Substring(0, 50)
      End If
      mDescriptionShort = value
    End Set
  End Property

  Public Overridable Property PlugInClass() As String
    Get
      Return mPlugInClass
    End Get
    Set(ByVal value As String)
      mPlugInClass = value
    End Set
  End Property

  ''' <summary>
  ''' Applies the same truncation as DescriptionShort, at 200 characters.
  ''' </summary>
  Public Overridable Property Description() As String
    Get
      Return mDescription
    End Get
    Set(ByVal value As String)
      If value.Length > 200 Then
        value = value.Substring(0, 200)
      End If
      mDescription = value
    End Set
  End Property

  Public Overridable Property ServerID() As Integer
    Get
      Return mServerID
    End Get
    Set(ByVal value As Integer)
      mServerID = value
    End Set
  End Property

  Public Overridable Property StartProgram() As String
    Get
      Return mStartProgram
    End Get
    Set(ByVal value As String)
      mStartProgram = value
    End Set
  End Property

  Public Overridable Property StartProgramArgs() As String
    Get
      Return mStartProgramArgs
    End Get
    Set(ByVal value As String)
      mStartProgramArgs = value
    End Set
  End Property

  Public Property TermFlags() As TerminalAccessFlags
    Get
      Return mTermFlags
    End Get
    Set(ByVal value As TerminalAccessFlags)
      mTermFlags = value
    End Set
  End Property

  Public Property TemplateFlag() As TemplateFlags
    Get
      Return mTemplateFlag
    End Get
    Set(ByVal value As TemplateFlags)
      mTemplateFlag = value
    End Set
  End Property

  ''' <summary>
  ''' Nothing is ignored and keeps the previous name.
  ''' </summary>
  Public Property TemplateName() As String
    Get
      Return mTemplateName
    End Get
    Set(ByVal value As String)
      If Not value Is Nothing Then
        mTemplateName = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Negative values are ignored, so setting -1 keeps the old ID, while 0 and above are stored.
  ''' </summary>
  Public Property TemplateUseID() As Long
    Get
      Return mTemplateUseID
    End Get
    Set(ByVal value As Long)
      If value >= 0 Then
        mTemplateUseID = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' This property and BaseColor both ignore Nothing and keep their previous value.
  ''' </summary>
  Public Property HtmlStarterTemplate() As String
    Get
      Return mHtmlStarterTemplate
    End Get
    Set(ByVal value As String)
      If Not value Is Nothing Then
        mHtmlStarterTemplate = value
      End If
    End Set
  End Property

  Public Property BaseColor() As String
    Get
      Return mBaseColor
    End Get
    Set(ByVal value As String)
      If Not value Is Nothing Then
        mBaseColor = value
      End If
    End Set
  End Property

  Public Overridable Property ToConsole() As Boolean
    Get
      Return mToConsole
    End Get
    Set(ByVal value As Boolean)
      mToConsole = value
    End Set
  End Property

  Public Overridable Property TransParentMode() As Boolean
    Get
      Return mTransParentMode
    End Get
    Set(ByVal value As Boolean)
      mTransParentMode = value
    End Set
  End Property

  Public Overridable Property TransParentModeColor() As String
    Get
      Return mTransParentModeColor
    End Get
    Set(ByVal value As String)
      mTransParentModeColor = value
    End Set
  End Property

  Public Overridable Property TSGByPassIfLocal() As Boolean
    Get
      Return mTSGByPassIfLocal
    End Get
    Set(ByVal value As Boolean)
      mTSGByPassIfLocal = value
    End Set
  End Property

  Public Overridable Property TSGServer() As Integer
    Get
      Return mTSGServer
    End Get
    Set(ByVal value As Integer)
      mTSGServer = value
    End Set
  End Property

  Public Overridable Property TSGServerUser() As Integer
    Get
      Return mTSGServerUser
    End Get
    Set(ByVal value As Integer)
      mTSGServerUser = value
    End Set
  End Property

  Public Property UseAppMode() As Boolean
    Get
      Return mUseAppMode
    End Get
    Set(ByVal value As Boolean)
      mUseAppMode = value
    End Set
  End Property

  Public Overridable Property UserID() As Integer
    Get
      Return mUserID
    End Get
    Set(ByVal value As Integer)
      mUserID = value
    End Set
  End Property

  Public Overridable Property UseUserPool() As Integer
    Get
      Return mUseUserPool
    End Get
    Set(ByVal value As Integer)
      mUseUserPool = value
    End Set
  End Property

  Public Overridable Property WorkingDir() As String
    Get
      Return mWorkingDir
    End Get
    Set(ByVal value As String)
      mWorkingDir = value
    End Set
  End Property

  ''' <summary>
  ''' Calls LoadIconStore while the array is empty. If the entry is unsaved or has no icon data,
  ''' every read repeats the attempt.
  ''' </summary>
  Public ReadOnly Property IconStoreBytes() As Byte()
    Get
      If mIconStoreBytes.Length = 0 Then
        LoadIconStore()
      End If
      Return mIconStoreBytes
    End Get
  End Property

  ''' <summary>
  ''' The getter loads from the database when no icon is cached. The setter stores a different
  ''' object and writes it to the database at once through SaveIconStore, rather than waiting for
  ''' Save. On an unsaved object only the in-memory value changes, and Save does not write the icon
  ''' later.
  ''' </summary>
  Public Property IconStore() As System.Drawing.Icon
    Get
      If mIconStore Is Nothing Then
        LoadIconStore()
      End If
      Return mIconStore
    End Get
    Set(ByVal value As System.Drawing.Icon)
      ' This is a reference comparison: assigning the same Icon object again skips the database
      ' write, while an equal but separate object triggers it.
      If Not mIconStore Is value Then
        mIconStore = value
        SaveIconStore()
      End If
    End Set
  End Property

#End Region

#Region "Icon"

  ''' <summary>
  ''' Fetches this ID's icon row with a query whose text comes from StringTable, then decodes column
  ''' 1 through Connection.GetIcon, which is handed mIconStoreBytes. IconStoreBytes depends on this
  ''' call for its data. Skipped for unsaved objects, and errors are logged.
  ''' </summary>
  Private Sub LoadIconStore()
    If Not IsNewDatabaseObject Then
      Dim tmpTable As System.Data.DataTable = Nothing
      Dim DBData As New DataHandler
      Try
        DBData.CommandText = StringTable.GetString(14107)
        DBData.Prarameter.Add("@ID", ID)
        tmpTable = DBData.ExecuteReader
        If Not tmpTable Is Nothing Then
          If tmpTable.Rows.Count > 0 Then
            mIconStore = Connection.GetIcon(tmpTable.Rows(0), 1, mIconStoreBytes)
          End If
        End If
      Catch ex As Exception
        Connection.LogException(ex)
      Finally
        DBData.Dispose()
        DBData = Nothing
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Converts mIconStore to bytes and keeps them in mIconStoreBytes so IconStoreBytes matches the
  ''' new icon, then writes them to row ID straight away. Does nothing for unsaved objects, and
  ''' errors are logged.
  ''' </summary>
  Private Sub SaveIconStore()
    If Not IsNewDatabaseObject Then
      Dim DBData As New DataHandler
      Try
        DBData.CommandText = StringTable.GetString(18277)
        DBData.Prarameter.Add("@ID", ID)
        mIconStoreBytes = Connection.IconToBytes(mIconStore)
        DBData.Prarameter.Add(StringTable.GetString(18348), mIconStoreBytes)
        DBData.ExecuteNonQuery()
      Catch ex As Exception
        Connection.LogException(ex)
      Finally
        DBData.Dispose()
        DBData = Nothing
      End Try
    End If
  End Sub

#End Region

#Region "Enums"

  ''' <summary>
  ''' Flags combine bitwise, so UseTemplate Or UseOwnUserData is 3, and Save writes the combined
  ''' value.
  ''' </summary>
  <Flags()> _
  Public Enum TemplateFlags As Integer
    None = 0
    UseTemplate = 1
    UseOwnUserData = 2
    IsTemplate = 4
  End Enum

  ''' <summary>
  ''' The bits pair a create option and a delete-on-exit option for each of the two app paths. For
  ''' example, CreatePath1 Or DeleteOnExitPath1 is 5, stored as an integer in AppFlags.
  ''' </summary>
  <Flags()> _
  Public Enum TerminalAccessAppFlags As Integer
    None = 0
    CreatePath1 = 1
    CreatePath2 = 2
    DeleteOnExitPath1 = 4
    DeleteOnExitPath2 = 8
  End Enum

  ''' <summary>
  ''' Stored in TermFlags as an integer, where combinations add up. For example, AutoStart Or
  ''' RDPNoAuthServer is 10.
  ''' </summary>
  <Flags()> _
  Public Enum TerminalAccessFlags As Integer
    None = 0
    EngOfLogoff = 1
    AutoStart = 2
    HideSession = 4
    RDPNoAuthServer = 8
  End Enum

  ''' <summary>
  ''' Not a flags enum. ListUser uses the server's short description for Server and this entry's
  ''' DescriptionShort for any other value.
  ''' </summary>
  Public Enum TerminalDescriptSource As Integer
    Server = 0
    Custom = 1
  End Enum

#End Region

End Class
End Namespace
