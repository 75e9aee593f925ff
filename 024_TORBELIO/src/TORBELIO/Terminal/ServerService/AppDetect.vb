' Finds executables on the server and stores them as terminal apps for one server ID, and keeps
' the Windows RemoteApp allow list under TSAppAllowList in step with each stored app's RemoteApp
' flag. The constructor turns two newline-separated text blocks into lowercase, de-duplicated
' lists: executable names to skip, and extra folders to scan. StartDetect first reads the paths
' already on the allow list. It then gathers candidate paths from the App Paths registry key,
' optionally from the Program Files folders, and from the extra folders, and passes each one
' through EvaluateApp to fill an AppInfo. It then updates or creates the stored apps for the
' server. SetRemoteApp works the other way: it adds or removes the allow-list entry for one stored
' app, and most failures are caught and handed to SF.WriteLog rather than thrown.
#Region "Imports"

Imports System.Threading
Imports System.IO
Imports System.Windows.Forms
Imports TORBELIO.Terminal.TerminalData
Imports Microsoft.Win32
Imports ScriptEvents

#End Region


Namespace TORBELIO.Terminal.ServerService

    ''' <summary>
    ''' Each instance keeps its skip list, extra folder list and Program Files switch from
    ''' construction, and every StartDetect call reuses them.
    ''' </summary>
    Public Class AppDetect

