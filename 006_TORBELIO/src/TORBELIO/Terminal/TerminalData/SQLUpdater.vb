' Brings the terminal database schema up to date by running numbered upgrade steps in order and
' recording progress in a System table row for CompID. RunUpdate makes sure the System table
' exists, then UpdateSQL reads the recorded version and calls each UpdateN whose predecessor
' version matches. It re-reads the version after every step, so one run can climb several
' versions. Each UpdateN executes ScriptStrings texts through its own DataHandler, mostly gated by
' ObjectExists or FieldExists, and records its number with UpdateCompVersion only when all its
' scripts succeed. A failing step throws, which ends the chain and leaves the stored version at
' the last completed step.
Imports System.Data.SqlClient
Imports App.Scripts

Namespace TORBELIO.Terminal.TerminalData
    ''' <summary>
    ''' All members are Shared and the only field is the Shared CompID, so each method creates its
    ''' own DataHandler and nothing carries over between calls except what the database stores.
    ''' </summary>
    Public Class SQLUpdater
        ''' <summary>
        ''' Identifies this component's row in the System table; it is formatted into
        ''' FillSystemTable when the table is created, and converted to a Guid for the COMPID
        ''' parameter when the version is read or written.
        ''' </summary>
        Private Shared CompID As String = "SA-SQLUPDATER"

        ''' <summary>
        ''' Entry point; the upgrade chain starts only when CreateSystemTable reports success, and
        ''' UpdateSQL's Boolean is dropped here, so callers learn of failures only through
        ''' Connection.LogException.
        ''' </summary>
        Public Shared Sub RunUpdate()
            If CreateSystemTable() Then UpdateSQL()
        End Sub

        ''' <summary>
        ''' Walks the version ladder: each If tests the version read just before it, so a step's own
        ''' UpdateCompVersion call is what lets the next If match. Example: a stored value of 13
        ''' reads as 12, Update13 writes 14, the re-read gives 13, and so on through Update16, which
        ''' leaves 17 stored and CurVersion at 16, matching nothing further. Returns True when the
        ''' walk ends without an exception, even if no step ran.
        ''' </summary>
        Private Shared Function UpdateSQL() As Boolean
            Dim CurVersion As Integer
            Dim Success As Boolean = False

            Try
                'Get Version now
                CurVersion = GetCompVersion(CompID)

                ' -5 is GetCompVersion's marker for a query that failed because the System table
                ' is missing; any other read failure returns -1, which matches none of the Ifs
                ' below, so UpdateSQL then returns True without running a step.
                If CurVersion = -5 Then
                    'No system table, create it again
                    If DropSystemTable() Then
                        ' Recreated only after the drop succeeded; if either call fails,
                        ' CurVersion stays -5 and every If below is skipped.
                        If CreateSystemTable() Then
                            ' The fresh table holds the row seeded by FillSystemTable, so this
                            ' read decides which rung the ladder starts from.
                            CurVersion = GetCompVersion(CompID)
                        End If
                    End If
                End If
                ' Plain Ifs rather than ElseIf, so after Update1 records version 1 the re-read
                ' lets Update2 run in the same pass, and so on up the chain.
                If CurVersion = 0 Then
                    Update1()
                    ' The stored value, not a local counter, drives the next test: if
                    ' UpdateCompVersion could not write, this read still returns 0, no later If
                    ' matches and UpdateSQL returns True.
                    CurVersion = GetCompVersion(CompID)
                End If
                If CurVersion = 1 Then
                    Update2()
                    CurVersion = GetCompVersion(CompID)
                End If
                If CurVersion = 2 Then
                    Update3()
                    CurVersion = GetCompVersion(CompID)
                End If
                If CurVersion = 3 Then
                    Update4()
                    CurVersion = GetCompVersion(CompID)
                End If
                If CurVersion = 4 Then
                    Update5()
                    CurVersion = GetCompVersion(CompID)
                End If
                ' Same pattern for every rung: run step N + 1 when the version read is N, then
                ' read again so the following test sees the value that step recorded.
                If CurVersion = 5 Then
                    Update6()
                    CurVersion = GetCompVersion(CompID)
                End If
                If CurVersion = 6 Then
                    Update7()
                    CurVersion = GetCompVersion(CompID)
                End If
                If CurVersion = 7 Then
                    Update8()
                    CurVersion = GetCompVersion(CompID)
                End If
                If CurVersion = 8 Then
                    Update9()
                    CurVersion = GetCompVersion(CompID)
                End If
                If CurVersion = 9 Then
                    Update10()
                    CurVersion = GetCompVersion(CompID)
                End If
                If CurVersion = 10 Then
                    Update11()
                    CurVersion = GetCompVersion(CompID)
                End If
                If CurVersion = 11 Then
                    Update12()
                    CurVersion = GetCompVersion(CompID)
                End If
                If CurVersion = 12 Then
                    Update13()
                    CurVersion = GetCompVersion(CompID)
                End If
                If CurVersion = 13 Then
                    Update14()
                    CurVersion = GetCompVersion(CompID)
                End If
                If CurVersion = 14 Then
                    Update15()
                    CurVersion = GetCompVersion(CompID)
                End If
                ' New steps go after this one, testing 16; each test relies on the rungs above it
                ' having already raised CurVersion in the same pass.
                If CurVersion = 15 Then
                    Update16()
                    CurVersion = GetCompVersion(CompID)
                End If
                ' Reached whenever no step threw; a step that ran no scripts, or a version read
                ' that returned -1, also ends here with True.
                Success = True
            Catch ex As Exception
                ' Step failures arrive here as the Exception each UpdateN throws after logging its
                ' own inner error, so one failure is logged twice: once as the SQL error and once
                ' wrapped with the step message.
                Connection.LogException(ex)
                Success = False
            End Try
            Return Success
        End Function

        ''' <summary>
        ''' Gated as one unit by the TerminalUser SERVER column: the three scripts run in order only
        ''' while that column is missing, so on a later pass with the column present the step just
        ''' records version 16. Update10, Update12, Update13 and Update14 use the same guard, so
        ''' whichever of them first leaves a SERVER column in place makes every later TerminalUser
        ''' block here a no-op.
        ''' </summary>
        Private Shared Function Update16() As Boolean
            Dim Success As Boolean = False
            Dim ErrorMessage As String = ""

            Dim DataHandler As New DataHandler
            Try
                'Changing column datatyp
                If Not FieldExists("TerminalUser", "SERVER") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update16_TerminalUser
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    'Insert values
                    DataHandler.CommandType = CommandType.Text
                    ' A throw here skips the third script, is logged, and makes the step throw
                    ' below, so version 16 is not recorded and UpdateSQL tries this step again on
                    ' its next run, where the SERVER check decides whether the block runs at all.
                    DataHandler.CommandText = ScriptStrings.Update16_TerminalUser_Insert
                    DataHandler.ExecuteNonQuery()

                    'Dropping old column
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update16_TerminalUser_Update
                    ret = DataHandler.ExecuteNonQuery()
                End If

                Success = True
            Catch ex As Exception
                Connection.LogException(ex)
                ErrorMessage = ex.Message
            Finally
                ' Disposed in Finally so the handler is released on success and on failure before
                ' the version is recorded or the exception thrown; every step follows this order.
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            ' Throwing rather than returning False is what stops UpdateSQL: its Try is left at the
            ' first failed step and the stored version stays at the previous step's value.
            If Not Success Then
                Throw New Exception("Can't create terminal server user table: " & ErrorMessage)
            Else
                ' Stores 17, since UpdateCompVersion adds one; GetCompVersion reads it back as 16,
                ' which no rung in UpdateSQL tests.
                UpdateCompVersion(CompID, 16)
            End If
            Return Success
        End Function

        ''' <summary>
        ''' Runs its three parts with no existence checks, so every pass that reaches version 14
        ''' executes them; CommandType is set once and reused for the later CommandText values on
        ''' the same DataHandler.
        ''' </summary>
        Private Shared Function Update15() As Boolean
            Dim Success As Boolean = False
            Dim ErrorMessage As String = ""

            Dim DataHandler As New DataHandler
            Try
                DataHandler.CommandType = CommandType.Text
                DataHandler.CommandText = ScriptStrings.Update15_Part1
                Dim ret As Integer = DataHandler.ExecuteNonQuery

                ' A throw in this or the next part leaves version 14 stored, so the next run
                ' starts again at Part1 and runs all three parts once more.
                DataHandler.CommandText = ScriptStrings.Update15_Part2
                DataHandler.ExecuteNonQuery()

                DataHandler.CommandText = ScriptStrings.Update15_Part3
                ret = DataHandler.ExecuteNonQuery()

                Success = True
            Catch ex As Exception
                Connection.LogException(ex)
                ErrorMessage = ex.Message
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            If Not Success Then
                Throw New Exception("Can't create terminal server user table: " & ErrorMessage)
            Else
                ' Stored as 16 and read back as 15, which is the value Update16's test in
                ' UpdateSQL waits for.
                UpdateCompVersion(CompID, 15)
            End If
            Return Success
        End Function

        ''' <summary>
        ''' Repeats the TerminalAllowServerUser and TerminalUser blocks using Update13 script texts,
        ''' each behind its own SERVER column check, then adds the TerminalServer block built from
        ''' Update14 texts. The first script is Update13_TerminalAllowServerUser1, not the text
        ''' Update13 runs; the insert and update texts are shared with Update13. Where Update13
        ''' already left both SERVER columns in place, only the TerminalServer block can run.
        ''' </summary>
        Private Shared Function Update14() As Boolean
            Dim Success As Boolean = False
            Dim ErrorMessage As String = ""

            Dim DataHandler As New DataHandler
            Try
                'Changing column datatyp
                If Not FieldExists("TerminalAllowServerUser", "SERVER") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update13_TerminalAllowServerUser1
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    'Insert values
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update13_TerminalAllowServerUser_Insert
                    DataHandler.ExecuteNonQuery()

                    'Dropping old column
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update13_TerminalAllowServerUser_Update
                    ret = DataHandler.ExecuteNonQuery

                End If

                ' Checked independently of the block above, so either table can be converted on a
                ' pass where the other already has its SERVER column.
                If Not FieldExists("TerminalUser", "SERVER") Then
                    Dim ret As Integer

                    'Changing columns
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update13_TerminalUser
                    ret = DataHandler.ExecuteNonQuery

                    'Insert data
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update13_TerminalUser_Insert
                    ret = DataHandler.ExecuteNonQuery

                    'Drop old columns and index
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update13_TerminalUser_Update
                    ret = DataHandler.ExecuteNonQuery

                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update13_TerminalUser_GetList
                    ret = DataHandler.ExecuteNonQuery

                End If

                'Has TerminalServer table servername?
                If Not FieldExists("TerminalServer", "SERVER") Then
                    ' Runs only while TerminalServer has no SERVER column; the insert and update
                    ' texts that follow belong to the same conversion.
                    DataHandler.CommandText = ScriptStrings.Update14_TerminalServer
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update14_TerminalServer_Insert
                    DataHandler.ExecuteNonQuery()

                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update14_TerminalServer_Update
                    ret = DataHandler.ExecuteNonQuery()
                End If

                Success = True
            Catch ex As Exception
                Connection.LogException(ex)
                ErrorMessage = ex.Message
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try
            ' Same outcome as the other steps with the branches written the other way round:
            ' version 14 is recorded on success, otherwise the step throws.
            If Success = True Then
                UpdateCompVersion(CompID, 14)
            Else
                Throw New Exception("Can't create terminal server user table: " & ErrorMessage)
            End If
            Return Success
        End Function

        ''' <summary>
        ''' Converts TerminalAllowServerUser and TerminalUser, each behind its own SERVER column
        ''' check, and inside the first block also runs a load script when the UTAU_UserID procedure
        ''' is absent. Because that procedure check sits inside the first block, it is never made
        ''' once TerminalAllowServerUser already has a SERVER column, whether or not the procedure
        ''' exists.
        ''' </summary>
        Private Shared Function Update13() As Boolean
            Dim Success As Boolean = False
            Dim ErrorMessage As String = ""

            Dim DataHandler As New DataHandler
            Try
                'Changing column datatyp
                If Not FieldExists("TerminalAllowServerUser", "SERVER") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update13_TerminalAllowServerUser
                    DataHandler.ExecuteNonQuery()

                    'Insert values
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update13_TerminalAllowServerUser_Insert
                    Dim ret As Integer = DataHandler.ExecuteNonQuery()

                    'Dropping old column
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update13_TerminalAllowServerUser_Update
                    ret = DataHandler.ExecuteNonQuery()

                    'Has TerminalUSer login allready uniqueidentifier?
                    Dim Result As Boolean = ObjectExists("UTAU_UserID", "Procedure")
                    ' ObjectExists also returns False after a logged query error, so a failed
                    ' check leads to this script being run as well.
                    If Not Result Then
                        DataHandler.CommandType = CommandType.Text
                        DataHandler.CommandText = ScriptStrings.Update13_TerminalAllowServerUserUID_Load
                        DataHandler.ExecuteNonQuery()
                    End If
                End If

                ' Independent of the TerminalAllowServerUser block; four scripts run here in
                ' order, the last being the GetList text.
                If Not FieldExists("TerminalUser", "SERVER") Then
                    'Changing columns
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update13_TerminalUser
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    'Insert data
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update13_TerminalUser_Insert
                    ret = DataHandler.ExecuteNonQuery

                    'Drop old columns and index
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update13_TerminalUser_Update
                    ret = DataHandler.ExecuteNonQuery

                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update13_TerminalUser_GetList
                    ret = DataHandler.ExecuteNonQuery

                End If

                Success = True
            Catch ex As Exception
                Connection.LogException(ex)
                ErrorMessage = ex.Message
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            If Not Success Then
                Throw New Exception("Can't create terminal server user table: " & ErrorMessage)
            Else
                ' Stores 14; the re-read in UpdateSQL yields 13 and lets Update14 run next.
                UpdateCompVersion(CompID, 13)
            End If
            Return Success
        End Function

        ''' <summary>
        ''' Only touches TerminalUser, behind the SERVER column check; when the column already
        ''' exists the step records version 12 without executing anything.
        ''' </summary>
        Private Shared Function Update12() As Boolean
            Dim Success As Boolean = False
            Dim ErrorMessage As String = ""

            Dim DataHandler As New DataHandler
            Try
                If Not FieldExists("TerminalUser", "SERVER") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update12_TerminalUser
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    'Insert values
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update12_TerminalUser_Insert
                    DataHandler.ExecuteNonQuery()

                    'Dropping old column
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update12_TerminalUser_Update
                    DataHandler.ExecuteNonQuery()

                End If

                Success = True
            Catch ex As Exception
                Connection.LogException(ex)
                ErrorMessage = ex.Message
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            If Not Success Then
                Throw New Exception("Can't create terminal server user table: " & ErrorMessage)
            Else
                ' Stores 13, read back as 12, which is Update13's test in UpdateSQL.
                UpdateCompVersion(CompID, 12)
            End If
            Return Success
        End Function


        ''' <summary>
        ''' Changes TerminalAllowServerUser behind its SERVER column check and, only inside that
        ''' block, runs the AccessByUserID trigger script and then, if present, the
        ''' AccessByUserIDTemplate one. The template trigger is considered only when AccessByUserID
        ''' exists, a nesting shared by Update10, Update9, Update6, Update4 and Update1.
        ''' </summary>
        Private Shared Function Update11() As Boolean
            Dim Success As Boolean = False
            Dim ErrorMessage As String = ""

            Dim DataHandler As New DataHandler
            Try
                'Changing column datatyp
                If Not FieldExists("TerminalAllowServerUser", "SERVER") Then

                    ' CommandType is set once here and carries over to the insert and update
                    ' scripts that follow on the same DataHandler.
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update11_TerminalAllowServerUser
                    DataHandler.ExecuteNonQuery()

                    'Insert values
                    DataHandler.CommandText = ScriptStrings.Update11_TerminalAllowServerUser_Insert
                    Dim ret As Integer = DataHandler.ExecuteNonQuery()

                    'Dropping old column
                    DataHandler.CommandText = ScriptStrings.Update11_TerminalAllowServerUser_Update
                    ret = DataHandler.ExecuteNonQuery()

                    'Is there AccessByUserID?
                    If ObjectExists("AccessByUserID", "Trigger") Then
                        'Changing it
                        DataHandler.CommandType = CommandType.Text
                        DataHandler.CommandText = ScriptStrings.Update11_AccessByUserID
                        DataHandler.ExecuteNonQuery()
                        ' Nested, so a template trigger is left as it is when AccessByUserID is
                        ' absent.
                        If ObjectExists("AccessByUserIDTemplate", "Trigger") Then
                            'Changing it
                            DataHandler.CommandType = CommandType.Text
                            DataHandler.CommandText = ScriptStrings.Update11_AccessByUserIDTemplate
                            ret = DataHandler.ExecuteNonQuery()
                        End If
                    End If
                End If

                Success = True
            Catch ex As Exception
                Connection.LogException(ex)
                ErrorMessage = ex.Message
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            If Not Success Then
                Throw New Exception("Can't create terminal server user table: " & ErrorMessage)
            Else
                ' Stores 12; UpdateSQL then reads 11 and moves on to Update12.
                UpdateCompVersion(CompID, 11)
            End If
            Return Success
        End Function


        ''' <summary>
        ''' The widest step: converts TerminalAllowServerUser and TerminalUser behind their SERVER
        ''' checks, runs their insert and update texts again together with the AccessByUserID
        ''' trigger scripts whenever that trigger exists, adds the APPS column to TerminalAppsUser
        ''' when missing, creates any missing TerminalAppsUser procedures, and runs scripts for
        ''' existing AppsByServerUser and TerminalUser DATA procedures. Creating blocks test for
        ''' absence and the others for presence, so a second pass repeats only the presence-gated
        ''' ones.
        ''' </summary>
        Private Shared Function Update10() As Boolean
            Dim Success As Boolean = False
            Dim ErrorMessage As String = ""

            Dim DataHandler As New DataHandler
            Try
                If Not FieldExists("TerminalAllowServerUser", "SERVER") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalAllowServerUser
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    'Insert values
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalAllowServerUser_Insert
                    ret = DataHandler.ExecuteNonQuery

                    'Dropping old column& index
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalAllowServerUser_Update
                    ret = DataHandler.ExecuteNonQuery

                End If

                ' TerminalUser's conversion is gated separately from TerminalAllowServerUser's, so
                ' either can run alone.
                If Not FieldExists("TerminalUser", "SERVER") Then
                    'Changing columns
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalUser
                    DataHandler.ExecuteNonQuery()

                    'Insert data
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalUser_Insert
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    'Drop old columns and index
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalUser_Update
                    ret = DataHandler.ExecuteNonQuery
                End If

                'Update Access per User
                If ObjectExists("AccessByUserID", "Trigger") Then
                    ' Runs the TerminalAllowServerUser and TerminalUser insert and update texts
                    ' again, independent of the SERVER checks above, so on a database that needed
                    ' both conversions they execute twice in one pass, ahead of the AccessByUserID
                    ' script.
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalAllowServerUser_Insert
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    DataHandler.CommandText = ScriptStrings.Update10_TerminalAllowServerUser_Update
                    DataHandler.ExecuteNonQuery()

                    DataHandler.CommandText = ScriptStrings.Update10_TerminalUser_Insert
                    ret = DataHandler.ExecuteNonQuery

                    DataHandler.CommandText = ScriptStrings.Update10_TerminalUser_Update
                    ret = DataHandler.ExecuteNonQuery

                    ' The trigger script comes after the insert and update scripts in this block.
                    DataHandler.CommandText = ScriptStrings.Update10_AccessByUserID
                    ret = DataHandler.ExecuteNonQuery

                    'Has Template User?
                    If ObjectExists("AccessByUserIDTemplate", "Trigger") Then
                        DataHandler.CommandType = CommandType.Text
                        DataHandler.CommandText = ScriptStrings.Update10_AccessByUserIDTemplate
                        ret = DataHandler.ExecuteNonQuery()
                    End If
                End If

                'Has TerminalAppsUser table collumn appsname?
                If Not FieldExists("TerminalAppsUser", "APPS") Then
                    ' Guarded by the APPS column alone; if TerminalAppsUser itself is missing,
                    ' FieldExists also returns False and this script still runs.
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalAppsUser
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                ' From here each procedure is created only when absent, so these blocks do nothing
                ' on a repeat pass.
                If Not ObjectExists("TerminalAppsUser_Delete", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalAppsUser_Delete
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalAppsUser_GetListByUserAndAccessListID", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalAppsUser_GetListByUserAndAccessListID
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalAppsUser_GetListByUserAndAccessListIDWithAppData", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalAppsUser_GetListByUserAndAccessListIDWithAppData
                    DataHandler.ExecuteNonQuery()
                End If

                If Not ObjectExists("TerminalAppsUser_Insert", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalAppsUser_Insert
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalAppsUser_Load", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalAppsUser_Load
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalAppsUser_Update", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalAppsUser_Update
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalAppsUser_LoadByAccessListAndApp", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalAppsUser_LoadByAccessListAndApp
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalAppsUser_LoadByUserAndApp", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalAppsUser_LoadByUserAndApp
                    DataHandler.ExecuteNonQuery()
                End If

                'Are AppsByServerUser 
                If ObjectExists("AppsByServerUser", "Trigger") Then
                    ' Unlike the blocks above, the remaining checks require the object to exist,
                    ' so their scripts only run against a database that already has it.
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_AppsByServerUser
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                'SERVERDATAWithWithAccess 
                If ObjectExists("TerminalUser_SERVERDATAWithWithAccess", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalUser_SERVERDATA
                    DataHandler.ExecuteNonQuery()
                End If

                'SERVERDATAWithWithAccessTemplate 
                If ObjectExists("TerminalUser_SERVERDATAWithWithAccessTemplate", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalUser_SERVERDATATemplate
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                'APPSDATAWithWithAccess 
                If ObjectExists("TerminalUser_APPSDATAWithWithAccess", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalUser_APPSDATA
                    DataHandler.ExecuteNonQuery()
                End If

                'APPSDATAByOrgaID 
                If ObjectExists("TerminalUser_APPSDATAByOrgaID", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update10_TerminalUser_APPSDATAByOrgaID
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                Success = True
            Catch ex As Exception
                Connection.LogException(ex)
                ErrorMessage = ex.Message
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            If Not Success Then
                Throw New Exception("Can't create terminal server user table: " & ErrorMessage)
            Else
                ' Stores 11; the re-read gives 10, the value Update11's test matches.
                UpdateCompVersion(CompID, 10)
            End If
            Return Success
        End Function

        ''' <summary>
        ''' Adds TSGServer and TSGServerID to TerminalServer, then runs the Update8 texts:
        ''' TerminalServer and TerminalUserPool conversions, TerminalServer_Insert and _Update
        ''' changes from Update9 texts, AccessByUserID triggers, missing TerminalUserPool
        ''' procedures, the TerminalCom CookieFileData change and scripts for existing TerminalCom
        ''' procedures. ErrorText carries the most recently labelled script into the thrown message.
        ''' </summary>
        Private Shared Function Update9() As Boolean
            Dim Success As Boolean = False
            Dim ErrorMessage As String = ""
            ' Label of the Update8 script most recently started; appended after Step: in the
            ' thrown message, and still empty if the failure came before any labelled script.
            Dim ErrorText As String = ""

            Dim DataHandler As New DataHandler

            Try
                ' Column checks are separate, so a database with TSGServer but no TSGServerID only
                ' gets the second script.
                If Not FieldExists("TerminalServer", "TSGServer") Then
                    'Adding TSGServer column temporary as bit
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update9_TerminalServer1
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not FieldExists("TerminalServer", "TSGServerID") Then
                    'Adding TSGServerID column
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update9_TerminalServer2
                    DataHandler.ExecuteNonQuery()
                End If

                ' ErrorText is assigned before each ExecuteNonQuery, whichever side of CommandText
                ' it sits, so a throw in a labelled script reports that script.
                If Not FieldExists("TerminalServer", "TerminalServerID") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalServer
                    ErrorText = "Update8_TerminalServer"
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    DataHandler.CommandText = ScriptStrings.Update8_TerminalServer_Insert
                    ErrorText = "Update8_TerminalServer_Insert"
                    ret = DataHandler.ExecuteNonQuery

                    ErrorText = "Update8_TerminalServer_Update"
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalServer_Update
                    DataHandler.ExecuteNonQuery()
                End If

                'Check if TerminalUserPool Table allready exist
                If Not FieldExists("TerminalUserPool", "ServerUserID") Then
                    'TerminalUserPool Table does not exist
                    DataHandler.CommandType = CommandType.Text
                    ErrorText = "Update8_TerminalUserPool"
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalUserPool
                    ' Table, insert and update scripts all sit under the one ServerUserID check,
                    ' so they run together or not at all on a later pass.
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    ErrorText = "Update8_TerminalUserPool_Insert"
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalUserPool_Insert
                    ret = DataHandler.ExecuteNonQuery

                    ErrorText = "Update8_TerminalUserPool_Update"
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalUserPool_Update
                    ret = DataHandler.ExecuteNonQuery
                End If

                ' Check if Insert has TSGServerID
                If ObjectExists("TerminalServer_Insert", "Procedure") Then
                    ' These two Update9 texts carry no ErrorText label, so a failure here reports
                    ' the label set before them.
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update9_TerminalServer_Insert
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    DataHandler.CommandText = ScriptStrings.Update9_TerminalServer_Update
                    ret = DataHandler.ExecuteNonQuery
                End If

                If ObjectExists("AccessByUserID", "Trigger") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update8_AccessByUserID
                    ErrorText = "Update8_AccessByUserID"
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    If ObjectExists("AccessByUserIDTemplate", "Trigger") Then
                        DataHandler.CommandType = CommandType.Text
                        DataHandler.CommandText = ScriptStrings.Update8_AccessByUserIDTemplate
                        ErrorText = "Update8_AccessByUserIDTemplate"
                        ret = DataHandler.ExecuteNonQuery
                    End If
                End If

                ' Each missing TerminalUserPool procedure is created on its own check, so a retry
                ' after a partial failure only creates those still absent.
                If Not ObjectExists("TerminalUserPool_GetUnUsedListByServerLocked", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalUserPool_GetUnUsedListByServerLocked
                    ErrorText = "Update8_TerminalUserPool_GetUnUsedListByServerLocked"
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalUserPool_UsedUnlockedByUser", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalUserPool_UsedUnlockedByUser
                    ErrorText = "Update8_TerminalUserPool_UsedUnlockedByUser"
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalUserPool_UsedUnlockedServer", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalUserPool_UsedUnlockedServer
                    ErrorText = "Update8_TerminalUserPool_UsedUnlockedServer"
                    DataHandler.ExecuteNonQuery()
                End If

                If Not ObjectExists("TerminalUserPool_CheckServerLocked", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalUserPool_CheckServerLocked
                    ErrorText = "Update8_TerminalUserPool_CheckServerLocked"
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalUserPool_UsedUnlockedBySessionID", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalUserPool_UsedUnlockedBySessionID
                    ErrorText = "Update8_TerminalUserPool_UsedUnlockedBySessionID"
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalUserPool_UpdateUseBySessionID", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalUserPool_UpdateUseBySessionID
                    ErrorText = "Update8_TerminalUserPool_UpdateUseBySessionID"
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalUserPool_GetListUsedByServerUserIDSessionID", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalUserPool_GetListUsedByServerUserIDSessionID
                    ErrorText = "Update8_TerminalUserPool_GetListUsedByServerUserIDSessionID"
                    DataHandler.ExecuteNonQuery()
                End If

                ' CookieFileData gates all three TerminalCom parts; once the column exists none of
                ' them run again.
                If Not FieldExists("TerminalCom", "CookieFileData") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalCom_Part1
                    ErrorText = "Update8_TerminalCom_Part1"
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    DataHandler.CommandText = ScriptStrings.Update8_TerminalCom_Part2
                    ErrorText = "Update8_TerminalCom_Part2"
                    DataHandler.ExecuteNonQuery()

                    ErrorText = "Update8_TerminalCom_Part3"
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalCom_Part3
                    ret = DataHandler.ExecuteNonQuery
                End If

                ' These TerminalCom procedure scripts need the procedures to exist already;
                ' Update2 is the step that creates them when missing.
                If ObjectExists("TerminalCom_Load", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalCom_Load
                    ErrorText = "Update8_TerminalCom_Load"
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If ObjectExists("TerminalCom_Update", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalCom_Update
                    ErrorText = "Update8_TerminalCom_Update"
                    DataHandler.ExecuteNonQuery()
                End If

                If ObjectExists("TerminalCom_Insert", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalCom_Insert
                    ErrorText = "Update8_TerminalCom_Insert"
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If ObjectExists("TerminalCom_Delete", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update8_TerminalCom_Delete
                    ErrorText = "Update8_TerminalCom_Delete"
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If


                Success = True
            Catch ex As Exception
                Connection.LogException(ex)
                ErrorMessage = ex.Message
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            If Success Then
                UpdateCompVersion(CompID, 9)
            Else
                ' Unlike the other steps, the message ends with Step: and the ErrorText label.
                Throw New Exception("Can't create terminal server user table: " & ErrorMessage & " Step: " & ErrorText)
            End If
            Return Success
        End Function


        ''' <summary>
        ''' Runs no scripts: its Try only sets Success, so it records version 8 and hands over to
        ''' Update9, which runs the texts named after Update8.
        ''' </summary>
        Private Shared Function Update8() As Boolean
            Dim Success As Boolean = False
            Dim ErrorMessage As String = ""
            Dim DataHandler As New DataHandler

            Try
                Success = True
            Catch ex As Exception
                Connection.LogException(ex)
                ErrorMessage = ex.Message
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            If Not Success Then
                Throw New Exception("Can't create terminal server user table: " & ErrorMessage)
            Else
                ' Stores 9 in the System table, read back as 8.
                UpdateCompVersion(CompID, 8)
            End If
            Return Success
        End Function

        ''' <summary>
        ''' Creates TerminalUserProperty and runs SetUserData when the table is absent, creates
        ''' missing TerminalUserProperty, TerminalUser_GetList,
        ''' TerminalAllowServerUser_GetListDataTable and lookup procedures, adds TokenSystem to
        ''' TerminalUser when missing, and runs scripts for TerminalServer_GetList,
        ''' TerminalUser_Insert and TerminalUser_Update only when those exist.
        ''' </summary>
        Private Shared Function Update7() As Boolean
            Dim Success As Boolean = False
            Dim ErrorMessage As String = ""
            Dim DataHandler As New DataHandler

            Try
                If Not ObjectExists("TerminalUserProperty", "Table") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_Table_TerminalUserProperty
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    ' Runs only together with the table creation above, so this step does not run
                    ' SetUserData against a table it found already in place.
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_Table_SetUserData
                    ret = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalUserProperty_GetList", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalUserProperty_GetList
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalUserProperty_GetListByUser", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalUserProperty_GetListByUser
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalUserProperty_Insert", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalUserProperty_Insert
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalUserProperty_Load", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalUserProperty_Load
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalUserProperty_Update", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalUserProperty_Update
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalUserProperty_Delete", "Procedure") Then
                    'Delete
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalUserProperty_Delete
                    DataHandler.ExecuteNonQuery()
                End If

                If Not ObjectExists("TerminalUserProperty_DeleteByUserID", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalUserProperty_DeleteByUserID
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                End If

                If Not ObjectExists("TerminalUserProperty_ByUserAndName", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalUserProperty_ByUserAndName
                    DataHandler.ExecuteNonQuery()
                End If

                If Not ObjectExists("TerminalUserProperty_ByUserPropIDName", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalUserProperty_ByUserPropIDName
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalUser_GetList", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalUser_GetList
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                End If

                If Not ObjectExists("TerminalAllowServerUser_GetListDataTable", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalAllowServerUser_GetListDataTable
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalServer_GetByIPAddress", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalServer_GetByIPAddress
                    DataHandler.ExecuteNonQuery()
                End If

                If Not ObjectExists("TerminalTSGServer_GetByAddress", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalTSGServer_GetByAddress
                    DataHandler.ExecuteNonQuery()
                End If

                ' Presence check, the opposite of the blocks above: a database lacking
                ' TerminalServer_GetList skips this script.
                If ObjectExists("TerminalServer_GetList", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalServer_GetList
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not FieldExists("TerminalUser", "TokenSystem") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalUser_TokenSystem
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                ' Like the next block, this runs only when the procedure exists, after the
                ' TokenSystem column check has had its turn.
                If ObjectExists("TerminalUser_Insert", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalUser_Insert
                    DataHandler.ExecuteNonQuery()
                End If

                If ObjectExists("TerminalUser_Update", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update7_TerminalUser_Update
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                Success = True
            Catch ex As Exception
                Connection.LogException(ex)
                ErrorMessage = ex.Message
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            If Not Success Then
                Throw New Exception("Can't create terminal server user table: " & ErrorMessage)
            Else
                ' Stores 8; UpdateSQL reads 7 and continues with Update8.
                UpdateCompVersion(CompID, 7)
            End If
            Return Success
        End Function


        ''' <summary>
        ''' Runs Update6_PlugInClass when TerminalAllowServerUser lacks CreateTime, then scripts for
        ''' existing TerminalAllowServerUser procedures, AccessByUserID triggers and the view list
        ''' procedures.
        ''' </summary>
        Private Shared Function Update6() As Boolean
            Dim Success As Boolean = False
            Dim ErrorMessage As String = ""
            Dim DataHandler As New DataHandler

            Try
                If Not FieldExists("TerminalAllowServerUser", "CreateTime") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update6_PlugInClass
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If ObjectExists("TerminalAllowServerUser_Insert", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update6_TerminalAllowServerUser_Insert
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If ObjectExists("TerminalAllowServerUser_Update", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update6_TerminalAllowServerUser_Update
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If ObjectExists("AccessByUserID", "Trigger") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update6_AccessByUserID
                    DataHandler.ExecuteNonQuery()

                    If ObjectExists("AccessByUserIDTemplate", "Trigger") Then
                        DataHandler.CommandType = CommandType.Text
                        DataHandler.CommandText = ScriptStrings.Update6_AccessByUserIDTemplate
                        Dim ret As Integer = DataHandler.ExecuteNonQuery
                    End If
                End If

                ' TerminalUsersView_GetListTable is only considered when
                ' TerminalsView_GetListTable exists; Update5 creates the user variant when it is
                ' missing.
                If ObjectExists("TerminalsView_GetListTable", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update6_GetListTable
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    If ObjectExists("TerminalUsersView_GetListTable", "Procedure") Then
                        DataHandler.CommandType = CommandType.Text
                        DataHandler.CommandText = ScriptStrings.Update6_GetListTableUser
                        DataHandler.ExecuteNonQuery()
                    End If
                End If

                Success = True
            Catch ex As Exception
                Connection.LogException(ex)
                ErrorMessage = ex.Message
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            If Not Success Then
                Throw New Exception("Can't create terminal server user table: " & ErrorMessage)
            Else
                ' Stores 7, read back as 6 for Update7's test.
                UpdateCompVersion(CompID, 6)
            End If
            Return Success
        End Function


        ''' <summary>
        ''' Creates TerminalUsersView_GetListTable and runs Update5_GetListUser right after it, both
        ''' only when that procedure is absent, so a database that has it records version 5 with no
        ''' scripts run.
        ''' </summary>
        Private Shared Function Update5() As Boolean
            Dim Success As Boolean = False
            Dim ErrorMessage As String = ""

            Dim DataHandler As New DataHandler
            Try
                If Not ObjectExists("TerminalUsersView_GetListTable", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update5_GetListTableUser
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update5_GetListUser
                    DataHandler.ExecuteNonQuery()
                End If

                Success = True
            Catch ex As Exception
                Connection.LogException(ex)
                ErrorMessage = ex.Message
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            If Not Success Then
                Throw New Exception("Can't create terminal server user table: " & ErrorMessage)
            Else
                ' Stores 6; UpdateSQL reads 5 and runs Update6.
                UpdateCompVersion(CompID, 5)
            End If
            Return Success
        End Function

        ''' <summary>
        ''' Runs the field script when TerminalAllowServerUser lacks OrgaID, creates
        ''' TerminalUser_AllowUserImage in two scripts when absent, and runs scripts for existing
        ''' TerminalAllowServerUser procedures and AccessByUserID triggers.
        ''' </summary>
        Private Shared Function Update4() As Boolean
            Dim Success As Boolean = False
            Dim ErrorMessage As String = ""

            Dim DataHandler As New DataHandler
            Try
                If Not FieldExists("TerminalAllowServerUser", "OrgaID") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update4_AllowUserFields
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If Not ObjectExists("TerminalUser_AllowUserImage", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update4_AllowUserImageProc1
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    ' Second script under the same absence check, so both image procedure scripts
                    ' run on the same pass or neither does.
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update4_AllowUserImageProc2
                    DataHandler.ExecuteNonQuery()
                End If

                If ObjectExists("TerminalAllowServerUser_Insert", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update4_TerminalAllowServerUser_Insert
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If ObjectExists("TerminalAllowServerUser_Update", "Procedure") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update4_TerminalAllowServerUser_Update
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                End If

                If ObjectExists("AccessByUserID", "Trigger") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update4_AccessByUserID
                    DataHandler.ExecuteNonQuery()

                    If ObjectExists("AccessByUserIDTemplate", "Trigger") Then
                        DataHandler.CommandType = CommandType.Text
                        DataHandler.CommandText = ScriptStrings.Update4_AccessByUserIDTemplate
                        Dim ret As Integer = DataHandler.ExecuteNonQuery
                    End If
                End If

                Success = True
            Catch ex As Exception
                Connection.LogException(ex)
                ErrorMessage = ex.Message
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            If Success = True Then
                ' Stores 5, read back as 4 for Update5's test.
                UpdateCompVersion(CompID, 4)
            Else
                Throw New Exception("Can't create terminal server user table: " & ErrorMessage)
            End If
            Return Success
        End Function


        ''' <summary>
        ''' Runs its single script only when the AccessByUserID trigger is absent; both branches set
        ''' Success, so the step fails only if that script throws. ObjectExists answers False after
        ''' a query error too, which also leads to the script.
        ''' </summary>
        Private Shared Function Update3() As Boolean
            Dim Success As Boolean = False
            Dim ErrorMessage As String = ""
            Dim DataHandler As New DataHandler

            Try
                'Has Table UserViewSoftware allready the new column Terminal?
                If Not ObjectExists("AccessByUserID", "Trigger") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update3_ReportViewSoftwarePerUser
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    Success = True
                Else
                    Success = True
                End If
            Catch ex As Exception
                Connection.LogException(ex)
                ErrorMessage = ex.Message
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            If Success Then
                ' Stores 4; UpdateSQL reads 3 and runs Update4.
                UpdateCompVersion(CompID, 3)
            Else
                Throw New Exception("Can't create terminal server user table: " & ErrorMessage)
            End If


            Return Success
        End Function


        ''' <summary>
        ''' Runs the flag scripts when TerminalAllowServerUser lacks Icon, creates TerminalCom when
        ''' missing, then checks the table again and creates any missing TerminalCom procedures. If
        ''' the second check still finds no table, Success stays False with its own message, so the
        ''' step throws and version 2 is not recorded.
        ''' </summary>
        Private Shared Function Update2() As Boolean
            Dim Success As Boolean = False
            Dim ErrorMessage As String = ""

            Dim DataHandler As New DataHandler
            Try
                If Not FieldExists("TerminalAllowServerUser", "Icon") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update2_TermFlags
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    ' The insert, update and view scripts reuse the CommandType set for the first
                    ' script, all under the one Icon check.
                    DataHandler.CommandText = ScriptStrings.Update2_TermFlags_Insert
                    DataHandler.ExecuteNonQuery()

                    DataHandler.CommandText = ScriptStrings.Update2_TermFlags_Update
                    ret = DataHandler.ExecuteNonQuery

                    DataHandler.CommandText = ScriptStrings.Update2_TermFlagsView
                    DataHandler.ExecuteNonQuery()
                End If

                'Create Table TerminalCom if missing
                If Not ObjectExists("TerminalCom", "Table") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.Update2_Table
                    Dim ret As Integer = DataHandler.ExecuteNonQuery
                    ' Empties the DataHandler's parameter list before the later scripts reuse it.
                    DataHandler.Prarameter.Clear()
                End If

                'Is Table TerminalCom there?
                If ObjectExists("TerminalCom", "Table") Then
                    'Table Exists, update
                    If Not ObjectExists("TerminalCom_Update", "Procedure") Then
                        DataHandler.CommandType = CommandType.Text
                        DataHandler.CommandText = ScriptStrings.Update2_TerminalCom_Update
                        DataHandler.ExecuteNonQuery()
                    End If
                    If Not ObjectExists("TerminalCom_Delete", "Procedure") Then
                        DataHandler.CommandType = CommandType.Text
                        DataHandler.CommandText = ScriptStrings.Update2_TerminalCom_Delete
                        DataHandler.ExecuteNonQuery()
                    End If
                    If Not ObjectExists("TerminalCom_Insert", "Procedure") Then
                        DataHandler.CommandType = CommandType.Text
                        DataHandler.CommandText = ScriptStrings.Update2_TerminalCom_Insert
                        DataHandler.ExecuteNonQuery()
                    End If

                    'Is last record Procedure there?
                    If Not ObjectExists("TerminalCom_Load", "Procedure") Then
                        DataHandler.CommandType = CommandType.Text
                        DataHandler.CommandText = ScriptStrings.Update2_TerminalCom_Load
                        DataHandler.ExecuteNonQuery()
                    End If

                    Success = True
                Else
                    ErrorMessage = "Table TerminalCom does not exist!"
                End If
            Catch ex As Exception
                Connection.LogException(ex)
                ErrorMessage = ex.Message
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            If Not Success Then
                Throw New Exception("Can't create terminal server user table: " & ErrorMessage)
            Else
                ' Stores 3, read back as 2 for Update3's test.
                UpdateCompVersion(CompID, 2)
            End If

            Return Success
        End Function

        ''' <summary>
        ''' Requires both the TerminalServer table and the AccessByUserID trigger; when either is
        ''' missing it sets a message instead of Success and throws, so UpdateSQL stops at version 0
        ''' on every run until both exist.
        ''' </summary>
        Private Shared Function Update1() As Boolean
            Dim Success As Boolean = False
            Dim ErrorMessage As String = ""
            Dim DataHandler As New DataHandler

            Try
                'Is Table TerminalServer there?
                If ObjectExists("TerminalServer", "Table") Then
                    'Yes, update table
                    DataHandler.CommandType = CommandType.Text
                    ' No existence check of its own, and it runs before the trigger check, so it
                    ' executes even on an attempt that then fails for a missing AccessByUserID.
                    DataHandler.CommandText = ScriptStrings.Update1_TermSrvIconStore
                    Dim ret As Integer = DataHandler.ExecuteNonQuery

                    If ObjectExists("AccessByUserID", "Trigger") Then
                        DataHandler.CommandType = CommandType.Text
                        DataHandler.CommandText = ScriptStrings.Update1_View1
                        ret = DataHandler.ExecuteNonQuery

                        If ObjectExists("AccessByUserIDTemplate", "Trigger") Then
                            DataHandler.CommandType = CommandType.Text
                            DataHandler.CommandText = ScriptStrings.Update1_View2
                            ret = DataHandler.ExecuteNonQuery
                        End If

                        ' Procedure creation sits inside the trigger block, so it depends on
                        ' AccessByUserID existing, not only on the procedure being absent.
                        If Not ObjectExists("TerminalServerTypeIcon_GetList", "Procedure") Then
                            DataHandler.CommandType = CommandType.Text
                            DataHandler.CommandText = ScriptStrings.Update1_Procedure3
                            ret = DataHandler.ExecuteNonQuery
                        End If

                        If Not ObjectExists("SetTerminalServerTypeIcon", "Procedure") Then
                            DataHandler.CommandType = CommandType.Text
                            DataHandler.CommandText = ScriptStrings.Update1_Procedure4
                            DataHandler.ExecuteNonQuery()
                        End If

                        Success = True
                    Else
                        ErrorMessage = "Trigger AccessByUserID does not exist!"
                    End If
                Else
                    ErrorMessage = "Table TerminalServer does not exist!"
                End If
            Catch ex As Exception
                Connection.LogException(ex)
                ErrorMessage = ex.Message
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            If Not Success Then
                Throw New Exception("Can't create terminal server user table: " & ErrorMessage)
            Else
                ' Stores 2; UpdateSQL reads 1 and runs Update2 in the same pass.
                UpdateCompVersion(CompID, 1)
            End If
            Return Success

        End Function

        ''' <summary>
        ''' Creates the System table and seeds it via FillSystemTable only when the table is absent;
        ''' returns True when the table already existed or both scripts succeeded, and False after
        ''' logging any error.
        ''' </summary>
        Private Shared Function CreateSystemTable() As Boolean
            Dim DataHandler As New DataHandler
            Dim Success As Boolean = False

            Try
                If Not ObjectExists("System", "Table") Then
                    DataHandler.CommandType = CommandType.Text
                    DataHandler.CommandText = ScriptStrings.CreateSystemTable
                    DataHandler.ExecuteNonQuery()

                    ' String.Format puts CompID in as argument 0 of the FillSystemTable text, so
                    ' the seeded row is created for this component.
                    DataHandler.CommandText = String.Format(ScriptStrings.FillSystemTable, CompID)
                    Dim ret As Integer = DataHandler.ExecuteNonQuery()
                End If
                ' Set whether or not the table had to be created, since RunUpdate only needs to
                ' know the table is there now.
                Success = True
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            Return Success
        End Function

        ''' <summary>
        ''' Runs DropSystemTable with no existence check; UpdateSQL calls it only after a version
        ''' read reported the table missing, and recreates it straight after.
        ''' </summary>
        Private Shared Function DropSystemTable() As Boolean
            Dim DataHandler As New DataHandler
            Dim Success As Boolean = False

            Try
                DataHandler.CommandType = CommandType.Text
                DataHandler.CommandText = ScriptStrings.DropSystemTable
                DataHandler.ExecuteNonQuery()
                Success = True
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            Return Success
        End Function

        ''' <summary>
        ''' Reads the stored version for CompID and returns it minus one, mirroring
        ''' UpdateCompVersion, which stores its argument plus one: a stored 5 returns 4. Returns -5
        ''' when the query fails with the missing System table message, so UpdateSQL rebuilds the
        ''' table, and -1 after logging any other failure, which matches no rung.
        ''' </summary>
        Public Shared Function GetCompVersion(ByVal CompID As String) As Integer
            Dim DataHandler As New DataHandler
            Dim OldVersion As Integer = -1

            Try
                DataHandler.CommandType = CommandType.Text
                DataHandler.CommandText = ScriptStrings.GetCompVersion
                ' The COMPID parameter is the Guid built from the CompID string.
                DataHandler.Prarameter.Add("COMPID", New System.Guid(CompID))
                ' CInt converts the scalar before the decrement; an exception here skips the
                ' subtraction and leaves -1.
                OldVersion = CInt(DataHandler.ExecuteScalar)
                OldVersion = OldVersion - 1
            Catch ex As SqlException
                ' Matches on the message text; any other SqlException is logged and leaves -1.
                If ex.Message.IndexOf("Invalid object name 'System'.") >= 0 Then
                    'If it is the first fime thar update is runing then create system table
                    OldVersion = -5 '"Create_System"
                Else
                    Connection.LogException(ex)
                End If
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try
            Return OldVersion
        End Function

        ''' <summary>
        ''' Writes VersionID + 1 for CompID, the inverse of GetCompVersion's minus one; after
        ''' Update16 the stored value is 17. Returns False after logging on failure, but the steps
        ''' ignore the result and UpdateSQL's re-read is what notices it.
        ''' </summary>
        Public Shared Function UpdateCompVersion(ByVal CompID As String, ByVal VersionID As Integer) As Boolean
            Dim DataHandler As New DataHandler
            Dim Success As Boolean = False

            Try
                DataHandler.CommandType = CommandType.Text
                DataHandler.CommandText = ScriptStrings.UpdateCompVersion
                ' The plus one here and the minus one in GetCompVersion must change together, or
                ' every read would be off by one and the ladder would skip or repeat a step.
                DataHandler.Prarameter.Add("VERSION", VersionID + 1)
                DataHandler.Prarameter.Add("COMPID", New System.Guid(CompID))
                DataHandler.ExecuteNonQuery()
                Success = True
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            Return Success
        End Function

        ''' <summary>
        ''' Builds the OBJECTPROPERTY name by prefixing Is, so Table, Procedure and Trigger become
        ''' IsTable, IsProcedure and IsTrigger, and counts sysobjects rows whose id is the object_id
        ''' of the name with that property set. A query error is logged and reported as False, the
        ''' same answer as a missing object.
        ''' </summary>
        Public Shared Function ObjectExists(ByVal ObjectName As String, ByVal ObjectType As String) As Boolean
            Dim DataHandler As New DataHandler
            Dim Exist As Boolean = False

            Try
                DataHandler.CommandType = CommandType.Text
                DataHandler.CommandText = "SELECT COUNT(*) FROM sysobjects WHERE id = object_id(@OBJECTNAME) AND OBJECTPROPERTY(id, @OBJECTPROPERTY) = 1"
                DataHandler.Prarameter.Add("OBJECTNAME", ObjectName)
                DataHandler.Prarameter.Add("OBJECTPROPERTY", "Is" & ObjectType)
                ' A positive count means present; object_id yields NULL for an unknown name, so
                ' the count is 0.
                If DataHandler.ExecuteScalar > 0 Then Exist = True
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            Return Exist
        End Function

        ''' <summary>
        ''' Counts syscolumns rows for the table's object_id and the given column name. An unknown
        ''' table gives object_id NULL and a count of 0, so a missing table reads the same as a
        ''' missing column, as does a logged query error.
        ''' </summary>
        Public Shared Function FieldExists(ByVal TableName As String, ByVal FieldName As String) As Boolean
            Dim DataHandler As New DataHandler
            Dim Exist As Boolean = False

            Try
                DataHandler.CommandType = CommandType.Text
                DataHandler.CommandText = "SELECT COUNT(*) FROM syscolumns WHERE id = object_id(@TABLENAME) AND name = @COLUMNNAME"
                DataHandler.Prarameter.Add("TABLENAME", TableName)
                DataHandler.Prarameter.Add("COLUMNNAME", FieldName)

                If DataHandler.ExecuteScalar > 0 Then Exist = True
            Catch ex As Exception
                Connection.LogException(ex)
            Finally
                DataHandler.Dispose()
                DataHandler = Nothing
            End Try

            Return Exist
        End Function

    End Class
End Namespace
