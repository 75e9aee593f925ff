' Represents one pooled logon account tied to a terminal server and moves it between memory and
' the database through stored procedures run by DataHandler. Every shared function follows one
' pattern: create a handler, set the procedure name and parameters, execute, log any exception
' through Connection.LogException and dispose the handler in Finally. Callers therefore see
' failures only as Nothing, an empty or short collection, zero or False. Row-returning calls build
' instances with the DataRow constructor and gather them in a TerminalUserPoolCollection. The
' IsNewDatabaseObject flag ties construction to Save, which uses it to choose between the add and
' update procedures.
Option Explicit On 
Option Strict On
Imports TelviZo.DataAccess.DatabaseAccess
Imports TelviZo.Common
Imports App.Scripts

Namespace TORBELIO.Terminal.TerminalData
    Public Class TerminalUserPool
        ''' <summary>
        ''' True for objects made with the parameterless constructor. The DataRow constructor and a
        ''' completed Save clear it, and Save reads it to pick the add or update procedure.
        ''' </summary>
        Private mblnNewDatabaseObject As Boolean = True
        Private mintID As Integer = 0
        Private mintServerID As Integer = 0
        Private mstrLogonUser As String = ""
        Private mstrLogonDomain As String = ""
        Private mstrLogonPWD As String = ""
        Private mintCounter As Integer = 0
        ''' <summary>
        ''' Default last-use time for an object not loaded from a row. Save sends it unchanged, so a
        ''' new record gets this value unless LastUse is set first.
        ''' </summary>
        Private mdtmLastUse As DateTime = New DateTime(1970, 1, 1)
        Private mFlags As TerminalUserPoolFlags = TerminalUserPoolFlags.None
        Private mUsedByUser As Integer = 0
        ''' <summary>
        ''' Guid.Empty is the value held while no session is assigned.
        ''' </summary>
        Private mSessionID As Guid = Guid.Empty

        ''' <summary>
        ''' Only None is defined, so any other value read from the flags column keeps its raw
        ''' integer bits after the cast. The Flags attribute lets such bits be combined and tested.
        ''' </summary>
        <Flags()> Public Enum TerminalUserPoolFlags
            None = 0
        End Enum

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Fills every field from one row of the pool table and marks the object as already stored.
        ''' All columns except the session ID are cast directly, so a DBNull in any of them throws
        ''' InvalidCastException and no object is produced.
        ''' </summary>
        Public Sub New(ByVal reader As DataRow)
            MyBase.New()

            mintID = CType(reader(TERMINALUSERPOOL_Fields.INTERMINALUSERPOOLID_FLD), Integer)
            mintServerID = CType(reader(TERMINALUSERPOOL_Fields.INTERMINALSERVERID_FLD), Integer)
            mstrLogonUser = CType(reader(TERMINALUSERPOOL_Fields.STRLOGONUSER_FLD), String)
            mstrLogonDomain = CType(reader(TERMINALUSERPOOL_Fields.STRLOGONDOMAIN_FLD), String)
            mstrLogonPWD = CType(reader(TERMINALUSERPOOL_Fields.STRLOGONPWD_FLD), String)
            mintCounter = CType(reader(TERMINALUSERPOOL_Fields.INTERMINALUSERPOOLCOUNTER_FLD), Integer)
            mdtmLastUse = CType(reader(TERMINALUSERPOOL_Fields.DTMLASTUSE_FLD), DateTime)
            mFlags = CType(reader(TERMINALUSERPOOL_Fields.INFLAGS_FLD), TerminalUserPoolFlags)
            mUsedByUser = CType(reader(TERMINALUSERPOOL_Fields.INUSEDBYUSER_FLD), Integer)

            Dim sessionValue As Object = reader(TERMINALUSERPOOL_Fields.STRSESSIONID_FLD)
            ' Nothing assigned to a Guid is Guid.Empty, so a null or missing session becomes the
            ' empty GUID rather than an error.
            mSessionID = If(sessionValue Is Nothing OrElse IsDBNull(sessionValue),
                            Nothing, CType(sessionValue, Guid))

            ' Marks the object as existing, so Save sends @ID and calls the update procedure
            ' instead of the add procedure.
            mblnNewDatabaseObject = False
        End Sub

        'Retrieve the object from the database
        Public Shared Function Create(ByVal iD As Integer) As TerminalUserPool
            ' Stays Nothing when the lookup returns no row or throws, so callers must test the
            ' result.
            Dim Result As TerminalUserPool = Nothing
            Dim dsData As DataTable = Nothing

            With New DataHandler
                Try
                    .CommandText = TERMINALUSERPOOL_SPName.GetByID
                    .Prarameter.Add("@ID", iD)

                    dsData = .ExecuteReader()

                    If Not dsData Is Nothing Then
                        If dsData.Rows.Count > 0 Then
                            ' Only the first row is used if the procedure returns several.
                            Result = New TerminalUserPool(dsData.Rows(0))
                        End If
                    End If

                Catch ex As Exception
                    Connection.LogException(ex)
                Finally
                    .Dispose()
                End Try
            End With

            Return Result
        End Function

        ''' <summary>
        ''' Returns the count reported by ExecuteNonQuery. On an exception it logs, Finally disposes
        ''' the handler, and control falls through to return 0, so 0 means either nothing was
        ''' deleted or the call failed.
        ''' </summary>
        Public Shared Function Delete(ByVal iD As Integer) As Integer
            With New DataHandler
                Try
                    .CommandText = TERMINALUSERPOOL_SPName.Delete
                    .Prarameter.Add("@ID", iD)
                    ' A Return inside Try still runs the Finally block, so the handler is disposed
                    ' after the count is taken.
                    Return .ExecuteNonQuery
                Catch ex As Exception
                    Connection.LogException(ex)
                Finally
                    .Dispose()
                End Try
            End With

            Return 0
        End Function

        Public Shared Function GetList() As TerminalUserPoolCollection
            ' Created before the query, so the caller always gets a collection. It is empty when
            ' no rows come back or the query throws, and it holds the rows added so far if a row
            ' fails to convert partway through the loop.
            Dim Result As New TerminalUserPoolCollection()
            Dim dsData As DataTable = Nothing

            With New DataHandler
                Try
                    .CommandText = TERMINALUSERPOOL_SPName.GetList
                    dsData = .ExecuteReader()

                    If Not dsData Is Nothing Then
                        If dsData.Rows.Count > 0 Then
                            For Each row As DataRow In dsData.Rows
                                Result.Add(New TerminalUserPool(row))
                            Next
                        End If
                    End If

                Catch ex As Exception
                    Connection.LogException(ex)
                Finally
                    .Dispose()
                End Try
            End With

            Return Result
        End Function

        Public Shared Function GetListByServer(SrvID As Integer) As TerminalUserPoolCollection
            Dim Result As New TerminalUserPoolCollection()
            Dim dsData As DataTable = Nothing

            With New DataHandler
                Try
                    .CommandText = TERMINALUSERPOOL_SPName.GetListByServer
                    .Prarameter.Add("@SrvID", SrvID)
                    dsData = .ExecuteReader()

                    If Not dsData Is Nothing Then
                        If dsData.Rows.Count > 0 Then
                            For Each row As DataRow In dsData.Rows
                                Dim index = Result.Add(New TerminalUserPool(row))
                            Next
                        End If
                    End If

                Catch ex As Exception
                    Connection.LogException(ex)
                Finally
                    .Dispose()
                End Try
            End With

            Return Result
        End Function

        ''' <summary>
        ''' Reports only whether the call completed. It returns True once ExecuteNonQuery returns,
        ''' whatever the number of affected rows, and False only when an exception was logged. The
        ''' lock and unlock functions below share this contract.
        ''' </summary>
        Public Shared Function UnlockBySessionID(ByVal SessionID As Guid) As Boolean

            With New DataHandler
                Try
                    .CommandText = TERMINALUSERPOOL_SPName.UnlockBySessionID
                    .Prarameter.Add("@strSessionID", SessionID)
                    Dim Rowcount = .ExecuteNonQuery()
                    Return True
                Catch ex As Exception
                    Connection.LogException(ex)
                Finally
                    .Dispose()
                End Try
            End With

            Return False
        End Function

        ''' <summary>
        ''' Same contract as UnlockBySessionID, running the update-lock procedure for the given
        ''' session GUID.
        ''' </summary>
        Public Shared Function UpdateLockBySessionID(ByVal SessionID As Guid) As Boolean

            With New DataHandler
                Try
                    .CommandText = TERMINALUSERPOOL_SPName.UpdateLockBySessionID
                    .Prarameter.Add("@strSessionID", SessionID)
                    Dim Rowcount = .ExecuteNonQuery()
                    Return True
                Catch ex As Exception
                    Connection.LogException(ex)
                Finally
                    .Dispose()
                End Try
            End With

            Return False
        End Function

        ''' <summary>
        ''' Same pattern keyed by the record ID rather than a session. True does not mean any row
        ''' matched.
        ''' </summary>
        Public Shared Function UnlockByID(ByVal ID As Integer) As Boolean

            With New DataHandler
                Try
                    .CommandText = TERMINALUSERPOOL_SPName.UnlockByID
                    .Prarameter.Add("@ID", ID)
                    Dim Rowcount = .ExecuteNonQuery()
                    Return True
                Catch ex As Exception
                    Connection.LogException(ex)
                Finally
                    .Dispose()
                End Try
            End With

            Return False
        End Function

        ''' <summary>
        ''' Runs the Checklock procedure with a server ID and a pool timeout passed through
        ''' unchanged. The result carries nothing from the procedure, only whether it threw.
        ''' </summary>
        Public Shared Function ChecklockByServer(ByVal SrvID As Integer, ByVal PooltimeOut As Integer) As Boolean

            With New DataHandler
                Try
                    .CommandText = TERMINALUSERPOOL_SPName.Checklock
                    .Prarameter.Add("@SrvID", SrvID)
                    .Prarameter.Add("@PooltimeOut", PooltimeOut)
                    Dim Rowcount = .ExecuteNonQuery()
                    Return True
                Catch ex As Exception
                    Connection.LogException(ex)
                Finally
                    .Dispose()
                End Try
            End With

            Return False
        End Function

        ''' <summary>
        ''' Unlock for a whole server ID, with the same True-on-completion, False-on-exception
        ''' result.
        ''' </summary>
        Public Shared Function UnlockByServer(ByVal SrvID As Integer) As Boolean

            With New DataHandler
                Try
                    .CommandText = TERMINALUSERPOOL_SPName.Unlock
                    .Prarameter.Add("@SrvID", SrvID)
                    Dim Rowcount = .ExecuteNonQuery()
                    Return True
                Catch ex As Exception
                    Connection.LogException(ex)
                Finally
                    .Dispose()
                End Try
            End With

            Return False
        End Function

        ''' <summary>
        ''' Returns the rows from the locked unused-list procedure for a server and timeout. Like
        ''' GetList, it is empty on error.
        ''' </summary>
        Public Shared Function GetUnUsedListByServerLocked(ByVal SrvID As Integer, ByVal PooltimeOut As Integer) As TerminalUserPoolCollection
            Dim Result As New TerminalUserPoolCollection()
            Dim dsData As DataTable = Nothing

            With New DataHandler
                Try
                    .CommandText = TERMINALUSERPOOL_SPName.GetUnUsedListByServerLocked
                    .Prarameter.Add("@SrvID", SrvID)
                    .Prarameter.Add("@PooltimeOut", PooltimeOut)
                    dsData = .ExecuteReader()

                    If Not dsData Is Nothing Then
                        If dsData.Rows.Count > 0 Then
                            For Each row As DataRow In dsData.Rows
                                Dim index = Result.Add(New TerminalUserPool(row))
                            Next
                        End If
                    End If

                Catch ex As Exception
                    Connection.LogException(ex)
                Finally
                    .Dispose()
                End Try
            End With

            Return Result
        End Function

        ''' <summary>
        ''' Passes server, user and session together. An empty or short collection can mean either
        ''' no matching rows or a logged failure.
        ''' </summary>
        Public Shared Function GetUsedListByServerUserIDSessionID(ByVal SrvID As Integer,
                                                                  ByVal UserID As Integer,
                                                                  ByVal SessionID As Guid) As TerminalUserPoolCollection
            Dim Result As New TerminalUserPoolCollection()
            Dim dsData As DataTable = Nothing

            With New DataHandler
                Try
                    .CommandText = TERMINALUSERPOOL_SPName.GetUsedListByServerUserIDSessionID
                    .Prarameter.Add("@SrvID", SrvID)
                    .Prarameter.Add("@UserID", UserID)
                    .Prarameter.Add("@strSessionID", SessionID)
                    dsData = .ExecuteReader()

                    If Not dsData Is Nothing Then
                        If dsData.Rows.Count > 0 Then
                            For Each row As DataRow In dsData.Rows
                                Dim index = Result.Add(New TerminalUserPool(row))
                            Next
                        End If
                    End If

                Catch ex As Exception
                    Connection.LogException(ex)
                Finally
                    .Dispose()
                End Try
            End With

            Return Result
        End Function

        ''' <summary>
        ''' Server-only form of the unused list, without the timeout parameter.
        ''' </summary>
        Public Shared Function GetUnUsedListByServer(ByVal SrvID As Integer) As TerminalUserPoolCollection
            Dim Result As New TerminalUserPoolCollection()
            Dim dsData As DataTable = Nothing

            With New DataHandler
                Try
                    .CommandText = TERMINALUSERPOOL_SPName.GetUnUsedListByServer
                    .Prarameter.Add("@SrvID", SrvID)
                    dsData = .ExecuteReader()

                    If Not dsData Is Nothing Then
                        If dsData.Rows.Count > 0 Then
                            For Each row As DataRow In dsData.Rows
                                Dim index = Result.Add(New TerminalUserPool(row))
                            Next
                        End If
                    End If

                Catch ex As Exception
                    Connection.LogException(ex)
                Finally
                    .Dispose()
                End Try
            End With

            Return Result
        End Function

        'increments the pool counter
        Public Sub IncrementCounter()
            ' Wraps before Integer.MaxValue is reached. From MaxValue - 1 the temporary equals
            ' MaxValue, so the counter resets to 0 and then becomes 1, and the stored value cycles
            ' from 1 to MaxValue - 1. This only changes memory; Save must be called to persist it.
            Dim intTemp As Integer = mintCounter + 1
            If intTemp = Integer.MaxValue Then
                mintCounter = 0
            End If
            mintCounter += 1
        End Sub

        'Save the object to the database
        Public Overridable Sub Save()
            Dim dsData As DataTable = Nothing

            With New DataHandler
                Try
                    'Execute StoreProcedure to Save object to database
                    If IsNewDatabaseObject Then
                        .CommandText = TERMINALUSERPOOL_SPName.Add
                    Else
                        .Prarameter.Add("@ID", ID)
                        .CommandText = TERMINALUSERPOOL_SPName.Update
                    End If

                    .Prarameter.Add("@SrvID", ServerID)
                    .Prarameter.Add("@LogonUser", LogonUser)
                    .Prarameter.Add("@LogonDomain", LogonDomain)
                    ' The password goes out as the stored field value, not through the Password
                    ' property.
                    .Prarameter.Add("@LogonPwd", LogonPassword)
                    .Prarameter.Add("@Counter", Counter)
                    .Prarameter.Add("@LastUse", mdtmLastUse)
                    .Prarameter.Add("@Flags", CInt(mFlags))
                    .Prarameter.Add("@UsedByUser", mUsedByUser)
                    .Prarameter.Add("@strSessionID", mSessionID)

                    dsData = .ExecuteReader()

                    ' If the procedure returns a row, its ID column replaces mintID, which gives a
                    ' newly added record its database ID. With no row, the current ID is kept.
                    If Not dsData Is Nothing Then
                        If dsData.Rows.Count > 0 Then
                            mintID = Convert.ToInt32(dsData.Rows(0).Item(TERMINALUSERPOOL_Fields.INTERMINALUSERPOOLID_FLD))
                        End If
                    End If

                    ' Cleared even when no row came back, so the next Save runs the update
                    ' procedure. If an exception is thrown before this point, it is logged and the
                    ' object stays new, so a retry calls the add procedure again.
                    IsNewDatabaseObject = False
                Catch ex As Exception
                    Connection.LogException(ex)
                Finally
                    .Dispose()
                End Try
            End With
        End Sub

        Public Overridable Property Counter() As Integer
            Get
                Return mintCounter
            End Get

            Set(ByVal Value As Integer)
                mintCounter = Value
            End Set

        End Property

        ''' <summary>
        ''' Returns the domain through StringCipher.Encrypt on every read, while LogonDomain returns
        ''' the stored text. Password and User follow the same split.
        ''' </summary>
        Public Overridable ReadOnly Property Domain() As String
            Get
                Return StringCipher.Encrypt(mstrLogonDomain)
            End Get
        End Property

        ''' <summary>
        ''' Setting ID on an object that is still new does not change which procedure Save picks,
        ''' since that depends only on IsNewDatabaseObject.
        ''' </summary>
        Public Overridable Property ID() As Integer
            Get
                Return mintID
            End Get

            Set(ByVal Value As Integer)
                mintID = Value
            End Set
        End Property

        Public Overridable Property IsNewDatabaseObject() As Boolean
            Get
                Return mblnNewDatabaseObject
            End Get

            Set(ByVal Value As Boolean)
                mblnNewDatabaseObject = Value
            End Set

        End Property

        Public Overridable Property LogonDomain() As String
            Get
                Return mstrLogonDomain
            End Get

            Set(ByVal Value As String)
                mstrLogonDomain = Value
            End Set

        End Property

        Public Overridable Property LogonPassword() As String
            Get
                Return mstrLogonPWD
            End Get

            Set(ByVal Value As String)
                mstrLogonPWD = Value
            End Set

        End Property

        Public Overridable Property LastUse() As Date
            Get
                Return mdtmLastUse
            End Get

            Set(ByVal Value As Date)
                mdtmLastUse = Value
            End Set

        End Property

        Public Overridable Property UsedByUser() As Integer
            Get
                Return mUsedByUser
            End Get

            Set(ByVal Value As Integer)
                mUsedByUser = Value
            End Set

        End Property

        Public Overridable Property SessionID() As Guid
            Get
                Return mSessionID
            End Get

            Set(ByVal Value As Guid)
                mSessionID = Value
            End Set

        End Property

        Public Overridable Property Flags() As TerminalUserPoolFlags
            Get
                Return mFlags
            End Get

            Set(ByVal Value As TerminalUserPoolFlags)
                mFlags = Value
            End Set

        End Property

        Public Overridable Property LogonUser() As String
            Get
                Return mstrLogonUser
            End Get

            Set(ByVal Value As String)
                mstrLogonUser = Value
            End Set

        End Property

        Public Overridable ReadOnly Property Password() As String
            Get
                Return StringCipher.Encrypt(mstrLogonPWD)
            End Get
        End Property

        Public Overridable Property ServerID() As Integer
            Get
                Return mintServerID
            End Get

            Set(ByVal Value As Integer)
                mintServerID = Value
            End Set

        End Property

        Public Overridable ReadOnly Property User() As String
            Get
                Return StringCipher.Encrypt(mstrLogonUser)
            End Get
        End Property
    End Class
End Namespace