#Region "Private Class Type"

        ''' <summary>
        ''' Holds what detection learned about one executable. It is disposable because it owns the
        ''' icon and the 72x72 preview bitmap that are later handed to a stored app.
        ''' </summary>
        Private Class AppInfo

            Implements IDisposable
            ''' <summary>
            ''' Gets or sets full application path
            ''' </summary>
            Public Property AppPath As String = ""
            ''' <summary>
            ''' Gets or sets executable file name
            ''' </summary>
            Public Property AppExec As String = ""
            ''' <summary>
            ''' Gets or sets work path
            ''' </summary>
            Public Property AppWorkPath As String = ""
            ''' <summary>
            ''' Gets or sets application name
            ''' </summary>
            Public Property AppName As String = ""
            ''' <summary>
            ''' EvaluateApp fills this from the file's ProductName, or from Comments when
            ''' ProductName is empty; when both are empty it stays "".
            ''' </summary>
            Public Property AppDescription As String = ""
            ''' <summary>
            ''' EvaluateApp replaces this default with a clone of the file's own associated icon
            ''' when one can be extracted.
            ''' </summary>
            Public Property AppIcon As Drawing.Icon = AppResources.AppIcon
            ''' <summary>
            ''' Blank 72x72 default, the same size that CreateIconToBitmap produces, so a preview
            ''' slot always exists even when no icon was drawn.
            ''' </summary>
            Public Property AppImage As Drawing.Bitmap = New Drawing.Bitmap(72, 72)
            ''' <summary>
            ''' Gets or sets application within list detection
            ''' </summary>
            ''' <remarks>Do not save it, just use to check</remarks>
            Public Property AppState As Int32 = 0
            ''' <summary>
            ''' EvaluateApp sets this when the lowercased path appears among the paths read from the
            ''' allow list; StartDetect copies it into the stored app's RemoteApp flag.
            ''' </summary>
            Public Property IsRemoteApp As Boolean = False
            ''' <summary>
            ''' Membersihkan semua sisa-sisa proses dari Classes
            ''' </summary>
            Protected Overridable Sub Dispose(ByVal disposing As Boolean)
                ' Resources are released only on the first call; later calls find disposedValue
                ' set and do nothing.
                If Not disposedValue Then
                    ' Managed icon and bitmap objects are touched only on the explicit Dispose
                    ' path, not from a finalizer.
                    If disposing Then
                        ' Setting the properties to Nothing after disposal prevents a later call
                        ' from disposing the same objects twice.
                        If AppIcon IsNot Nothing Then
                            AppIcon.Dispose()
                            AppIcon = Nothing
                        End If
                        If AppImage IsNot Nothing Then
                            AppImage.Dispose()
                            AppImage = Nothing
                        End If
                    End If
                End If
                ' Set outside the inner checks so that the flag is recorded even when disposing is
                ' False.
                Me.disposedValue = True
            End Sub

#Region " IDisposable Support "
            ' Do not change or add Overrides proc.
            ' This code added by Visual Basic to correctly implement the disposable pattern.
            Private disposedValue As Boolean ' To detect redundant calls

            ' This code added by Visual Basic to correctly implement the disposable pattern.
            Public Sub Dispose() Implements IDisposable.Dispose
                ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
                Dispose(True)
                ' There is no finalizer work left for this object once Dispose(True) has run.
                GC.SuppressFinalize(Me)
            End Sub
#End Region

        End Class

#End Region

#Region "Private Variables"

        ''' <summary>
        ''' Lowercased executable file names, such as "setup.exe", that IsUninformationExec treats
        ''' as not worth storing.
        ''' </summary>
        Private applistcollection As List(Of String) = Nothing
        ''' <summary>
        ''' When True, StartDetect also scans the folders named by ProgramFilesDir and, in a 64-bit
        ''' process, ProgramFilesDir (x86).
        ''' </summary>
        Private searchProgram As Boolean = False
        ''' <summary>
        ''' Lowercased extra folders that StartDetect always scans recursively for .exe files, in
        ''' addition to any Program Files scan.
        ''' </summary>
        Private folderlist As List(Of String) = Nothing

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="ApplistBlock">Daftar list </param>
        Sub New(ByVal ApplistBlock As String, ByVal FolderlistBlock As String, ByVal SearchProgramFolder As Boolean)

            ' A failure here is caught and written out, and it leaves whatever entries were added
            ' before the failure.
            Try
                ' Stored before the lists are built, so the switch is kept even if parsing the
                ' blocks fails.
                Me.searchProgram = SearchProgramFolder

                ' A new instance always starts with Nothing here, so this branch always runs and
                ' creates the list.
                If Me.applistcollection Is Nothing Then
                    Me.applistcollection = New List(Of String)
                    'create applist collection
                    If Not String.IsNullOrEmpty(ApplistBlock) Then

                        ' Splitting on LF alone leaves a CR at the end of CRLF lines, but Trim
                        ' removes it. For example, "Setup.EXE\r\n \r\nfoo.exe" yields "setup.exe"
                        ' and "foo.exe", and the blank middle line is skipped.
                        Dim applist() As String = ApplistBlock.Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        For i = 0 To applist.Length - 1

                            Dim val As String = applist(i)
                            If String.IsNullOrEmpty(val.Trim) Then
                                Continue For
                            End If

                            ' Lowercasing before the Contains test makes "Setup.exe" and
                            ' "SETUP.EXE" count as one entry.
                            If Not Me.applistcollection.Contains(val.Trim.ToLower) Then
                                Me.applistcollection.Add(val.Trim.ToLower)
                            End If

                        Next

                    End If
                End If

                If Me.folderlist Is Nothing Then
                    Me.folderlist = New List(Of String)
                    If Not String.IsNullOrEmpty(FolderlistBlock) Then

                        ' Parsed the same way as the skip list: split on LF, trimmed, blank lines
                        ' dropped, lowercased, de-duplicated.
                        Dim folderData() As String = FolderlistBlock.Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        For ix = 0 To folderData.Length - 1

                            Dim val As String = folderData(ix)
                            If String.IsNullOrEmpty(val.Trim) Then
                                Continue For
                            End If

                            If Not Me.folderlist.Contains(val.Trim.ToLower) Then
                                Me.folderlist.Add(val.Trim.ToLower)
                            End If
                        Next

                    End If
                End If

            Catch ex As Exception

                ' No exception leaves the constructor, so a caller cannot tell from construction
                ' alone whether both lists were filled.
                SF.WriteLog("appdetect.errorlog", ex)

            End Try

        End Sub

#End Region

        ''' <summary>
        ''' Reads the allow list into a map from lowercased Path value to registry key name. If the
        ''' stored app has the RemoteApp flag but its path is missing from the map, an entry is
        ''' added. If the flag is clear but the path is present, the entry is removed under its
        ''' recorded key name.
        ''' </summary>
        Public Function SetRemoteApp(ByVal AppDataID As Integer) As Boolean

            Try
                'get a lists of remote app 
                Dim remoteappcollection As New Dictionary(Of String, String)

                'Open key
                Dim rsk As RegistryKey = RegistryHelper.OpenSubKey(Registry.LocalMachine, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Terminal Server\TSAppAllowList\Applications", False, IIf(RegistryHelper.g_WindowsIsX64, RegistryHelper.RegWow64Options.KEY_WOW64_64KEY, RegistryHelper.RegWow64Options.None))
                ' When the Applications key is missing, the map stays empty, so a flagged app is
                ' always added and nothing is removed.
                If rsk IsNot Nothing Then

                    'list subkey
                    Dim rk_list() As String = rsk.GetSubKeyNames()
                    ' The parent key is closed before the loop, and each child is reopened by its
                    ' full path with the same registry view.
                    rsk.Close()

                    For Each rk In rk_list
                        'search rk
                        rsk = RegistryHelper.OpenSubKey(Registry.LocalMachine, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Terminal Server\TSAppAllowList\Applications\" & rk, False, IIf(RegistryHelper.g_WindowsIsX64, RegistryHelper.RegWow64Options.KEY_WOW64_64KEY, RegistryHelper.RegWow64Options.None))
                        If rsk IsNot Nothing Then
                            'get registry
                            Dim strpath As String = rsk.GetValue("Path", "").ToString.ToLower
                            If Not String.IsNullOrEmpty(strpath) Then
                                If Not remoteappcollection.ContainsKey(strpath) Then
                                    remoteappcollection.Add(strpath, rk)
                                End If
                            End If
                            'close
                            rsk.Close()
                        End If

                    Next

                End If


                'create terminal apps class
                Dim tal As TerminalAppsBase = TerminalAppsBase.Create(AppDataID)

                ' If no stored app exists for AppDataID, the registry is left untouched.
                If tal IsNot Nothing Then

                    ' The double negative reads as "the RemoteApp bit is set".
                    If Not ((tal.AppFlag And TerminalAppsBase.AppFlags.RemoteApp) <> TerminalAppsBase.AppFlags.RemoteApp) Then

                        ' Adding only when the path is absent avoids rewriting an entry that was
                        ' created by other means under a different key name.
                        If Not remoteappcollection.ContainsKey(tal.AppExecutePath.ToLower) Then
                            'add registry
                            SetApplicationRemoteTrust(tal.AppExecutePath)
                        End If

                    Else
                        ' The removal happens only when the registry actually lists this path.
                        If remoteappcollection.ContainsKey(tal.AppExecutePath.ToLower) Then
                            ' The recorded key name is passed on because the entry may not be
                            ' named after the file, which is the default
                            ' ClearApplicationRemoteTrust would fall back to.
                            If Not String.IsNullOrEmpty(remoteappcollection.Item(tal.AppExecutePath.ToLower)) Then
                                'registry key name is not empty, remove from registry
                                ClearApplicationRemoteTrust(tal.AppExecutePath, remoteappcollection.Item(tal.AppExecutePath.ToLower))
                            End If
                        End If
                    End If

                End If

                ' The result is False on every path, including success, so callers cannot use it
                ' to learn whether the registry changed.
                Return False

            Catch ex As Exception

                SF.WriteLog("appdetect.evalremoteapp", ex)
                Return False

            End Try

        End Function

        ''' <summary>
        ''' Mendaftarkan aplikasi agar menjadi remoteapp
        ''' </summary>
        ''' <param name="AppPath">folder full path </param>
        Public Function SetApplicationRemoteTrust(ByVal AppPath As String) As Integer

            ' Nothing assigns hasil after this line, so the function returns 0 in every case.
            Dim hasil As Integer = 0

            Try

                SF.WriteLog("addron.log", "Adding trust : " & AppPath)

                ' A path that does not exist only produces a log line; no key is created.
                If File.Exists(AppPath) Then

                    Dim envversion As Version = Environment.OSVersion.Version
                    ' Keys are written only when the OS reports version 6.1 or later; earlier
                    ' versions only produce a log line.
                    If envversion >= New Version(6, 1) Then

                        ' The key is named after the file without its extension: for
                        ' C:\Tools\Calc.exe the key is "Calc". A second Calc.exe in another folder
                        ' would map to the same key and be treated as already registered.
                        Dim appNameID As String = Path.GetFileNameWithoutExtension(AppPath)

                        Dim rh As RegistryKey = RegistryHelper.OpenSubKey(Registry.LocalMachine, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Terminal Server\TSAppAllowList\Applications\" & (appNameID), True, IIf(RegistryHelper.g_WindowsIsX64, RegistryHelper.RegWow64Options.KEY_WOW64_64KEY, RegistryHelper.RegWow64Options.None))

                        ' An existing key is left exactly as it is; its values are not checked
                        ' against AppPath.
                        If rh IsNot Nothing Then
                            'already registered
                            SF.WriteLog("addron.log", "Key already exists : " & AppPath)
                            'close reg
                            rh.Close()
                        Else

                            SF.WriteLog("addron.log", "OPENKEY : (HKEY_LOCAL_MACHINE) SOFTWARE\Microsoft\Windows NT\CurrentVersion\Terminal Server\TSAppAllowList\Applications\" & AppPath)


                            ' The parent is opened writable so that CreateSubKey can create both
                            ' Applications and the app key if they are missing. If the open
                            ' returns Nothing, the call on rh throws and control ends in the
                            ' Catch.
                            rh = RegistryHelper.OpenSubKey(Registry.LocalMachine, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Terminal Server\TSAppAllowList", True, IIf(RegistryHelper.g_WindowsIsX64, RegistryHelper.RegWow64Options.KEY_WOW64_64KEY, RegistryHelper.RegWow64Options.None))

                            ' The parent is closed right away; the child handle rhc stays usable
                            ' on its own.
                            Dim rhc As RegistryKey = rh.CreateSubKey("Applications\" & (appNameID))
                            rh.Close()

                            If rhc IsNot Nothing Then

                                SF.WriteLog("addron.log", "EDITKEY : " & AppPath)

                                'edit registry

                                rhc.SetValue("CommandLineSetting", 1)
                                ' The values are written as given, with the path stored both as
                                ' VirtualClientExecutable and as Path. Path is the value that
                                ' SetRemoteApp and StartDetect read back to match apps.
                                rhc.SetValue("RequireEnrollment", 0)
                                rhc.SetValue("VirtualClientExecutable", AppPath)
                                rhc.SetValue("VirtualClientExecutableShortFile", Path.GetFileName(AppPath))
                                rhc.SetValue("Path", AppPath)
                                rhc.SetValue("VirtualClientArguments", "")
                                ' The 8.3 short form of the path comes from
                                ' NativeMethods.GetShortPath.
                                rhc.SetValue("ShortPath", NativeMethods.GetShortPath(AppPath))
                                rhc.SetValue("Scope", 0)
                                rhc.SetValue("VirtualClientWorkingFolder", "")
                                rhc.Close()
                            End If

                        End If

                    Else

                        SF.WriteLog("addron.log", "OS not supported : " & Environment.OSVersion.Version.ToString)

                    End If


                Else

                    SF.WriteLog("addron.log", "FILE : " & AppPath)
                End If

            Catch ex As Exception

                SF.WriteLog("addron.log", "ERROR : " & ex.ToString)

            End Try

            ' Written on every exit, after success, skip or error alike.
            SF.WriteLog("addron.log", "OUT : " & AppPath)

            Return hasil

        End Function

        ''' <summary>
        ''' Mengahapus aplikasi agar menjadi non remoteapp
        ''' </summary>
        ''' <param name="AppPath">folder full path</param>
        ''' <param name="KeyName">name of the allow-list entry; without it, the file name of AppPath</param>
        Public Function ClearApplicationRemoteTrust(ByVal AppPath As String, Optional ByVal KeyName As String = Nothing) As Integer

            ' Never changed below, so this function always returns 0.
            Dim hasil As Integer = 0

            Try

                SF.WriteLog("addron.log", "Adding trust : " & AppPath)

                ' The same 6.1 version gate as SetApplicationRemoteTrust; older systems are left
                ' untouched.
                Dim envversion As Version = Environment.OSVersion.Version
                'remove register remoteapp list

                If envversion >= New Version(6, 1) Then

                    ' Only a KeyName of Nothing falls back to the file name; for example,
                    ' C:\Tools\Calc.exe gives "Calc".
                    Dim appNameID As String = If(KeyName, Path.GetFileNameWithoutExtension(AppPath))
                    ' The key is opened writable with the same 64-bit view used when the entry was
                    ' created, so the deletion targets that same view.
                    Dim rh As RegistryKey = RegistryHelper.OpenSubKey(Registry.LocalMachine, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Terminal Server\TSAppAllowList\Applications", True, IIf(RegistryHelper.g_WindowsIsX64, RegistryHelper.RegWow64Options.KEY_WOW64_64KEY, RegistryHelper.RegWow64Options.None))

                    If rh IsNot Nothing Then
                        SF.WriteLog("addron.log", "Deleting key : " & AppPath)
                        ' DeleteSubKeyTree throws when the named subkey does not exist; that
                        ' exception is caught below and written out, so a missing entry does not
                        ' reach the caller.
                        rh.DeleteSubKeyTree(appNameID)
                        rh.Close()
                    Else
                        SF.WriteLog("addron.log", "Key not found " & AppPath)
                    End If

                Else
                    SF.WriteLog("addron.log", "OS not supported " & AppPath)
                End If

            Catch ex As Exception

                SF.WriteLog("addron.log", "ERROR : " & ex.ToString)

            End Try

            SF.WriteLog("addron.log", "OUT : " & AppPath)

            Return hasil

        End Function

        ''' <summary>
        ''' Returns True when the scan finishes, even if nothing was found or ServerID was not
        ''' positive, and False only when an exception reaches the outer Catch.
        ''' </summary>
        Public Function StartDetect(ByVal ServerID As Integer) As Boolean

            Try

                SF.WriteLog("appdetect.startdetect", "Start")

                ' Lowercased Path values from the allow list; EvaluateApp compares each
                ' candidate's lowercased path against this list.
                Dim remoteAppList As New List(Of String)
                ' As in SetRemoteApp, these reads use the 64-bit view on 64-bit Windows.
                Dim rsk As RegistryKey = RegistryHelper.OpenSubKey(Registry.LocalMachine, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Terminal Server\TSAppAllowList\Applications", False, IIf(RegistryHelper.g_WindowsIsX64, RegistryHelper.RegWow64Options.KEY_WOW64_64KEY, RegistryHelper.RegWow64Options.None))
                If rsk IsNot Nothing Then

                    'list subkey
                    Dim rk_list() As String = rsk.GetSubKeyNames()
                    rsk.Close()

                    For Each rk In rk_list
                        'search rk
                        rsk = RegistryHelper.OpenSubKey(Registry.LocalMachine, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Terminal Server\TSAppAllowList\Applications\" & rk, False, IIf(RegistryHelper.g_WindowsIsX64, RegistryHelper.RegWow64Options.KEY_WOW64_64KEY, RegistryHelper.RegWow64Options.None))
                        If rsk IsNot Nothing Then
                            'get registry
                            Dim strpath As String = rsk.GetValue("Path", "").ToString.ToLower
                            If Not String.IsNullOrEmpty(strpath) Then
                                If Not remoteAppList.Contains(strpath) Then
                                    SF.WriteLog("appdetect.startdetect", "Fetch REMOTEAPP from registry : " & strpath)
                                    remoteAppList.Add(strpath)
                                End If
                            End If

                            'close
                            rsk.Close()

                        End If

                    Next

                End If

                ' App Paths is opened directly rather than through RegistryHelper, so it is read
                ' with the process's default registry view.
                rsk = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths", False)

                ' A ServerID of zero or below skips all detection and falls through to the failure
                ' log line.
                If rsk IsNot Nothing AndAlso ServerID > 0 Then

                    Dim appsPath() As String = rsk.GetSubKeyNames
                    rsk.Close()

                    ' Keys ignore case, so the same executable found through App Paths and again
                    ' in a folder scan is kept once. The App Paths copy wins because it is added
                    ' first.
                    Dim applist As New Dictionary(Of String, AppInfo)(StringComparer.OrdinalIgnoreCase)

                    For Each appkey In appsPath

                        Dim app As New AppInfo
                        SF.WriteLog("appdetect.startdetect", "Fetch : " & appkey)

                        rsk = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & appkey, False)
                        If rsk IsNot Nothing Then
                            ' The default value of each App Paths key is taken as the full path of
                            ' the executable; EvaluateApp then rejects it unless File.Exists
                            ' accepts it.
                            app.AppPath = rsk.GetValue("", "")
                            If EvaluateApp(remoteAppList, app) Then

                                ' Candidates are dropped when their file name is on the skip list
                                ' or is a known uninstaller name, or when no name was found.
                                If Not IsUninformationExec(app.AppExec) AndAlso Not String.IsNullOrEmpty(app.AppName) AndAlso Not applist.ContainsKey(app.AppPath) Then
                                    SF.WriteLog("appdetect.startdetect", "Adding from Registry list : " & app.AppPath)
                                    applist.Add(app.AppPath, app)
                                End If

                            End If
                            ' Closed only when the open succeeded; a key that could not be opened
                            ' is simply skipped.
                            rsk.Close()
                        End If

                    Next

                    ' Full paths of every .exe found in the scanned folders, filled by
                    ' CreateFileList without duplicates.
                    Dim foldersDetect As New List(Of String)

                    If searchProgram Then

                        SF.WriteLog("appdetect.startdetect", "Search folders from registry")

                        'search from registry for known installation registry
                        'list for uninstall in hklm

                        rsk = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion", False)
                        If rsk IsNot Nothing Then

                            ' ProgramFilesDir is read from the same view as the key; an empty
                            ' value skips that scan.
                            Dim tmp_val As String = rsk.GetValue("ProgramFilesDir", "")
                            If Not String.IsNullOrEmpty(tmp_val) Then
                                SF.WriteLog("appdetect.startdetect", "Searching from program files directory " & tmp_val)
                                CreateFileList(tmp_val, foldersDetect)
                            End If

                        End If

                        ' The x86 folder is read only in a 64-bit process. rsk from the CurrentVersion
                        ' key is still open here and is closed below.
                        If IntPtr.Size = 8 Then

                            SF.WriteLog("appdetect.startdetect", "Fetch from 64bit")

                            ' The check is repeated because the CurrentVersion key may have failed
                            ' to open.
                            If rsk IsNot Nothing Then

                                Dim tmp_val As String = rsk.GetValue("ProgramFilesDir (x86)", "")
                                If Not String.IsNullOrEmpty(tmp_val) Then
                                    SF.WriteLog("appdetect.startdetect", "Searching from program files (x86) directory " & tmp_val)
                                    CreateFileList(tmp_val, foldersDetect)
                                End If

                            End If

                        End If

                        If rsk IsNot Nothing Then
                            rsk.Close()
                        End If

                    End If

                    ' The configured folders are scanned whether or not searchProgram is set.
                    If Me.folderlist.Count > 0 Then

                        For Each l In Me.folderlist

                            ' Defensive check; the constructor never adds empty entries.
                            If String.IsNullOrEmpty(l) Then
                                Continue For
                            End If

                            SF.WriteLog("appdetect.startdetect", "Searching in added folder " & l)

                            CreateFileList(l, foldersDetect)
                        Next

                    End If

                    If foldersDetect.Count > 0 Then

                        For Each filePath In foldersDetect

                            Dim app As New AppInfo
                            app.AppPath = filePath

                            ' Folder candidates need no separate name check, because EvaluateApp
                            ' already returns False when there is no file description.
                            If EvaluateApp(remoteAppList, app) Then

                                If IsUninformationExec(app.AppExec) Then
                                    Continue For
                                End If

                                ' Paths already taken from App Paths or seen earlier in the
                                ' folders are skipped.
                                If applist.ContainsKey(app.AppPath) Then Continue For

                                SF.WriteLog("appdetect.startdetect", "Adding from Registry list : " & app.AppPath)
                                applist.Add(app.AppPath, app)

                            End If

                        Next

                    End If

                    'create change

                    If applist.Count > 0 Then

                        'check if app is exists
                        Dim ta As TerminalAppsCollection = TerminalAppsBase.GetListByServerOnly(ServerID)
                        ' Only stored apps whose path was detected again are changed; stored apps
                        ' that were not found are left as they are, and none are removed.
                        For Each item As TerminalAppsBase In ta

                            ' The lookup ignores letter case. AppState 1 marks the entry as already
                            ' stored.
                            If applist.ContainsKey(item.AppExecutePath) Then
                                Dim tg_val As AppInfo = applist.Item(item.AppExecutePath)
                                ' Marking the entry as stored makes the creation loop below skip
                                ' it.
                                tg_val.AppState = 1
                                If tg_val.IsRemoteApp Then
                                    ' Save is called only when the RemoteApp bit actually changes,
                                    ' so unchanged records are not rewritten.
                                    If ((item.AppFlag And TerminalAppsBase.AppFlags.RemoteApp) <> TerminalAppsBase.AppFlags.RemoteApp) Then
                                        item.AppFlag = item.AppFlag Or TerminalAppsBase.AppFlags.RemoteApp
                                        item.Save()
                                    End If
                                Else
                                    If ((item.AppFlag And TerminalAppsBase.AppFlags.RemoteApp) = TerminalAppsBase.AppFlags.RemoteApp) Then
                                        ' Xor flips the bit, which the check above has just
                                        ' confirmed is set, so it clears RemoteApp without
                                        ' touching other flags.
                                        item.AppFlag = item.AppFlag Xor TerminalAppsBase.AppFlags.RemoteApp
                                        item.Save()
                                    End If
                                End If
                            End If

                        Next

                        ' Every entry, new or already stored, is disposed once it has been
                        ' handled.
                        For Each tgval As AppInfo In applist.Values
                            If tgval.AppState = 0 Then

                                Dim TerminalAppsBaseVariable As New TerminalAppsBase
                                TerminalAppsBaseVariable.AppExecutePath = tgval.AppPath
                                TerminalAppsBaseVariable.AppWorkingDir = tgval.AppWorkPath
                                ' New records start with no flags; only RemoteApp can be added,
                                ' and only when the path is on the allow list.
                                TerminalAppsBaseVariable.AppFlag = 0
                                TerminalAppsBaseVariable.AppCmdArgs = ""
                                TerminalAppsBaseVariable.AppHelpFile = ""
                                TerminalAppsBaseVariable.AppIconName = ""
                                TerminalAppsBaseVariable.AppName = tgval.AppName
                                TerminalAppsBaseVariable.AppNameDescription = tgval.AppDescription
                                TerminalAppsBaseVariable.ServerID = ServerID

                                If tgval.IsRemoteApp Then
                                    TerminalAppsBaseVariable.AppFlag = TerminalAppsBaseVariable.AppFlag Or TerminalAppsBase.AppFlags.RemoteApp
                                End If
                                ' The record is saved before AppIconStore and AppImageStore are
                                ' assigned, so whatever those setters do acts on a record that
                                ' already exists.
                                TerminalAppsBaseVariable.Save()
                                'update icon
                                TerminalAppsBaseVariable.AppIconStore = tgval.AppIcon
                                'update image
                                TerminalAppsBaseVariable.AppImageStore = tgval.AppImage

                            End If
                            tgval.Dispose()
                        Next

                        ' The dictionary only held entries that were disposed in the loop above.
                        applist.Clear()

                    End If

                Else

                    ' Reached when App Paths cannot be opened or when ServerID is not positive.
                    SF.WriteLog("appdetect.startdetect", "Fetch registry failed")

                End If

            Catch ex As Exception
                SF.WriteLog("appdetect.error", ex)
                Return False
            End Try

            SF.WriteLog("appdetect.startdetect", "Done")

            Return True
        End Function

#Region "Private"

        ''' <summary>
        ''' Walks the folder tree depth-first and adds the full path of every .exe file that is not
        ''' already in the shared list. Each recursive call has its own Try, so a folder that cannot
        ''' be read is skipped on its own and its siblings are still scanned.
        ''' </summary>
        Private Sub CreateFileList(ByVal folder As String, ByRef FileListResult As List(Of String))
            Try

                ' An empty or missing folder adds nothing and is not treated as an error.
                If String.IsNullOrEmpty(folder) Then Exit Sub
                If Not Directory.Exists(folder) Then Exit Sub

                Dim dir As New DirectoryInfo(folder)

                For Each textFile In dir.GetFiles("*.exe")
                    ' The List.Contains test is linear, so de-duplication cost grows with the
                    ' number of files already collected.
                    If FileListResult.Contains(textFile.FullName) Then Continue For
                    FileListResult.Add(textFile.FullName)
                Next

                'CreateFileList for sub directories
                For Each subDir In dir.GetDirectories

                    'rekursif
                    CreateFileList(subDir.FullName, FileListResult)

                Next

                ' The pause runs once per folder visited, so scanning 1,000 folders adds at least
                ' 10 seconds.
                Thread.Sleep(10)

            Catch ex As Exception
                SF.WriteLog("appdetect.createfilelist", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Mengambil informasi </summary>
        ''' <param name="AppData">Data</param>
        Private Function EvaluateApp(ByRef remoteapplist As List(Of String), ByRef AppData As AppInfo) As Boolean

            ' An empty path, for example from an App Paths key with no default value, is rejected
            ' before any file access.
            If String.IsNullOrEmpty(AppData.AppPath) Then
                Return False
            End If

            If File.Exists(AppData.AppPath) Then

                ' Set before the description check, so AppExec is filled even for files that are
                ' later rejected.
                AppData.AppExec = Path.GetFileName(AppData.AppPath)
                AppData.AppWorkPath = Path.GetDirectoryName(AppData.AppPath)
                Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(AppData.AppPath)
                If fvi IsNot Nothing Then

                    ' IsRemoteApp is decided before the description test, but a rejected file is
                    ' never stored, so the flag has no effect in that case.
                    If remoteapplist.Contains(AppData.AppPath.ToLower) Then
                        AppData.IsRemoteApp = True
                    End If

                    ' Files without a FileDescription are rejected, because that text becomes the
                    ' stored app name.
                    If String.IsNullOrEmpty(fvi.FileDescription) Then
                        Return False
                    End If

                    AppData.AppName = fvi.FileDescription

                    ' Fallback order: with ProductName "Foo Suite" and Comments "x", the result is
                    ' "Foo Suite"; with both empty, AppDescription stays "".
                    If Not String.IsNullOrEmpty(fvi.ProductName) Then
                        AppData.AppDescription = fvi.ProductName
                    ElseIf Not String.IsNullOrEmpty(fvi.Comments) Then
                        AppData.AppDescription = fvi.Comments
                    End If

                    'initialize icon
                    Dim tmp_icon As Drawing.Icon = Drawing.Icon.ExtractAssociatedIcon(AppData.AppPath)
                    If tmp_icon IsNot Nothing Then
                        ' AppIcon gets a clone, so disposing tmp_icon two lines below does not
                        ' affect the icon kept on the AppInfo.
                        AppData.AppIcon = tmp_icon.Clone
                        AppData.AppImage = CreateIconToBitmap(tmp_icon)
                        tmp_icon.Dispose()
                        tmp_icon = Nothing
                    End If

                    Return True

                End If

            End If

            Return False

        End Function

        ''' <summary>
        ''' Returns True for the uninstaller names "uninstal.exe" and "uninst.exe" in any letter
        ''' case, and for any name on the constructor's skip list.
        ''' </summary>
        Private Function IsUninformationExec(ByVal Val As String) As Boolean

            If Val.Equals("uninstal.exe", StringComparison.InvariantCultureIgnoreCase) Then
                Return True
            ElseIf Val.Equals("uninst.exe", StringComparison.InvariantCultureIgnoreCase) Then
                Return True
            ElseIf applistcollection.Contains(Val.ToLower) Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Draws the icon at 60x60 onto a temporary bitmap, then places that on a 72x72 canvas
        ''' twice: a disabled copy at (8,8) and the normal copy at (6,6) on top. The result is a
        ''' 2-pixel offset shadow inside a 6-pixel margin on each side.
        ''' </summary>
        Private Function CreateIconToBitmap(ByVal TargetIcon As Drawing.Icon) As Drawing.Bitmap
            Dim Bmp As Drawing.Bitmap
            Dim SpecialBmp As Drawing.Bitmap

            Try

                Bmp = New Drawing.Bitmap(72, 72)
                SpecialBmp = New Drawing.Bitmap(60, 60)


                Using Graph As Drawing.Graphics = Drawing.Graphics.FromImage(SpecialBmp)
                    Try
                        ' If the icon cannot be drawn, the application's own icon is drawn in the
                        ' same 60x60 area instead.
                        Graph.DrawIcon(
                                    TargetIcon,
                                    New Drawing.Rectangle(
                                        0, 0, 60, 60
                                    )
                                )
                    Catch
                        Graph.DrawIcon(
                                    AppResources.AppIcon,
                                    New Drawing.Rectangle(
                                        0, 0, 60, 60
                                    )
                                )
                    End Try
                End Using

                Using Graph As Drawing.Graphics = Drawing.Graphics.FromImage(Bmp)

                    ' The shadow is drawn first, so the normal copy drawn next covers it except
                    ' along the right and bottom edges.
                    ControlPaint.DrawImageDisabled(Graph, SpecialBmp, 8, 8, Drawing.Color.Transparent)
                    ' Unscaled drawing at (6,6) fills pixels 6 through 65, which leaves a 6-pixel
                    ' margin inside the 72-pixel canvas.
                    Graph.DrawImageUnscaled(SpecialBmp, 6, 6)

                End Using

                Return Bmp

            Catch ex As Exception
                SF.WriteLog("appdetect.createiconertobitmap", ex)
                ' On failure a blank 72x72 bitmap is returned, so callers always receive an image
                ' of the expected size.
                Return New Drawing.Bitmap(72, 72)
            Finally
                ' The temporary 60x60 bitmap is released on success and on failure alike; only the
                ' returned bitmap outlives this call.
                If SpecialBmp IsNot Nothing Then
                    SpecialBmp.Dispose()
                    SpecialBmp = Nothing
                End If
            End Try
        End Function

#End Region

    End Class

End Namespace
