' Loads plugin assemblies from a directory and keeps those exposing IPlugInInformation in a shared
' dictionary keyed by plugin ID. Each plugin may upgrade its database objects through this class's
' IDataBaseAccess members, which forward to one DataHandler. The plugin path and the dictionary
' are Shared, so loading happens only while the dictionary is Nothing, and later instances reuse
' the first result. The data access members catch every exception, trace it and return -1, Nothing
' or False instead.
Imports TORBELIO.IAM.ServicePlugin.Interfaces
Imports TORBELIO.Terminal.TerminalData
Class PluginHandler
    Implements IDataBaseAccess, IDisposable
    ''' <summary>
    ''' Set to an empty dictionary at the start of initplug and never reset, so it stays non-Nothing
    ''' even when no plugin loads.
    ''' </summary>
    Private Shared _PlugIns As Dictionary(Of Guid, TORBELIO.IAM.ServicePlugin.Interfaces.IPlugInInformation)

    ''' <summary>
    ''' Overwrites the shared path for all instances, and loads plugins only when the directory
    ''' exists.
    ''' </summary>
    Public Sub New(NewPath As String)
        _PlugInPath = NewPath
        If Not String.IsNullOrEmpty(_PlugInPath) Then
            If IO.Directory.Exists(_PlugInPath) Then
                initplug()
                Exit Sub
            End If
        End If
        ' Reached for an empty path or a directory that does not exist.
        DoTrace("Kein Plugin Pfad angegeben")
    End Sub
    Public ReadOnly Property PlugIns As Dictionary(Of Guid, TORBELIO.IAM.ServicePlugin.Interfaces.IPlugInInformation)
        Get
            ' initplug assigns the dictionary on its first statement, so this loop runs at most
            ' once.
            While _PlugIns Is Nothing
                initplug()
            End While
            Return _PlugIns
        End Get
    End Property


    Private Sub initplug()
        While _PlugIns Is Nothing
            _PlugIns = New Dictionary(Of System.Guid, TORBELIO.IAM.ServicePlugin.Interfaces.IPlugInInformation)
            ' Only the top level of the directory is searched, not subfolders.
            Dim dllFiles As String() = IO.Directory.GetFiles(_PlugInPath, "*.dll")
            For Each dll_name In dllFiles
                Try
                    ' Matches "Core" anywhere in the file name, case-sensitive; Exit Try skips to
                    ' the next file.
                    While IO.Path.GetFileName(dll_name).Contains("Core") 'Das AccessCore Plugin enthaellt z.B. nur Linux / Windows Konfiguration'
                        Exit Try
                    End While
                    ' Loading from the file's bytes rather than its path keeps the load from
                    ' holding the file open.
                    Dim loadedAssembly As System.Reflection.Assembly = System.Reflection.Assembly.Load(System.IO.File.ReadAllBytes(dll_name))
                    ' A failure here, or in any later step, goes to the Catch below and skips the
                    ' rest of this file.
                    For Each tt In loadedAssembly.GetTypes
                        Dim p As TORBELIO.IAM.ServicePlugin.Interfaces.IPlugInInformation = Nothing
                        If tt.GetInterface(GetType(TORBELIO.IAM.ServicePlugin.Interfaces.IPlugInInformation).FullName) Is Nothing Then
                            Continue For
                        End If
                        p = loadedAssembly.CreateInstance(tt.FullName)
                        If p Is Nothing Then
                            Continue For
                        End If
                        ' A negative value is treated as the plugin having no row in
                        ' tblComponentUpdater yet.
                        Dim DBVersion As Integer = SQLUpdater.GetCompVersion(p.PlugInID.ToString())
                        If DBVersion < 0 Then
                            _DataHandler.CommandType = CommandType.Text
                            _DataHandler.CommandText = String.Format("insert into dbo.tblComponentUpdater (ComponentUpdaterID,ComponentUpdaterVersion,ComponentUpdaterModifyDate) Values ('{0}',0,getdate())", p.PlugInID.ToString())

                            If _DataHandler.ExecuteNonQuery() > 0 Then
                                ' Assigning Nothing to an Integer gives 0, matching the inserted
                                ' row. For example, -1 becomes 0 after a successful insert. If no
                                ' row is inserted, the value stays negative and the plugin is not
                                ' registered.
                                DBVersion = Nothing
                            End If
                        End If

                        If DBVersion >= 0 Then
                            ' The plugin gets this instance as its database access and returns its
                            ' new version. Only an increase is stored: from 0, a result of 3 is
                            ' written and a result of 0 is not.
                            Dim NewDBVersion As Integer = p.CheckDataBase(Me, DBVersion)
                            If NewDBVersion > DBVersion Then
                                SQLUpdater.UpdateCompVersion(p.PlugInID.ToString(), NewDBVersion)
                            End If
                            ' A duplicate plugin ID makes Add throw, which is traced. Exit Try
                            ' registers at most one type per DLL.
                            _PlugIns.Add(p.PlugInID, p)
                            Exit Try
                        End If

                    Next

                Catch ex As Exception
                    ' The failing file is logged and the loop continues with the next file.
                    DoTrace("Datei: " & dll_name & " konnte nicht geladen werden. Error" & ex.ToString())
                End Try
            Next

        End While

    End Sub

    Private Shared _PlugInPath As String = ""
    ''' <summary>
    ''' Ignores empty text and prefixes every trace line with the class name.
    ''' </summary>
    Private Sub DoTrace(Text As String)
        If Not String.IsNullOrEmpty(Text) Then
            Trace.WriteLine("PluginHandler: " & Text)
        End If
    End Sub

    ''' <summary>
    ''' Plugins set CommandText, CommandType and parameters on the shared handler before calling one
    ''' of the Execute members.
    ''' </summary>
    Property CommandText As String Implements TORBELIO.IAM.ServicePlugin.Interfaces.IDataBaseAccess.CommandText
        Get
            Return _DataHandler.CommandText
        End Get
        Set(value As String)
            _DataHandler.CommandText = value
        End Set
    End Property

    Property CommandType As System.Data.CommandType Implements TORBELIO.IAM.ServicePlugin.Interfaces.IDataBaseAccess.CommandType
        Get
            Return _DataHandler.CommandType
        End Get
        Set(value As System.Data.CommandType)
            _DataHandler.CommandType = value
        End Set
    End Property

    ''' <summary>
    ''' -1 on failure separates an error from a command that affected zero rows.
    ''' </summary>
    Public Function ExecuteNonQuery() As Integer Implements TORBELIO.IAM.ServicePlugin.Interfaces.IDataBaseAccess.ExecuteNonQuery
        Try
            Return (_DataHandler.ExecuteNonQuery)
        Catch ex As Exception
            DoTrace("PluginHandler ExecuteNonQuery. Error:" & ex.ToString())
        End Try
        Return -1
    End Function

    Public Function ExecuteReader() As DataTable Implements TORBELIO.IAM.ServicePlugin.Interfaces.IDataBaseAccess.ExecuteReader
        Try
            Return _DataHandler.ExecuteReader
        Catch ex As Exception
            DoTrace("PluginHandler ExecuteReader. Error:" & ex.ToString())
        End Try
        Return Nothing
    End Function

    Public Function ExecuteScalar() As Object Implements TORBELIO.IAM.ServicePlugin.Interfaces.IDataBaseAccess.ExecuteScalar
        Try
            Return _DataHandler.ExecuteScalar
        Catch ex As Exception
            DoTrace("PluginHandler ExecuteScalar. Error:" & ex.ToString())
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Each instance has its own handler, which initplug also uses for the insert. After Dispose it
    ''' is Nothing, so the instance must not be used again.
    ''' </summary>
    Private _DataHandler As New TORBELIO.Terminal.TerminalData.DataHandler()

    Public ReadOnly Property Prarameter As System.Collections.Generic.Dictionary(Of String, Object) Implements TORBELIO.IAM.ServicePlugin.Interfaces.IDataBaseAccess.Prarameter
        Get
            Return _DataHandler.Prarameter
        End Get
    End Property

#Region "IDisposable Support"
    Private disposedValue As Boolean

    ''' <summary>
    ''' Disposes the handler only when called from Dispose(); the While runs at most once because
    ''' the field is cleared inside.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                While Not (_DataHandler Is Nothing)
                    _DataHandler.Dispose()
                    _DataHandler = Nothing
                End While
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' A lookup error returns False, the same as a missing field.
    ''' </summary>
    Public Function DBFieldExists(TableName As String, FieldName As String) As Boolean Implements IDataBaseAccess.DBFieldExists
        Try
            Return SQLUpdater.FieldExists(TableName, FieldName)
        Catch ex As Exception
            DoTrace("PluginHandler DBFieldExists. Error:" & ex.ToString())
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A lookup error returns False, the same as a missing object.
    ''' </summary>
    Public Function DBObjectExists(ObjectName As String, ObjectType As String) As Boolean Implements IDataBaseAccess.DBObjectExists
        Try
            Return SQLUpdater.ObjectExists(ObjectName, ObjectType)
        Catch ex As Exception
            DoTrace("PluginHandler DBObjectExists. Error:" & ex.ToString())
        End Try
        Return False
    End Function
End Class
