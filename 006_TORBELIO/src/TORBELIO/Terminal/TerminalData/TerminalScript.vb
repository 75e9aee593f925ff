' Maps rows of the TS_SCRIPT table to TerminalScript objects and writes them back. Each static
' query builds a DataHandler, sets the SQL text and parameters, and runs it. Every returned
' DataRow is turned into a TerminalScript through the DataRow constructor, and the handler is
' disposed in Finally. Any exception is passed to Connection.LogException, and the caller then
' gets an empty collection, Nothing or 0. Save chooses INSERT or UPDATE from IsNewDatabaseObject,
' which is True for objects built with the empty constructor and False for objects read from a
' row. Query results go into TerminalScriptCollection, a dictionary keyed by event type, so at
' most one script per event type is kept.
Namespace TORBELIO.Terminal.TerminalData

    Public Class TerminalScript

        ''' <summary>
        ''' ScriptType is stored as the integer 1 or 2, and the SQL in GetScriptsForServer and
        ''' GetScriptsForUser filters on these same literals, so renumbering the members breaks
        ''' those queries.
        ''' </summary>
        Enum ScriptTypes As Integer

            TerminalServer = 1
            UserSystem = 2

        End Enum


        ''' <summary>
        ''' No explicit values are given, so VBScript is 0, CSharp is 1 and JavaScript is 2. Save
        ''' writes the member's integer and the DataRow constructor casts the stored integer back,
        ''' so reordering the members changes the meaning of saved rows.
        ''' </summary>
        Enum ScriptLanguages As Integer

            VBScript
            CSharp
            JavaScript

        End Enum


        ''' <summary>
        ''' Members are bit values that can be combined with Or; None is 0 and AsFilePath is bit 1,
        ''' and the combined value is saved as one integer in SCRIPT_FLAG.
        ''' </summary>
        <Flags()> _
        Enum ScriptFlags As Integer

            None = 0

            AsFilePath = 1

        End Enum


        ''' <summary>
        ''' Stays True until the object is loaded from a row or saved without error; Save uses it to
        ''' choose INSERT over UPDATE.
        ''' </summary>
        Private isNew As Boolean = True
        Private _id As Integer = 0
        Private _scriptname As String = ""
        Private _scriptdescription As String = ""
        Private _scripttype As ScriptTypes = ScriptTypes.TerminalServer
        Private _scripteventtype As Integer = 0
        Private _scriptparent As Integer = 0
        Private _scripteventenable As Integer = 0
        ''' <summary>
        ''' Starts as Nothing, unlike the other string fields, which start empty.
        ''' </summary>
        Private _scripttext As String = Nothing
        Private _scriptlanguage As ScriptLanguages = ScriptLanguages.VBScript
        Private _scriptFlag As ScriptFlags = ScriptFlags.None

        Public Sub New()
            'nothing
        End Sub

        ''' <summary>
        ''' Copies each TS_SCRIPT column into its field and marks the object as already stored.
        ''' Every column must be present and non-null, because a DBNull value makes the casts throw.
        ''' The type, language and flag integers become enums without any check that the value is a
        ''' defined member.
        ''' </summary>
        Public Sub New(ByVal reader As DataRow)
            _id = CType(reader("ID"), Integer)
            _scriptname = CType(reader("SCRIPT_NAME"), String)
            _scriptdescription = CType(reader("SCRIPT_DESCRIPTION"), String)
            _scripttype = CType(reader("SCRIPT_TYPE"), Integer)
            _scripteventtype = CType(reader("SCRIPT_EVENT_TYPE"), Integer)
            _scriptparent = CType(reader("SCRIPT_PARENT_ID"), Integer)
            _scripteventenable = CType(reader("SCRIPT_EVENT_ENABLE"), Integer)
            _scripttext = CType(reader("SCRIPT_TEXT"), String)
            _scriptlanguage = CType(reader("SCRIPT_LANGUAGE"), Integer)
            _scriptFlag = CType(reader("SCRIPT_FLAG"), Integer)
            isNew = False
        End Sub

        ''' <summary>
        ''' Setting this to True on a loaded object makes the next Save insert a new row instead of
        ''' updating the existing one.
        ''' </summary>
        Public Overridable Property IsNewDatabaseObject() As Boolean
            Get
                Return isNew
            End Get
            Set(ByVal value As Boolean)
                isNew = value
            End Set
        End Property

        ''' <summary>
        ''' This is the key used by Save's UPDATE; after an INSERT, Save overwrites it with the
        ''' identity the database generated.
        ''' </summary>
        Public Overridable Property ID() As Integer
            Get
                Return _id
            End Get
            Set(ByVal Value As Integer)
                _id = Value
            End Set
        End Property

        Public Property ScriptFlag() As ScriptFlags
            Get
                Return _scriptFlag
            End Get
            Set(ByVal value As ScriptFlags)
                _scriptFlag = value
            End Set
        End Property

        Public Property ScriptLanguage() As ScriptLanguages
            Get
                Return _scriptlanguage
            End Get
            Set(ByVal value As ScriptLanguages)
                _scriptlanguage = value
            End Set
        End Property

        Public Overridable Property ScriptName() As String
            Get
                Return _scriptname
            End Get
            Set(ByVal Value As String)
                _scriptname = Value
            End Set
        End Property


        Public Overridable Property ScriptDescription() As String
            Get
                Return _scriptdescription
            End Get
            Set(ByVal Value As String)
                _scriptdescription = Value
            End Set
        End Property

        Public Overridable Property ScriptType() As ScriptTypes
            Get
                Return _scripttype
            End Get
            Set(ByVal Value As ScriptTypes)
                _scripttype = Value
            End Set
        End Property


        Public Overridable Property ScriptEventType() As Integer
            Get
                Return _scripteventtype
            End Get
            Set(ByVal Value As Integer)
                _scripteventtype = Value
            End Set
        End Property


        Public Overridable Property ScriptParentID() As Integer
            Get
                Return _scriptparent
            End Get
            Set(ByVal Value As Integer)
                _scriptparent = Value
            End Set
        End Property


        Public Overridable Property ScriptEventEnable() As Integer
            Get
                Return _scripteventenable
            End Get
            Set(ByVal Value As Integer)
                _scripteventenable = Value
            End Set
        End Property

        Public Overridable Property ScriptText() As String
            Get
                Return _scripttext
            End Get
            Set(ByVal Value As String)
                _scripttext = Value
            End Set
        End Property

        ''' <summary>
        ''' Deletes the TS_SCRIPT row with the given key and returns what ExecuteNonQuery reports.
        ''' On an exception the error is logged and the function falls through to Return Nothing,
        ''' which is 0 for an Integer, the same value as when no row matched.
        ''' </summary>
        Public Shared Function Delete(ByVal iD As Integer) As Integer
            Dim dh As New DataHandler
            Try
                dh.CommandText = "DELETE FROM TS_SCRIPT WHERE ID = @ID"
                dh.Prarameter.Add("@ID", iD)
                Return dh.ExecuteNonQuery()
            Catch ex As Exception
                Call Connection.LogException(ex)
            Finally
                ' Runs even after the Return inside Try, so the handler is released on every path.
                dh.Dispose()
                dh = Nothing
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Loads one script by key; returns Nothing when no row matches or when the query throws,
        ''' in which case the exception is logged.
        ''' </summary>
        Public Shared Function Create(ByVal iD As Integer) As TerminalScript
            Dim item As TerminalScript = Nothing
            Dim table As DataTable = Nothing

            Dim dh As New DataHandler
            Try
                dh.CommandText = "SELECT * FROM TS_SCRIPT WHERE ID = @ID"
                dh.Prarameter.Add("@ID", iD)
                table = dh.ExecuteReader()

                If Not table Is Nothing Then
                    If table.Rows.Count > 0 Then
                        ' A lookup by key should give at most one row, and only the first row is
                        ' used.
                        item = New TerminalScript(table.Rows(0))
                    End If
                End If
            Catch ex As Exception
                Call Connection.LogException(ex)
            Finally
                dh.Dispose()
                dh = Nothing
            End Try
            Return item
        End Function


        ''' <summary>
        ''' Writes the object to TS_SCRIPT. New objects are inserted, and the batch ends with SELECT
        ''' SCOPE_IDENTITY() so the generated key comes back as a one-row result in column ID.
        ''' Existing objects are updated by ID. Errors are logged and not rethrown; after a failed
        ''' insert IsNewDatabaseObject stays True because the line that clears it is skipped.
        ''' </summary>
        Public Overridable Sub Save()

            Dim table As DataTable = Nothing

            Dim dh As New DataHandler
            Try

                If IsNewDatabaseObject Then
                    dh.CommandText = "INSERT INTO TS_SCRIPT (" & _
                                   "SCRIPT_NAME, " & _
                                   "SCRIPT_DESCRIPTION, " & _
                                   "SCRIPT_TYPE,  " & _
                                   "SCRIPT_EVENT_TYPE,  " & _
                                   "SCRIPT_PARENT_ID,  " & _
                                   "SCRIPT_EVENT_ENABLE,  " & _
                                   "SCRIPT_TEXT, " & _
                                   "SCRIPT_LANGUAGE, " & _
                                   "SCRIPT_FLAG" & _
                                   ") VALUES ( " & _
                                   "@SCRIPT_NAME, " & _
                                   "@SCRIPT_DESCRIPTION, " & _
                                   "@SCRIPT_TYPE, " & _
                                   "@SCRIPT_EVENT_TYPE, " & _
                                   "@SCRIPT_PARENT_ID, " & _
                                   "@SCRIPT_EVENT_ENABLE, " & _
                                   "@SCRIPT_TEXT, " & _
                                   "@SCRIPT_LANGUAGE, " & _
                                   "@SCRIPT_FLAG" & _
                                   "); SELECT SCOPE_IDENTITY() as 'ID'"

                Else
                    ' Only the UPDATE needs @ID; in the INSERT the database assigns the key.
                    dh.Prarameter.Add("@ID", ID)
                    dh.CommandText = "UPDATE TS_SCRIPT SET " & _
                                   "SCRIPT_NAME = @SCRIPT_NAME, " & _
                                   "SCRIPT_DESCRIPTION = @SCRIPT_DESCRIPTION, " & _
                                   "SCRIPT_TYPE = @SCRIPT_TYPE, " & _
                                   "SCRIPT_EVENT_TYPE = @SCRIPT_EVENT_TYPE, " & _
                                   "SCRIPT_PARENT_ID = @SCRIPT_PARENT_ID, " & _
                                   "SCRIPT_EVENT_ENABLE = @SCRIPT_EVENT_ENABLE, " & _
                                   "SCRIPT_TEXT = @SCRIPT_TEXT, " & _
                                   "SCRIPT_LANGUAGE = @SCRIPT_LANGUAGE, " & _
                                   "SCRIPT_FLAG = @SCRIPT_FLAG " & _
                                   "WHERE ID = @ID"

                End If

                ' Both statements use the same nine value parameters, so they are added once,
                ' after the branch. Enums are passed through CInt so the columns hold plain
                ' integers; for example, a ScriptLanguage of CSharp is stored as 1.
                dh.Prarameter.Add("@SCRIPT_NAME", ScriptName)
                dh.Prarameter.Add("@SCRIPT_DESCRIPTION", ScriptDescription)
                dh.Prarameter.Add("@SCRIPT_TYPE", CInt(Me.ScriptType))
                dh.Prarameter.Add("@SCRIPT_EVENT_TYPE", ScriptEventType)
                dh.Prarameter.Add("@SCRIPT_PARENT_ID", ScriptParentID)
                dh.Prarameter.Add("@SCRIPT_EVENT_ENABLE", ScriptEventEnable)
                dh.Prarameter.Add("@SCRIPT_TEXT", ScriptText)
                dh.Prarameter.Add("@SCRIPT_LANGUAGE", CInt(ScriptLanguage))
                dh.Prarameter.Add("@SCRIPT_FLAG", CInt(ScriptFlag))

                ' ExecuteReader is used in both branches so that the INSERT's SCOPE_IDENTITY row
                ' can be read back.
                table = dh.ExecuteReader()
                If Not table Is Nothing Then
                    ' Reads only the first row and then leaves the loop. SCOPE_IDENTITY returns a
                    ' numeric value, so Convert.ToInt32 turns, for example, 42 into the Integer
                    ' 42. When the returned table has no rows, the current ID is kept.
                    For i As Integer = 0 To table.Rows.Count - 1
                        Me._id = Convert.ToInt32(table.Rows(0).Item("ID"))
                        Exit For
                    Next
                End If
                ' Reached only if nothing above threw, so after the first successful INSERT, later
                ' calls to Save take the UPDATE branch.
                Me.IsNewDatabaseObject = False

            Catch ex As Exception

                Call Connection.LogException(ex)
            Finally
                dh.Dispose()
                dh = Nothing
            End Try
        End Sub


        ''' <summary>
        ''' Returns scripts of type TerminalServer (literal 1) that are linked to the server through
        ''' TS_SERVER_SCRIPTS. The collection is keyed by event type, so when two linked scripts
        ''' share a SCRIPT_EVENT_TYPE, only the one read last remains. An empty collection comes
        ''' back when nothing matches or after a logged error.
        ''' </summary>
        Public Shared Function GetScriptsForServer(ByVal ServerID As Integer) As TerminalScriptCollection
            Dim objects As New TerminalScriptCollection
            Dim myTable As DataTable = Nothing

            Dim dh As New DataHandler
            Try
                dh.CommandText = "SELECT S.* FROM TS_SCRIPT S " & _
                                 "WHERE S.SCRIPT_TYPE = " & 1 & _
                                 " AND S.ID IN (SELECT SCRIPT_ID FROM TS_SERVER_SCRIPTS WHERE SERVER_ID = @SERVERID)"
                dh.Prarameter.Add("@SERVERID", ServerID)
                myTable = dh.ExecuteReader()

                If Not myTable Is Nothing Then
                    If myTable.Rows.Count > 0 Then
                        For Each myRow As DataRow In myTable.Rows
                            Dim Item As TerminalScript = New TerminalScript(myRow)
                            objects.Add(Item)
                        Next
                    End If
                End If
            Catch ex As Exception

                Call Connection.LogException(ex)
            Finally
                dh.Dispose()
                dh = Nothing
            End Try
            Return objects
        End Function


        ''' <summary>
        ''' Uses the same filter as the other overload, narrowed to one event type. Returns the
        ''' first matching row as a script, or Nothing when none matches or the query fails.
        ''' </summary>
        Public Shared Function GetScriptsForServer(ByVal ServerID As Integer, EventID As Integer) As TerminalScript
            Dim myTable As DataTable = Nothing

            Dim dh As New DataHandler
            Try
                dh.CommandText = "SELECT S.* FROM TS_SCRIPT S " & _
                                 "WHERE S.SCRIPT_TYPE = " & 1 & _
                                 " AND S.ID IN (SELECT SCRIPT_ID FROM TS_SERVER_SCRIPTS WHERE SERVER_ID = @SERVERID)" &
                                 " AND SCRIPT_EVENT_TYPE = @EVENTTYPE"

                dh.Prarameter.Add("@SERVERID", ServerID)
                dh.Prarameter.Add("@EVENTTYPE", EventID)

                myTable = dh.ExecuteReader()

                If Not myTable Is Nothing Then
                    If myTable.Rows.Count > 0 Then
                        ' Returning here still runs the Finally block, which disposes the handler.
                        Return New TerminalScript(myTable.Rows(0))
                    End If
                End If
            Catch ex As Exception

                Call Connection.LogException(ex)
            Finally
                dh.Dispose()
                dh = Nothing
            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' Works like GetScriptsForServer but for users: it returns UserSystem scripts (literal 2)
        ''' linked through US_ACCOUNT_SCRIPTS, with the same one-per-event-type collapse in the
        ''' collection.
        ''' </summary>
        Public Shared Function GetScriptsForUser(ByVal UserID As Integer) As TerminalScriptCollection
            Dim objects As New TerminalScriptCollection
            Dim myTable As DataTable = Nothing

            Dim dh As New DataHandler
            Try
                dh.CommandText = "SELECT S.* FROM TS_SCRIPT S " &
                                 "WHERE S.SCRIPT_TYPE = " & 2 &
                                 " AND S.ID IN (SELECT SCRIPT_ID FROM US_ACCOUNT_SCRIPTS WHERE USER_ID = @USERID)"
                dh.Prarameter.Add("@USERID", UserID)
                myTable = dh.ExecuteReader()
                If Not myTable Is Nothing Then
                    If myTable.Rows.Count > 0 Then
                        For Each myRow As DataRow In myTable.Rows
                            Dim item As TerminalScript = New TerminalScript(myRow)
                            objects.Add(item)
                        Next
                    End If
                End If
            Catch ex As Exception
                Call Connection.LogException(ex)
            Finally
                dh.Dispose()
                dh = Nothing
            End Try
            Return objects
        End Function


        ''' <summary>
        ''' Returns the first UserSystem script for this user and event type, or Nothing when there
        ''' is none or the query fails.
        ''' </summary>
        Public Shared Function GetScriptsForUser(ByVal UserID As Integer, EventID As Integer) As TerminalScript
            Dim myTable As DataTable = Nothing

            Dim dh As New DataHandler
            Try
                dh.CommandText = "SELECT S.* FROM TS_SCRIPT S " &
                                 "WHERE S.SCRIPT_TYPE = " & 2 &
                                 " AND S.ID IN (SELECT SCRIPT_ID FROM US_ACCOUNT_SCRIPTS WHERE USER_ID = @USERID)" &
                                 " AND SCRIPT_EVENT_TYPE = @EVENTTYPE"

                dh.Prarameter.Add("@USERID", UserID)
                dh.Prarameter.Add("@EVENTTYPE", EventID)

                myTable = dh.ExecuteReader()


                If Not myTable Is Nothing Then
                    If myTable.Rows.Count > 0 Then
                        Return New TerminalScript(myTable.Rows(0))
                    End If
                End If
            Catch ex As Exception
                Call Connection.LogException(ex)
            Finally
                dh.Dispose()
                dh = Nothing
            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' Loads every script of both types. The collection keeps one entry per event type, so
        ''' scripts that share an event type end up as a single entry, the row read last for that
        ''' type.
        ''' </summary>
        Public Shared Function GetList() As TerminalScriptCollection
            Dim objects As New TerminalScriptCollection
            Dim myTable As DataTable = Nothing

            Dim dh As New DataHandler
            Try
                dh.CommandText = "SELECT S.* FROM TS_SCRIPT S ORDER BY SCRIPT_EVENT_TYPE"

                myTable = dh.ExecuteReader()

                If Not myTable Is Nothing Then
                    If myTable.Rows.Count > 0 Then
                        For Each myRow As DataRow In myTable.Rows
                            Dim Item As TerminalScript = New TerminalScript(myRow)
                            objects.Add(Item)
                        Next
                    End If
                End If
            Catch ex As Exception

                Call Connection.LogException(ex)
            Finally
                dh.Dispose()
                dh = Nothing
            End Try
            Return objects
        End Function

    End Class

    ''' <summary>
    ''' A dictionary keyed by ScriptEventType, so lookups by event type are direct and two scripts
    ''' with the same event type cannot both be stored.
    ''' </summary>
    Public Class TerminalScriptCollection
        Inherits Dictionary(Of Integer, TerminalScript)

        ''' <summary>
        ''' Inserts or replaces by the script's event type. For example, adding a script with event
        ''' type 3 when key 3 already exists replaces the stored script instead of throwing as
        ''' Dictionary.Add would. Passing Nothing throws when its ScriptEventType is read.
        ''' </summary>
        Public Overloads Sub Add(ByVal value As TerminalScript)
            If ContainsKey(value.ScriptEventType) Then
                'The item is already in the Collection.
                Me.Item(value.ScriptEventType) = value
            Else
                'Add new item.
                Add(value.ScriptEventType, value)
            End If
        End Sub

    End Class

End Namespace
