' Represents one row of the [TerminalServer] table in schema Scm and maps it in both directions.
' The DataRow constructor fills the fields from a row. Save writes them back, using INSERT or
' UPDATE depending on IsNewDatabaseObject. The shared lookups each run one query through a
' DataHandler and wrap the returned rows in new instances. The icon image is not part of the
' normal load or Save: it is fetched lazily by _LoadIcon on first access, and assigning IconStore
' writes it straight to its column. Database errors inside the Try blocks are logged through
' Connection.LogException and not thrown, so callers get Nothing, an empty or partly filled
' collection, or 0.
Imports System.Xml.Serialization

Imports System.Web.Services
Imports TORBELIO.Terminal.TerminalData
Imports System.Drawing

Namespace TORBELIO.Terminal.TerminalData
	Public Class TerminalServer
#Region "Member Variables"


        Private _Description As String
        Private _DescriptionShort As String
        Private _Enabled As Boolean

        Private _IconName As String
        Private _ID As Integer
        Private _IPAddress As String
        Private _IPWebAddress As String

        ''' <summary>
        ''' True until the object has been read from a row or saved. Save uses it to choose INSERT
        ''' over UPDATE, and GetScriptsForServer returns empty results while it is set.
        ''' </summary>
        Private _IsNewDatabaseObject As Boolean
        Private _Port As Integer

        ''' <summary>
        ''' The initialiser gives 0, but the parameterless constructor sets 60 and the DataRow
        ''' constructor reads the stored value.
        ''' </summary>
        Private _PoolLogOffTimeOutMin As Integer = 0
        ''' <summary>
        ''' Cache of the decoded icon; Nothing means _LoadIcon has not produced one yet.
        ''' </summary>
        Private _IconStore As Drawing.Icon
        ''' <summary>
        ''' An empty array marks the icon bytes as not loaded; IconStoreBytes uses Length = 0 as its
        ''' trigger to call _LoadIcon.
        ''' </summary>
        Private _IconStoreBytes() As Byte = New Byte() {}
        Private _Flags As TerminalServerFlags

#Region "Tracking Variables"

        ''' <summary>
        ''' AccessKey is also returned as WebID and is the key for GetByAccessKey. A new object gets
        ''' a fresh Guid, and a loaded one takes the stored value.
        ''' </summary>
        Private _AccessKey As System.Guid
        Private _TrackingKey As System.Guid
        Private _Created As DateTime
        Private _LastUpdate As DateTime
        Private _CreatedUserID As String
        Private _LastUpdateUserID As String
#End Region
#End Region

#Region "Member Variables Properties"
#Region "NonDatabase Properties"

        ''' <summary>
        ''' While the array is still empty, each read calls _LoadIcon and then returns whatever
        ''' array the field holds afterwards.
        ''' </summary>
        Public ReadOnly Property IconStoreBytes() As Byte()
            Get
                If _IconStoreBytes.Length = 0 Then
                    _LoadIcon()
                End If
                Return _IconStoreBytes
            End Get
        End Property

        Public Property IconStore() As System.Drawing.Icon
            Get
                ' Loads lazily. While no icon has been obtained, each read repeats the IconImage
                ' query.
                If _IconStore Is Nothing Then
                    _LoadIcon()
                End If
                Return _IconStore
            End Get
            Set(ByVal Value As System.Drawing.Icon)
                ' Assigning the same instance returns early so no UPDATE runs. Any other value,
                ' Nothing included, is cached and written immediately by _SaveIcon, independently
                ' of Save.
                If _IconStore Is Value Then Return
                _IconStore = Value
                _SaveIcon()
            End Set
        End Property

        ''' <summary>
        ''' Reads only the IconImage column for the current ID and passes the first row, column 0
        ''' and _IconStoreBytes to Connection.GetIcon, whose result becomes _IconStore. With no
        ''' matching row nothing is assigned, and on an error it is logged and _IconStore keeps its
        ''' previous value.
        ''' </summary>
        Private Sub _LoadIcon()
            Dim tbl As DataTable = Nothing
            Dim obj As New DataHandler
            Try
                obj.CommandText = "SELECT [IconImage] FROM " & Scm & _
                        ".[TerminalServer] WHERE [ID] = @ID"
                ' ID is whatever the object currently holds, which is 0 for an object that has not
                ' been saved yet.
                obj.Prarameter.Add("@ID", ID)
                tbl = obj.ExecuteReader
                If (Not tbl Is Nothing) AndAlso tbl.Rows.Count > 0 Then
                    _IconStore = Connection.GetIcon(tbl.Rows(0), 0, _IconStoreBytes)
                End If
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                obj.Dispose()
                obj = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Converts the cached icon with Connection.IconToBytes and keeps the bytes in
        ''' _IconStoreBytes, so IconStoreBytes reflects the new icon. It then updates only the
        ''' IconImage column of the row with the current ID. Because it keys on ID, setting
        ''' IconStore before the first Save targets ID 0.
        ''' </summary>
        Private Sub _SaveIcon()
            Dim obj As New DataHandler
            Try
                obj.CommandText = "UPDATE " & Scm & ".[TerminalServer] " & _
                        "SET [IconImage] = @IconImage WHERE [ID] = @ID"
                obj.Prarameter.Add("@ID", ID)
                _IconStoreBytes = Connection.IconToBytes(_IconStore)
                obj.Prarameter.Add("@IconImage", _IconStoreBytes)
                Dim x As Integer = obj.ExecuteNonQuery
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                obj.Dispose()
                obj = Nothing
            End Try
        End Sub


#End Region
        Public ReadOnly Property AccessKey() As System.Guid
            Get
                Return Me._AccessKey
            End Get
        End Property

        ''' <summary>
        ''' Same value as AccessKey, exposed under a second name.
        ''' </summary>
        Public ReadOnly Property WebID() As Guid
            Get
                Return Me._AccessKey
            End Get
        End Property

        Public ReadOnly Property Created() As DateTime
            Get
                Return Me._Created
            End Get
        End Property

        Public ReadOnly Property LastUpdate() As DateTime
            Get
                Return Me._LastUpdate
            End Get
        End Property

        Public Property CreatedByUser() As String
            Get
                Return Me._CreatedUserID
            End Get
            Set(ByVal Value As String)
                Me._CreatedUserID = Value
            End Set
        End Property

        Public Property LastUpdateByUser() As String
            Get
                Return Me._LastUpdateUserID
            End Get
            Set(ByVal Value As String)
                Me._LastUpdateUserID = Value
            End Set
        End Property


        ''' <summary>
        ''' Description
        ''' </summary>
        Public Overridable Property Description() As String
            Get
                Return Me._Description
            End Get
            Set(ByVal Value As String)
                Me._Description = Value
            End Set
        End Property

        ''' <summary>
        ''' DescriptionShort
        ''' </summary>
        Public Overridable Property DescriptionShort() As String
            Get
                Return Me._DescriptionShort
            End Get
            Set(ByVal Value As String)
                Me._DescriptionShort = Value
            End Set
        End Property

        Public Overridable Property PoolLogOffTimeOutMin() As Integer
            Get
                Return Me._PoolLogOffTimeOutMin
            End Get
            Set(ByVal Value As Integer)
                ' Negative values are ignored without error and the previous value stays; 0 is
                ' accepted.
                If Value < 0 Then Return
                Me._PoolLogOffTimeOutMin = Value
            End Set
        End Property


        Public Overridable Property Flags() As TerminalServerFlags
            Get
                Return Me._Flags
            End Get
            Set(ByVal Value As TerminalServerFlags)
                Me._Flags = Value
            End Set
        End Property

        ''' <summary>
        ''' Example: DescriptionShort "Main" on a disabled server gives "Main (Disabled)", while an
        ''' enabled server returns the stored text unchanged, Nothing included.
        ''' </summary>
        Public Overridable ReadOnly Property DescriptionShortState() As String
            Get
                If Enabled Then
                    Return Me._DescriptionShort
                Else
                    Return Me._DescriptionShort & " (Disabled)"
                End If
            End Get
        End Property

        Public Overridable ReadOnly Property DisplayName() As String
            Get
                Return String.Format("{0} IP:{1}-Port:{2}", _
                        Me.DescriptionShort, Me.IPAddress, Me.Port)
            End Get
        End Property

        ''' <summary>
        ''' Enabled
        ''' </summary>
        Public Overridable Property Enabled() As Boolean
            Get
                Return Me._Enabled
            End Get
            Set(ByVal Value As Boolean)
                Me._Enabled = Value
            End Set
        End Property

        Public Overridable Property IconName() As String
            Get
                Return Me._IconName
            End Get
            Set(ByVal Value As String)
                Me._IconName = Value
            End Set
        End Property

        ''' <summary>
        ''' ID
        ''' </summary>
        Public Overridable Property ID() As Integer
            Get
                Return Me._ID
            End Get
            Set(ByVal Value As Integer)
                Me._ID = Value
            End Set
        End Property

        ''' <summary>
        ''' IPAddress
        ''' </summary>
        Public Overridable Property IPAddress() As String
            Get
                Return Me._IPAddress
            End Get
            Set(ByVal Value As String)
                Me._IPAddress = Value
            End Set
        End Property

        Public Overridable ReadOnly Property WebIPAddress() As String
            Get
                ' Falls back to IPAddress when no separate web address is set. Both Nothing and
                ' the empty string that Save stores for Nothing yield the internal address.
                If String.IsNullOrEmpty(_IPWebAddress) Then Return _IPAddress
                Return Me._IPWebAddress
            End Get

        End Property

        Public Overridable Property IPWebAddress() As String
            Get
                Return Me._IPWebAddress
            End Get
            Set(ByVal Value As String)
                Me._IPWebAddress = Value
            End Set
        End Property

        ''' <summary>
        ''' IsNewDatabaseObject
        ''' </summary>
        Public Overridable Property IsNewDatabaseObject() As Boolean
            Get
                Return Me._IsNewDatabaseObject
            End Get
            Set(ByVal Value As Boolean)
                Me._IsNewDatabaseObject = Value
            End Set
        End Property

        ''' <summary>
        ''' Port
        ''' </summary>
        Public Overridable Property Port() As Integer
            Get
                Return Me._Port
            End Get
            Set(ByVal Value As Integer)
                Me._Port = Value
            End Set
        End Property
#End Region

#Region "Standard Methods"
        ''' <summary>
        ''' Prepares an unsaved object with fresh AccessKey and TrackingKey values, both timestamps
        ''' set to now, a 60 minute pool timeout and no flags.
        ''' </summary>
        Public Sub New()
            Me._IsNewDatabaseObject = True
            Me._ID = 0
            Me._IPAddress = Nothing
            Me._IPWebAddress = Nothing
            ' Assigning Nothing to an Integer stores 0.
            Me._Port = Nothing
            Me._DescriptionShort = Nothing
            Me._Description = Nothing
            Me._IconName = ""
            Me._AccessKey = System.Guid.NewGuid
            Me._IconStoreBytes = New Byte() {}
            Me._Flags = TerminalServerFlags.None
            Me._PoolLogOffTimeOutMin = 60
            Me._TrackingKey = System.Guid.NewGuid
            Me._Created = DateTime.Now
            Me._LastUpdate = DateTime.Now
            Me._CreatedUserID = ""
            Me._LastUpdateUserID = ""
        End Sub

        ''' <summary>
        ''' Fills the object from a [TerminalServer] row. IPWebAddress and the tracking columns are
        ''' read only when the row's table contains them, so narrower result sets still load; every
        ''' other column read here must exist. A DBNull in any column converted with CStr, CInt,
        ''' CDate or CBool throws, and the error is traced and rethrown.
        ''' </summary>
        Public Sub New(ByVal reader As DataRow)
            Try
                Me._IsNewDatabaseObject = True

                Me._ID = 0
                Me._IPAddress = Nothing

                Me._Port = Nothing
                Me._DescriptionShort = Nothing
                Me._Description = Nothing
                Me._IconName = ""

                Me._ID = CInt(reader("ID"))
                Me._IPAddress = CStr(reader("IPAddress"))
                If reader.Table.Columns.Contains("IPWebAddress") Then
                    Me._IPWebAddress = CStr(reader("IPWebAddress"))
                End If

                Me._Port = CInt(reader("Port"))
                Me._DescriptionShort = CStr(reader("DescriptionShort"))
                Me._Description = CStr(reader("Description"))
                Me._IconName = CStr(reader("IconName"))
                Me._Enabled = CBool(reader("Enabled"))
                ' Assigned without conversion calls, so the boxed Guid and the integer flag value
                ' are converted at run time.
                Me._AccessKey = reader("AccessKey")
                Me._Flags = reader("Flags")

                ' Only TrackingKey is tested. When it is present, Created, LastUpdate,
                ' CreatedByUser and LastUpdateByUser must be present too. When it is absent, these
                ' fields keep their defaults: an empty Guid, the default date and Nothing.
                If reader.Table.Columns.Contains("TrackingKey") Then
                    Me._TrackingKey = reader("TrackingKey")
                    Me._Created = CDate(reader("Created"))
                    Me._LastUpdate = CDate(reader("LastUpdate"))
                    Me._CreatedUserID = CStr(reader("CreatedByUser"))
                    Me._LastUpdateUserID = CStr(reader("LastUpdateByUser"))
                End If

                Me._PoolLogOffTimeOutMin = CInt(reader("PoolLogOffTimeOutMin"))
                ' Set last, so only a fully read row counts as stored. _IconStoreBytes keeps its
                ' empty initial array, so the icon loads on first use.
                Me._IsNewDatabaseObject = False

            Catch ex As Exception
                Trace.WriteLine("TerminalServer::New(ByVal reader As DataRow) - " & ex.ToString)
                ' The exception reaches the caller; in the shared lookups below that caller logs
                ' it and returns Nothing or the rows collected so far.
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Runs the same query as GetByID. Returns an instance for the first matching row, or
        ''' Nothing when no row matches or an error was logged.
        ''' </summary>
        Public Shared Function Create(ByVal iD As Integer) As TerminalServer
            Dim terminalserver As TerminalServer = Nothing
            Dim tbl As DataTable = Nothing
            Dim obj As New DataHandler
            Try
                obj.CommandText = "SELECT * FROM " & Scm & _
                        ".[TerminalServer] WHERE [ID] = @ID"
                obj.Prarameter.Add("@ID", iD)


                tbl = obj.ExecuteReader

                If (Not tbl Is Nothing) AndAlso tbl.Rows.Count > 0 Then
                    terminalserver = New TerminalServer(tbl.Rows(0))
                End If

            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                obj.Dispose()
                obj = Nothing
            End Try

            Return terminalserver
        End Function

        ''' <summary>
        ''' Returns the number of rows the DELETE affected. On an error the exception is logged and
        ''' 0 is returned, so a failure and a missing ID look the same. The Finally block still
        ''' disposes the handler after the Return inside Try.
        ''' </summary>
        Public Shared Function Delete(ByVal iD As Integer) As Integer
            Dim obj As New DataHandler
            Try
                obj.CommandText = "DELETE FROM " & Scm & _
                        ".[TerminalServer] WHERE [ID] = @ID"
                obj.Prarameter.Add("@ID", iD)

                Return obj.ExecuteNonQuery
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                obj.Dispose()
                obj = Nothing
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Looks up by the Guid exposed as AccessKey and WebID; only the first returned row is
        ''' used.
        ''' </summary>
        Public Shared Function GetByAccessKey(ByVal Key As Guid) As TerminalServer
            Dim terminalserver As TerminalServer = Nothing
            Dim tbl As DataTable = Nothing
            Dim obj As New DataHandler
            Try
                obj.CommandText = "SELECT * FROM " & Scm & _
                        ".[TerminalServer] WHERE [AccessKey] = @AccessKey"
                obj.Prarameter.Add("@AccessKey", Key)


                tbl = obj.ExecuteReader

                If (Not tbl Is Nothing) AndAlso tbl.Rows.Count > 0 Then
                    terminalserver = New TerminalServer(tbl.Rows(0))
                End If

            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                obj.Dispose()
                obj = Nothing
            End Try

            Return terminalserver
        End Function

        Public Shared Function GetByID(ByVal ID As Integer) As TerminalServer
            Dim terminalserver As TerminalServer = Nothing
            Dim tbl As DataTable = Nothing
            Dim obj As New DataHandler
            Try
                obj.CommandText = "SELECT * FROM " & Scm & _
                        ".[TerminalServer] WHERE [ID] = @ID"
                obj.Prarameter.Add("@ID", ID)


                tbl = obj.ExecuteReader

                If (Not tbl Is Nothing) AndAlso tbl.Rows.Count > 0 Then
                    terminalserver = New TerminalServer(tbl.Rows(0))
                End If

            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                obj.Dispose()
                obj = Nothing
            End Try

            Return terminalserver
        End Function

        Public Shared Function GetByName(ByVal Name As String) As TerminalServer
            ' Every case-sensitive occurrence of "Scalar" is removed first, so "ScalarHost"
            ' becomes "Host", "MyScalarBox" becomes "MyBox", and "scalarHost" is unchanged. This
            ' line runs outside Try, so a Nothing name throws to the caller instead of being
            ' logged.
            Name = Name.Replace("Scalar", "")
            Dim terminalserver As TerminalServer = Nothing
            Dim tbl As DataTable = Nothing
            Dim obj As New DataHandler
            Try
                ' The stored procedure decides how names match. Its first row goes through the
                ' DataRow constructor, so it must return every column that constructor requires.
                obj.CommandText = "EXEC " & Scm & ".[spTerminalServerGetByName] @Name"
                obj.Prarameter.Add("@Name", Name)

                tbl = obj.ExecuteReader

                If (Not tbl Is Nothing) AndAlso tbl.Rows.Count > 0 Then
                    terminalserver = New TerminalServer(tbl.Rows(0))
                End If

            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                obj.Dispose()
                obj = Nothing
            End Try

            Return terminalserver
        End Function

        ''' <summary>
        ''' Matches the IPAddress column only, not IPWebAddress; the first returned row wins.
        ''' </summary>
        Public Shared Function GetByIPAddress(ByVal IPAddress As String) As TerminalServer
            Dim terminalserver As TerminalServer = Nothing
            Dim tbl As DataTable = Nothing
            Dim obj As New DataHandler
            Try
                obj.CommandText = "SELECT * FROM " & Scm & _
                        ".[TerminalServer] WHERE [IPAddress] = @IPAddress"
                obj.Prarameter.Add("@IPAddress", IPAddress)

                tbl = obj.ExecuteReader
                If (Not tbl Is Nothing) AndAlso tbl.Rows.Count > 0 Then
                    terminalserver = New TerminalServer(tbl.Rows(0))
                End If

            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                obj.Dispose()
                obj = Nothing
            End Try

            Return terminalserver
        End Function

        ''' <summary>
        ''' Builds one instance per table row in the order returned. If a row fails in the
        ''' constructor, the error is logged and the instances already added are returned.
        ''' </summary>
        Public Shared Function GetList() As TerminalServerCollection
            Dim list As New TerminalServerCollection
            Dim tbl As DataTable = Nothing
            Dim obj As New DataHandler
            Try
                obj.CommandText = "SELECT * FROM " & Scm & _
                        ".[TerminalServer] "

                tbl = obj.ExecuteReader

                If (Not tbl Is Nothing) AndAlso tbl.Rows.Count > 0 Then
                    Dim row As DataRow
                    For Each row In tbl.Rows
                        list.Add(New TerminalServer(row))
                    Next
                End If

            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                obj.Dispose()
                obj = Nothing
            End Try

            Return list
        End Function

        ''' <summary>
        ''' An unsaved object returns an empty collection without querying, since its ID is still 0.
        ''' Otherwise the collection comes from TerminalScript for this ID.
        ''' </summary>
        Public Function GetScriptsForServer() As TerminalScriptCollection
            Dim collL123 As New TerminalScriptCollection
            If IsNewDatabaseObject = True Then Return collL123
            collL123 = TerminalScript.GetScriptsForServer(ID)
            Return collL123
        End Function

        ''' <summary>
        ''' Single-event overload. An unsaved object gets a new TerminalScript rather than Nothing;
        ''' otherwise the result is whatever TerminalScript returns for this ID and EventID.
        ''' </summary>
        Public Function GetScriptsForServer(ByVal EventID As Integer) As TerminalScript
            Dim scriptL123 As New TerminalScript()
            If IsNewDatabaseObject = True Then Return scriptL123
            scriptL123 = TerminalScript.GetScriptsForServer(ID, EventID)
            Return scriptL123
        End Function

        ''' <summary>
        ''' Same as GetList, but only rows with Enabled = 1 are loaded.
        ''' </summary>
        Public Shared Function GetListEnable() As TerminalServerCollection
            Dim list As New TerminalServerCollection
            Dim tbl As DataTable = Nothing
            Dim obj As New DataHandler
            Try
                obj.CommandText = "select * from " & Scm & _
                        ".[TerminalServer] WHERE Enabled = 1 "

                tbl = obj.ExecuteReader

                If (Not tbl Is Nothing) AndAlso tbl.Rows.Count > 0 Then
                    Dim row As DataRow
                    For Each row In tbl.Rows
                        list.Add(New TerminalServer(row))
                    Next
                End If

            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                obj.Dispose()
                obj = Nothing
            End Try

            Return list
        End Function

        ''' <summary>
        ''' Writes every mapped column except the icon image, which only IconStore saves. On an
        ''' error it logs and returns without throwing, and IsNewDatabaseObject keeps its value, so
        ''' the next call issues the same kind of statement again.
        ''' </summary>
        Public Overridable Sub Save()
            Dim tbl As DataTable = Nothing
            Dim obj As New DataHandler
            Try
                If IsNewDatabaseObject Then
                    ' The trailing SELECT SCOPE_IDENTITY() returns the identity the INSERT
                    ' generated as a one-row result named ID, which is why the statement is run
                    ' with ExecuteReader.
                    obj.CommandText = "INSERT INTO " & Scm & _
                            ".[TerminalServer] " & _
                            "([IPAddress],[IPWebAddress],[Port],[DescriptionShort],[Description],[IconName],[Enabled],[AccessKey],[PoolLogOffTimeOutMin] ,[Flags],[Created] ,[LastUpdate] ,[CreatedByUser] ,[LastUpdateByUser] ) " & _
                            "VALUES (@IPAddress,@IPWebAddress,@Port,@DescriptionShort,@Description,@IconName,@Enabled,@AccessKey,@PoolLogOffTimeOutMin,@Flags,@Created, @LastUpdate, @CreatedByUser, @LastUpdateByUser) " & _
                            "SELECT SCOPE_IDENTITY() AS [ID]; "
                Else
                    ' @ID is bound only for the UPDATE; on INSERT the database generates the key.
                    obj.Prarameter.Add("@ID", ID)
                    obj.CommandText = "UPDATE " & Scm & _
                             ".[TerminalServer] " & _
                             "SET [IPAddress] = @IPAddress,[IPWebAddress] = @IPWebAddress,[Port] = @Port,[DescriptionShort] = @DescriptionShort,[Description] = @Description,[IconName] = @IconName,[Enabled] = @Enabled,[AccessKey] = @AccessKey,[PoolLogOffTimeOutMin] = @PoolLogOffTimeOutMin" & _
                            ",[Flags] = @Flags ,[Created] = @Created,[LastUpdate] = @LastUpdate, [CreatedByUser] = @CreatedByUser, [LastUpdateByUser] = @LastUpdateByUser " & _
                             "WHERE [ID] = @ID "
                End If

                obj.Prarameter.Add("@IPAddress", IPAddress)

                ' Nothing is stored as an empty string; WebIPAddress treats both the same and
                ' falls back to IPAddress.
                If Not IPWebAddress Is Nothing Then
                    obj.Prarameter.Add("@IPWebAddress", IPWebAddress)
                Else
                    obj.Prarameter.Add("@IPWebAddress", "")
                End If

                obj.Prarameter.Add("@Port", Port)
                obj.Prarameter.Add("@DescriptionShort", DescriptionShort)
                obj.Prarameter.Add("@Description", Description)
                obj.Prarameter.Add("@IconName", IconName)
                obj.Prarameter.Add("@Enabled", Enabled)
                obj.Prarameter.Add("@AccessKey", AccessKey)
                obj.Prarameter.Add("@PoolLogOffTimeOutMin", _PoolLogOffTimeOutMin)
                ' Bound as its integer value, e.g. UserPoolAlive Or ClearPoolLogin is written as
                ' 3.
                obj.Prarameter.Add("@Flags", CInt(_Flags))
                ' Created is sent on both paths, so on UPDATE the value held in memory replaces
                ' the stored one.
                obj.Prarameter.Add("@Created", Created)
                ' LastUpdate is refreshed in memory before binding, and the field keeps the new
                ' time even if the statement then fails.
                _LastUpdate = DateTime.Now()
                obj.Prarameter.Add("@LastUpdate", LastUpdate)
                obj.Prarameter.Add("@CreatedByUser", CreatedByUser)
                obj.Prarameter.Add("@LastUpdateByUser", LastUpdateByUser)
                tbl = obj.ExecuteReader

                ' An UPDATE produces no result set, so _ID is replaced only by the identity
                ' returned after an INSERT.
                If (Not tbl Is Nothing) AndAlso tbl.Rows.Count > 0 Then
                    _ID = CInt(tbl.Rows(0)("ID"))
                End If

                ' Reached only when the statement ran without error, so later saves of this
                ' instance update the row just written.
                IsNewDatabaseObject = False

            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                obj.Dispose()
                obj = Nothing
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Bit flags combined with Or and stored as an integer in the Flags column, e.g. 3 means
        ''' both UserPoolAlive and ClearPoolLogin and 0 means neither.
        ''' </summary>
        <Flags()> _
        Public Enum TerminalServerFlags As Integer
            None = 0
            UserPoolAlive = 1
            ClearPoolLogin = 2
        End Enum

    End Class

End Namespace
