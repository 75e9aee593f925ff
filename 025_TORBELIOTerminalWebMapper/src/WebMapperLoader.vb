Imports TORBELIO.Terminal.TerminalData
Imports System.Data
Imports System.IO
Imports System.Web

''' <summary>
''' Serves one HTTP round trip. The posted body is the XML of a "Property" table of Key/Value/Type
''' string rows, and the answer goes back in a table of the same shape whose first row names the
''' kind of response.
''' </summary>
Friend Class WebMapperLoader

    ''' <summary>
    ''' Passed with the system ID to TerminalCom.Create on every request. When that call yields data
    ''' of nonzero length, the request is answered with a maintenance table instead of running the
    ''' command. Being Shared, it is the same for all instances.
    ''' </summary>
    Friend Shared StateID As Guid = New Guid("c29ba252-d943-427b-ba19-d90b83078543")

    Public Property SetupID As Guid = Guid.Empty
    Public Property RealVersion As Version = New Version(1, 0, 0, 0)
    Public Property AppCacheVersion As Version = New Version(0, 0, 0, 0)


    ''' <summary>
    ''' Bodies with ContentLength of zero or less get status 500 "WRONG REQUEST". Inside the Try,
    ''' any exception becomes a "ServerError" table carrying ex.Message, so a response table is
    ''' still written.
    ''' </summary>
    Public Sub ProcessRequest(context As HttpContext)
        'Daten lesen
        If context.Request.ContentLength > 0 Then
            Dim lenth As Int32
            Dim ResponseData As DataTable = Nothing
            Try
                'Request-Data lesen
                Dim RequestData As DataTable = New DataTable("Property")
                RequestData.Columns.Add("Key", GetType(String))
                RequestData.Columns.Add("Value", GetType(String))
                RequestData.Columns.Add("Type", GetType(String))

                Using ms = New MemoryStream()
                    Dim rd As Int32, bytes(8096) As Byte
                    Do
                        ' Copies the body chunk by chunk. It stops once the byte count reaches
                        ' ContentLength or Read returns 0. For a 20000-byte body it takes three
                        ' reads before lenth passes 20000.
                        rd = context.Request.InputStream.Read(bytes, 0, bytes.Length)
                        If rd > 0 Then
                            ms.Write(bytes, 0, rd)
                            lenth += rd
                            If lenth >= context.Request.ContentLength Then Exit Do
                        End If
                        'Im Prinzip nur den ersten Block () stream beeinhaltet, was eigentlich ausreichend sein sollt, stimmt aber nicht
                    Loop While rd <> 0
                    context.Request.InputStream.Position = 0
                    ' The XML is parsed only if the whole declared length arrived. A short body
                    ' leaves RequestData empty, so every GetValue below returns its default.
                    If ms.Length >= context.Request.ContentLength Then
                        ms.Position = 0
                        RequestData.ReadXml(ms)
                    End If
                End Using

                ' The default "NONE" matches no Case below, so a missing Command ends in the
                ' "Command Keyword wrong" error.
                Dim Command As String = GetValue(RequestData, "Command", "NONE")

                Dim SetupID As Guid = CType(GetValue(RequestData, "SetupID", Guid.Empty), Guid)

                'Ggf. Culture setzen
                Dim CurrLCID As Int32 = System.Threading.Thread.CurrentThread.CurrentCulture.LCID
                ' The culture changes only when the client sends a different LCID.
                ' CurrentUICulture is set too, so the My.Resources texts used below follow the
                ' client's language.
                CurrLCID = CType(GetValue(RequestData, "LCID", CurrLCID), Int32)
                If System.Threading.Thread.CurrentThread.CurrentCulture.LCID <> CurrLCID Then
                    System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(CurrLCID)
                    System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture
                End If

                ' Read under the key "RealVersion". It becomes ClientVersion in ProcessInitLoader
                ' and falls back to 1.0.0.0.
                Dim Version As Version = CType(GetValue(RequestData, "RealVersion", New Version("1.0.0.0")), Version)

                'ini Laden
                Dim cIni As TerminalCom = TerminalCom.Create(StateID, SettingsTerm.SystemID_Guid)
                ' Maintenance is checked before the user lookup, so it answers even for an unknown
                ' SetupID. A message that is empty or whitespace is replaced by the resource
                ' default text.
                If Not cIni Is Nothing AndAlso cIni.Data.Length > 0 Then
                    ResponseData = CreateReturnTable("Maintenace")
                    Dim Msg As String = System.Text.Encoding.UTF8.GetString(cIni.Data)
                    If String.IsNullOrEmpty(Msg.Trim) Then Msg = My.Resources.ResText.DeniedText_WartungsModus_DefaultText
                    AddReturnTable(ResponseData, "Message", Msg)
                Else
                    'User Data laden, wenn Authify okay ist
                    Dim uData As TerminalUser = TerminalUser.CreateBySetupID(SetupID)
                    ' A missing user record gets a "ServerWarning" with EndApp set to True in
                    ' place of a command result.
                    If uData Is Nothing Then
                        ResponseData = CreateReturnTable("ServerWarning")
                        AddReturnTable(ResponseData, "Message", My.Resources.ResText.Waring_No_UserData)
                        AddReturnTable(ResponseData, "EndApp", True)
                    Else
                        ' ToLower makes the command match case-insensitive. Both init commands
                        ' share ProcessInitLoader and differ only in whether an optional update is
                        ' offered.
                        Select Case Command.ToLower
                            Case "initloader"
                                ResponseData = ProcessInitLoader(RequestData, uData, Version, True)
                            Case "initloaderwithoutupdate"
                                ResponseData = ProcessInitLoader(RequestData, uData, Version, False)
                            Case Else
                                ResponseData = CreateReturnTable("ServerError")
                                AddReturnTable(ResponseData, "ErrorMessage", "Command Keyword wrong")
                        End Select
                    End If
                End If

            Catch ex As Exception
                ResponseData = CreateReturnTable("ServerError")
                AddReturnTable(ResponseData, "ErrorMessage", ex.Message)
            End Try

            'response-Daten schreiben
            If Not ResponseData Is Nothing Then
                WriteResponseData(context, ResponseData)
            Else
                context.Response.Clear()
                context.Response.StatusCode = 500
                context.Response.Status = "EMPTY RESPONSE"
            End If
        Else
            context.Response.Clear()
            context.Response.StatusCode = 500
            context.Response.Status = "WRONG REQUEST"
        End If

    End Sub

    ''' <summary>
    ''' A client below LoaderMinimalVersion always gets the update table. Otherwise it gets one only
    ''' when CheckUpdate is set, it is below LoaderCurrentVersion and auto-update is allowed.
    ''' Example: minimum 2.0, current 2.5, client 2.3 gives "LoaderUpdate" under "initloader" and
    ''' "InitLoaderResponse" under "initloaderwithoutupdate"; client 1.9 gets "LoaderUpdate" under
    ''' both. Only the non-update path stores AppCacheVersion.
    ''' </summary>
    Private Function ProcessInitLoader(ByVal RequestData As DataTable, ByVal UserData As TerminalUser, ByVal ClientVersion As Version, ByVal CheckUpdate As Boolean) As DataTable
        Dim ResponseData As DataTable

        'Check Version
        If ClientVersion.CompareTo(SettingsTerm.LoaderMinimalVersion) < 0 OrElse _
           (CheckUpdate AndAlso _
            ClientVersion.CompareTo(SettingsTerm.LoaderCurrentVersion) < 0 AndAlso _
            SettingsTerm.LoaderAllowAutoUpdateLoader) Then
            'Update 
            ResponseData = DoLoaderUpdate()
        Else
            'weiter im Text
            Me.AppCacheVersion = CType(GetValue(RequestData, "AppCacheVersion", New Version(0, 0, 0, 0)), Version)

            'Alles okay, normale InitInfo returnen

            ResponseData = CreateReturnTable("InitLoaderResponse")
            ' Each of the three settings takes the user's own property when it is not Nothing and
            ' falls back to the global SettingsTerm value otherwise.
            If UserData.UserProperty("LoaderDebugMode") Is Nothing Then
                AddReturnTable(ResponseData, "DebugMode", CType(SettingsTerm.LoaderDebugLevel, Int32))
            Else
                AddReturnTable(ResponseData, "DebugMode", CType(UserData.UserProperty("LoaderDebugMode"), Int32))
            End If
            If UserData.UserProperty("LoaderUseLocalCache") Is Nothing Then
                AddReturnTable(ResponseData, "UseLocalCache", SettingsTerm.LoaderUseLocalCache)
            Else
                AddReturnTable(ResponseData, "UseLocalCache", CType(UserData.UserProperty("LoaderUseLocalCache"), Boolean))
            End If
            If UserData.UserProperty("LoaderAllowAutoUpdateClient") Is Nothing Then
                AddReturnTable(ResponseData, "AllowAutoUpdateClient", SettingsTerm.LoaderAllowAutoUpdateClient)
            Else
                AddReturnTable(ResponseData, "AllowAutoUpdateClient", CType(UserData.UserProperty("LoaderAllowAutoUpdateClient"), Boolean))
            End If
        End If
        Return ResponseData
    End Function

    ''' <summary>
    ''' Builds the update offer from the global loader settings. DebugMode is fixed at 4 here
    ''' whatever the configured debug level.
    ''' </summary>
    Private Function DoLoaderUpdate() As DataTable
        Dim ResponseData As DataTable = CreateReturnTable("LoaderUpdate")
        AddReturnTable(ResponseData, "UpdateUrl", SettingsTerm.LoaderUpdateUrl)
        AddReturnTable(ResponseData, "UpdateVersion", SettingsTerm.LoaderCurrentVersion)
        AddReturnTable(ResponseData, "AllowRunOnUpdateError", SettingsTerm.LoaderAllowRunOnUpdateError)
        AddReturnTable(ResponseData, "AskUserUpdate", SettingsTerm.LoaderAskUserUpdate)
        AddReturnTable(ResponseData, "DebugMode", 4)
        Return ResponseData
    End Function

    ''' <summary>
    ''' Returns False and adds nothing when the table is Nothing, the key is empty or the value is
    ''' Nothing. The Type column takes Value.GetType.Name, which GetValue reads back to restore the
    ''' type. For example, True becomes Type "Boolean" and Value "True", and 4 becomes Type "Int32"
    ''' and Value "4". Every branch stores the value as a string.
    ''' </summary>
    Private Function AddReturnTable(ByVal ReturnTable As DataTable, ByVal Key As String, ByVal Value As Object) As Boolean
        Dim ret As Boolean
        If Not ReturnTable Is Nothing AndAlso _
           Not String.IsNullOrEmpty(Key) AndAlso _
           Not Value Is Nothing Then
            Dim NewRow As DataRow = ReturnTable.NewRow
            NewRow.Item("Key") = Key
            Dim Type As String = Value.GetType.Name
            NewRow.Item("Type") = Type
            Select Case Type
                Case "bool", "Boolean"
                    NewRow.Item("Value") = CBool(Value).ToString
                Case "Int32", "Int64", "Int16", "Integer"
                    NewRow.Item("Value") = Value.ToString
                Case "Version"
                    NewRow.Item("Value") = Value.ToString
                Case "String"
                    NewRow.Item("Value") = CStr(Value)
                Case "Guid"
                    NewRow.Item("Value") = Value.ToString
                Case Else
                    NewRow.Item("Value") = Value.ToString
            End Select
            ReturnTable.Rows.Add(NewRow)
            ret = True
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns DefaultValue when the table is empty, the key is empty or no row matches; otherwise
    ''' it uses the first matching row. A null or empty Type returns the raw Value object
    ''' unconverted. "Int64" and "Int16" rows are parsed as Int32. For "Version" and "Guid" rows,
    ''' the default survives only if the constructor throws.
    ''' </summary>
    Private Function GetValue(ByVal RequestData As DataTable, ByVal Key As String, ByVal DefaultValue As Object) As Object
        If Not RequestData Is Nothing AndAlso RequestData.Rows.Count > 0 AndAlso Not String.IsNullOrEmpty(Key) Then
            Dim FoundRows As DataRow() = RequestData.Select("Key='" & Key & "'")
            If Not FoundRows Is Nothing AndAlso FoundRows.Length > 0 Then
                If IsDBNull(FoundRows(0).Item("Type")) OrElse String.IsNullOrEmpty(CStr(FoundRows(0).Item("Type"))) Then Return FoundRows(0).Item("Value")
                Select Case FoundRows(0).Item("Type")
                    Case "bool", "Boolean"
                        ' DefaultValue must convert with CBool here, with CInt in the Int32 case
                        ' and with CType to Version or Guid below. Otherwise the cast throws
                        ' before any parsing.
                        Dim Ret As Boolean = CBool(DefaultValue)
                        [Boolean].TryParse(FoundRows(0).Item("Value"), Ret)
                        Return Ret
                    Case "Int32", "Int64", "Int16", "Integer"
                        Dim Ret As Int32 = CInt(DefaultValue)
                        [Int32].TryParse(FoundRows(0).Item("Value"), Ret)
                        Return Ret
                    Case "Version"
                        Dim Ret As Version = CType(DefaultValue, Version)
                        Try
                            Ret = New Version(CStr(FoundRows(0).Item("Value")))
                        Catch
                        End Try
                        Return Ret
                    Case "Guid"
                        Dim Ret As Guid = CType(DefaultValue, Guid)
                        Try
                            Ret = New Guid(CStr(FoundRows(0).Item("Value")))
                        Catch
                        End Try
                        Return Ret
                    Case "String"
                        Return CStr(FoundRows(0).Item("Value"))
                    Case Else
                        Return FoundRows(0).Item("Value")
                End Select
            End If
        End If
        Return DefaultValue
    End Function

    ''' <summary>
    ''' The table is serialized to memory first. Response.Clear then drops any output already
    ''' buffered before the bytes are written, so only this XML reaches the client. The function
    ''' returns True on every call that does not throw.
    ''' </summary>
    Private Function WriteResponseData(ByVal context As HttpContext, ByVal ResponseData As DataTable) As Boolean
        Using ms As New MemoryStream
            ResponseData.WriteXml(ms)
            ms.Position = 0
            context.Response.Clear()
            context.Response.ContentType = "application/x-www-form-urlencoded"
            context.Response.OutputStream.Write(ms.ToArray, 0, CInt(ms.Length))
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Every response starts with a "Command" row naming its kind, such as "Maintenace",
    ''' "ServerWarning", "ServerError", "LoaderUpdate" or "InitLoaderResponse". The columns match
    ''' the request table so both sides share one format.
    ''' </summary>
    Private Function CreateReturnTable(ByVal Command As String) As DataTable
        Dim ResponseData As DataTable = New DataTable("Property")
        ResponseData.Columns.Add("Key", GetType(String))
        ResponseData.Columns.Add("Value", GetType(String))
        ResponseData.Columns.Add("Type", GetType(String))
        AddReturnTable(ResponseData, "Command", Command)
        Return ResponseData
    End Function

End Class

''' <summary>
''' Pairs a DateTime with a LicenseCount typed as Object, so that field can hold a value of any type
''' or Nothing.
''' </summary>
Friend Structure TransferDataItem
    Public Datum As DateTime
    Public LicenseCount As Object
End Structure
