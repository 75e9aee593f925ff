' Imports user accounts from a semicolon-separated CSV file named on the command line. The form
' only launches the import on load and then ends the process. The shared constructor sets up the
' database connection from terminal.config once. ImportData then reads each record into an
' ImportsStruct, checks it with IsValidate, saves it as a new TerminalUser and can copy the access
' roles of an existing user onto it. Progress and errors go to a log file next to the input file,
' which also receives Trace output while the import runs.
Imports System.IO
Imports TORBELIO.IO.CSV
Imports TORBELIO.Terminal.TerminalData
Imports TORBELIO.Terminal.TerminalData.TerminalUser

Public Class Form1
    ''' <summary>
    ''' Holds one CSV record. Every field starts with a default that stays in place when its column
    ''' is absent or its cell is empty.
    ''' </summary>
    Private Class ImportsStruct
        Public UserName As String = ""
        Public AuthType As String = ""
        Public Password As String = ""
        Public Title As String = "Herr"
        Public Firstname As String = ""
        Public Lastname As String = ""
        Public Company As String = ""
        Public Phone As String = ""
        Public Email As String = ""
        Public Active As Boolean = True
        Public CopyFromUser As String = ""
        Public StartDate As DateTime = DateTime.Now
        ''' <summary>
        ''' Field initializers run in declaration order, so EndDate comes from the StartDate default
        ''' and is 20 years after the moment the row object is created. A StartDate read from the
        ''' CSV later does not move EndDate.
        ''' </summary>
        Public EndDate As DateTime = StartDate.AddYears(20)

        ''' <summary>
        ''' Returns the message of the first rule that fails, or an empty string when all pass. The
        ''' empty-name check runs before the GetByName lookup, so the lookup never receives an empty
        ''' name. A name that already exists rejects the row.
        ''' </summary>
        Public Function IsValidate() As String
            If String.IsNullOrEmpty(UserName) Then
                Return "User can not be empty"
            End If
            If GetByName(UserName) IsNot Nothing Then
                Return "User allready exists"
            End If
            If String.IsNullOrEmpty(Title) Then
                Return "Title can not be empty"
            End If
            If String.IsNullOrEmpty(Email) Then
                Return "Email can not be empty"
            End If
            Return ""
        End Function
    End Class

    Private _Error As String = ""

    ''' <summary>
    ''' Shared, so the configuration file is read once per process rather than once per form
    ''' instance.
    ''' </summary>
    Private Shared SettingsTerm As TermSettings

    Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    ''' <summary>
    ''' Runs once, before Form1 is first used. Connection settings are copied only while AccessKey
    ''' is still Guid.Empty, so a connection configured earlier in the process is left as it is.
    ''' </summary>
    Shared Sub New()
        SettingsTerm = New TermSettings("terminal.config", "TORBELIO\IAM\")
        SettingsTerm.WatchChanges = False
        If Connection.AccessKey.Equals(Guid.Empty) Then
            Connection.AccessKey = New Guid("11111111-2222-3333-4444-555555555555") 'Access Key to get the connectionstring encrypted (placeholder)
            Connection.DefaultConnectionString = SettingsTerm.DBConnectstring
            Connection.AlternateConnectionString = SettingsTerm.DBConnectstringAlternate
            Connection.DefaultConnectTimeOut = SettingsTerm.DBConnectTimeOut
            Connection.ConnectStringIsWebService = SettingsTerm.DBConnectStringIsWebService
            Connection.DataBaseType = SettingsTerm.DBType
            Connection.SQLCEFile = SettingsTerm.DBCEDataBasefile

            ' A True result from CheckDB throws here, which fails the type initializer and makes
            ' Form1 unusable for the rest of the process.
            If Connection.CheckDB() Then
                Throw New Exception("Database Error. Please check the Database Connection.")
            End If
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Whatever happens inside the Try, the End statement after it terminates the application.
        ' The form is therefore never left open for interaction.
        Try
            ' Index 0 holds the executable path, so the import file is expected at index 1.
            Dim arguments As String() = Environment.GetCommandLineArgs()
            If arguments.Length < 2 Then
                ' End stops the process immediately, so the code below it never runs without a
                ' file argument.
                MessageBox.Show("Please add the Importfile as command argument to this exe file.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End
            End If
            Dim FilePath As String = arguments(1)
            If String.IsNullOrEmpty(FilePath) OrElse Not File.Exists(FilePath) Then
                MessageBox.Show("Please add an exists Importfile as command argument to this exe file.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End
            End If

            ImportData(FilePath)
        Catch ex As Exception
            ' Unhandled import errors are shown in full, including the stack trace, before the
            ' process ends.
            MessageBox.Show("Error in Import Tool. Error:" + vbCrLf + ex.ToString(), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        End
    End Sub

    ''' <summary>
    ''' Returns False only when an exception is caught during the import. A completed run returns
    ''' True, and so does an empty or missing path, because that case simply skips the body.
    ''' </summary>
    Public Shared Function ImportData(ByVal FilePath As String) As Boolean
        If Not String.IsNullOrEmpty(FilePath) AndAlso File.Exists(FilePath) Then
            Dim _NumUserInserted As Long = 0
            ' The log is opened in append mode, so repeated runs add to the same file. For
            ' example, users.csv writes to users.csv.log.
            Using logfile As StreamWriter = New StreamWriter(FilePath + ".log", True), _
                consoleOutput = New TextWriterTraceListener(logfile, "MXTRX")
                Try
                    ' While the listener is registered, Trace messages from the data layer land in
                    ' the same log between the import's own lines.
                    Trace.Listeners.Add(consoleOutput)
                    logfile.WriteLine("[" + DateTime.Now.ToString() + "] Starting import File: " & FilePath)

                    Dim line As Long = 0
                    ' The True argument makes the first row the header row, and ';' is the field
                    ' delimiter.
                    Using reader As New CsvReader(New StreamReader(FilePath), True, ";"c)
                        logfile.WriteLine("[" + DateTime.Now.ToString() + "] Open CSV File")
                        Dim fieldHeaders As String() = reader.GetFieldHeaders()

                        ' A file without headers produces no rows, because every value is looked
                        ' up by header name.
                        If fieldHeaders.Length > 0 Then
                            Dim valude As String = ""
                            Dim importRow As ImportsStruct
                            While Not reader.EndOfStream
                                line += 1
                                If Not reader.ReadNextRecord() Then
                                    Exit While
                                End If

                                ' A fresh object for each record keeps one row's values from
                                ' leaking into the next.
                                importRow = New ImportsStruct()
                                For Each current As String In fieldHeaders
                                    valude = reader(current)
                                    ' Header names match case-insensitively. Columns not listed
                                    ' here are ignored.
                                    Select Case current.ToLower()
                                        Case "username"
                                            If Not String.IsNullOrEmpty(valude) Then
                                                importRow.UserName = valude
                                            End If
                                        Case "authtype"
                                            If Not String.IsNullOrEmpty(valude) Then
                                                importRow.AuthType = valude
                                            End If
                                        Case "password"
                                            If Not String.IsNullOrEmpty(valude) Then
                                                importRow.Password = valude
                                            End If
                                        Case "title"
                                            If Not String.IsNullOrEmpty(valude) Then
                                                importRow.Title = valude
                                            End If
                                        Case "firstname"
                                            If Not String.IsNullOrEmpty(valude) Then
                                                importRow.Firstname = valude
                                            End If
                                        Case "lastname"
                                            If Not String.IsNullOrEmpty(valude) Then
                                                importRow.Lastname = valude
                                            End If
                                        Case "company"
                                            If Not String.IsNullOrEmpty(valude) Then
                                                importRow.Company = valude
                                            End If
                                        Case "phone"
                                            If Not String.IsNullOrEmpty(valude) Then
                                                importRow.Phone = valude
                                            End If
                                        Case "email"
                                            If Not String.IsNullOrEmpty(valude) Then
                                                importRow.Email = valude
                                            End If
                                        Case "active"
                                            ' Boolean.TryParse accepts only "true" or "false" in
                                            ' any letter case, so a cell such as "1" or "yes"
                                            ' fails. Continue While leaves the field loop and
                                            ' drops the whole record, not just this field.
                                            If Not String.IsNullOrEmpty(valude) AndAlso [Boolean].TryParse(valude, importRow.Active) = False Then
                                                logfile.WriteLine("[" + DateTime.Now.ToString() + "] !!!ERROR CSV Line: " & line & " Field: Active")
                                                Continue While
                                            End If
                                        Case "copyfromuser"
                                            If Not String.IsNullOrEmpty(valude) Then
                                                importRow.CopyFromUser = valude
                                            End If
                                        Case "startdate"
                                            ' Date.TryParse uses the current culture, so the
                                            ' accepted date formats depend on the machine's
                                            ' regional settings.
                                            If Not String.IsNullOrEmpty(valude) AndAlso [Date].TryParse(valude, importRow.StartDate) = False Then
                                                logfile.WriteLine("[" + DateTime.Now.ToString() + "] !!!ERROR CSV Line: " & line & " Field: StartDate")
                                                Continue While
                                            End If
                                        Case "enddate"
                                            If Not String.IsNullOrEmpty(valude) AndAlso [Date].TryParse(valude, importRow.EndDate) = False Then
                                                logfile.WriteLine("[" + DateTime.Now.ToString() + "] !!!ERROR CSV Line: " & line & " Field: EndDate")
                                                Continue While
                                            End If
                                    End Select
                                Next

                                ' Only an empty result lets the row through. The validation
                                ' message itself is not written to the log.
                                If String.IsNullOrEmpty(importRow.IsValidate()) Then
                                    Dim copyfromUser As TerminalUser = Nothing
                                    ' The source user is resolved before saving, so a missing
                                    ' source user means the new user is never created.
                                    If Not String.IsNullOrEmpty(importRow.CopyFromUser) Then
                                        copyfromUser = GetByName(importRow.CopyFromUser)
                                        If copyfromUser Is Nothing Then
                                            logfile.WriteLine("[" + DateTime.Now.ToString() + "] !!!ERROR COPY USER NOT EXISTS user: " + importRow.CopyFromUser + " .")
                                            Continue While
                                        End If
                                    End If

                                    Dim _usercopy As New TerminalUser
                                    _usercopy.NumberUser = importRow.UserName
                                    _usercopy.Password = importRow.Password
                                    _usercopy.Email = importRow.Email
                                    _usercopy.FirstName = importRow.Firstname
                                    _usercopy.Name = importRow.Lastname
                                    _usercopy.Company = importRow.Company
                                    _usercopy.Phone = importRow.Phone
                                    _usercopy.Title = importRow.Title
                                    _usercopy.Email = importRow.Email
                                    _usercopy.Enabled = importRow.Active
                                    _usercopy.StartAtDate = importRow.StartDate
                                    ' Every imported user gets these two flags, independent of the
                                    ' Active column, which only sets Enabled.
                                    _usercopy.UserFlag = UserFlags.Active Or UserFlags.IsLocalUser
                                    _usercopy.EndAtDate = importRow.EndDate
                                    If Not String.IsNullOrEmpty(importRow.AuthType) Then
                                        _usercopy.UseDirectAuthTemplate = importRow.AuthType
                                    End If
                                    ' Success is judged afterwards by the ID, which must be
                                    ' positive once the record has been stored.
                                    _usercopy.Save()

                                    If _usercopy.ID > 0 Then
                                        _NumUserInserted += 1

                                        logfile.WriteLine("[" + DateTime.Now.ToString() + "] User:" & _usercopy.NumberUser & " was saved.")

                                        If copyfromUser IsNot Nothing Then
                                            ' Each role loaded for the source user is marked as
                                            ' new, has its ID reset to 0 and is pointed at the new
                                            ' user. Save then inserts a copy and leaves the source
                                            ' user's role unchanged.
                                            Dim _accessRoles As TerminalAllowServerUserCollection = TerminalAllowServerUser.GetListByUserID(copyfromUser.ID)
                                            If _accessRoles IsNot Nothing AndAlso _accessRoles.Count > 0 Then
                                                For Each _role As TerminalAllowServerUser In _accessRoles
                                                    _role.IsNewDatabaseObject = True
                                                    _role.ID = 0
                                                    _role.UserID = _usercopy.ID
                                                    _role.Save()
                                                    logfile.WriteLine("[" + DateTime.Now.ToString() + "] Accessrole:'" & _role.DescriptionShort & "' was created for User:" & _usercopy.NumberUser & ".")
                                                Next
                                            End If
                                        End If
                                    Else
                                        logfile.WriteLine("[" + DateTime.Now.ToString() + "] !!!ERROR CSV Line: " & line & " User:" + _usercopy.NumberUser & " was not saved.")
                                    End If

                                End If
                            End While
                        End If

                        ' The listener is removed here and again in Finally, so it is detached on
                        ' both the normal and the error path.
                        Trace.Listeners.Remove(consoleOutput)
                    End Using
                    ' The summary counts only users whose save produced a positive ID. Skipped or
                    ' rejected rows are not included.
                    logfile.WriteLine("[" & DateTime.Now.ToString() & "] Import Ends " & _NumUserInserted & " User was created")

                    logfile.Flush()
                    logfile.Close()
                Catch cx As MalformedCsvException
                    logfile.WriteLine("[" & DateTime.Now.ToString() & "] !!!ERROR CSV File: " & cx.ToString())
                    Return False
                Catch ex As Exception
                    logfile.WriteLine("[" & DateTime.Now.ToString() & "] !!!ERROR: " & ex.ToString())
                    Return False
                Finally
                    Trace.Listeners.Remove(consoleOutput)
                End Try
            End Using
        End If

        Return True
    End Function

End Class
