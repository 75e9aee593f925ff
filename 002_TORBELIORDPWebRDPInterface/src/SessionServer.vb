' Keeps a process-wide registry of SessionItem objects keyed by ASP session ID string, shared
' across requests through shared members and guarded by locking the dictionary. Sessions are
' created on demand, fetched by GetItem (which marks them as accessed), and removed either
' explicitly or by the sweep in DeleteOldSession, which drops any session idle for over 12 hours.
' Each removal path disposes the SessionItem, which in turn disposes its service objects.
Imports System.Collections.Generic
Imports TORBELIO.RDPWeb.RDPInterface.Session

Friend Class SessionServer
    Private Shared _SessionList As Dictionary(Of String, SessionItem)
    Private Shared _IsInit As Boolean = False

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' The shared constructor runs before any shared member is used, so _SessionList is never
    ''' Nothing when it is locked.
    ''' </summary>
    Shared Sub New()
        _SessionList = New Dictionary(Of String, SessionItem)
    End Sub

    Public Shared ReadOnly Property TermSettings As TORBELIO.Terminal.TerminalData.TermSettings
        Get
            Return WebGlobalASA.SettingsTerm
        End Get
    End Property


    ''' <summary>
    ''' Repeats until a new Guid whose "N" form is not already a key; Continue Do leaves the
    ''' SyncLock before looping. The ID is not reserved, so it is only held once CreateNewSession
    ''' adds it.
    ''' </summary>
    Public Shared Function NewSessionID() As Guid

        Dim tmp As Guid = Guid.Empty
        Do
            tmp = Guid.NewGuid
            SyncLock (_SessionList)
                If _SessionList.ContainsKey(tmp.ToString("N")) = True Then
                    Continue Do
                End If
            End SyncLock
            Exit Do
        Loop
        Return tmp
    End Function

    ''' <summary>
    ''' After removing the given session, this also sweeps out idle ones; an empty ID skips straight
    ''' to the sweep.
    ''' </summary>
    Public Shared Sub DeleteSession(ByVal ASPSessionID As String)
        If String.IsNullOrEmpty(ASPSessionID) = False Then
            SyncLock (_SessionList)
                If _SessionList.ContainsKey(ASPSessionID) Then
                    _SessionList(ASPSessionID).Dispose()
                    _SessionList.Remove(ASPSessionID)
                End If
            End SyncLock
        End If
        DeleteOldSession()

    End Sub

    ''' <summary>
    ''' Keys are collected first and removed afterwards because a Dictionary cannot be changed while
    ''' its Keys are enumerated. Example: LastAccess 08:00 and now 20:30 gives 12.5 hours, so that
    ''' session goes, while one idle exactly 12 hours stays.
    ''' </summary>
    Public Shared Sub DeleteOldSession()
        SyncLock (_SessionList)
            If _SessionList.Count > 0 Then
                Dim DeleteList As New List(Of String)
                For Each tmpKey In _SessionList.Keys
                    With _SessionList(tmpKey)
                        Dim tmp As TimeSpan = Date.Now.Subtract(.LastAccess)
                        If tmp.TotalHours > 12 Then
                            DeleteList.Add(tmpKey)
                        End If
                    End With
                Next
                If DeleteList.Count > 0 Then
                    For Each tmpDelitem In DeleteList
                        _SessionList(tmpDelitem).Dispose()
                        _SessionList.Remove(tmpDelitem)
                    Next
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Disposes and drops every session, leaving the registry empty but still usable.
    ''' </summary>
    Public Shared Sub Dispose()
        _IsInit = False
        SyncLock (_SessionList)

            For Each tmp In _SessionList.Values
                tmp.Dispose()
            Next
            _SessionList.Clear()
        End SyncLock
    End Sub

    Public Shared Function CreateNewSession() As SessionItem
        Return CreateNewSession((Guid.NewGuid).ToString("N"))
    End Function

    ''' <summary>
    ''' Get-or-create under one lock: an existing ID returns its SessionItem without touching
    ''' LastAccess, and an empty ID returns Nothing.
    ''' </summary>
    Public Shared Function CreateNewSession(ByVal NewASPSessionID As String) As SessionItem
        If String.IsNullOrEmpty(NewASPSessionID) = False Then
            SyncLock (_SessionList)

                If _SessionList.ContainsKey(NewASPSessionID) = True Then
                    Return _SessionList(NewASPSessionID)
                End If
                Dim tmpNewSession As New SessionItem(NewASPSessionID)
                _SessionList.Add(tmpNewSession.ASPSessionID, tmpNewSession)
                Return tmpNewSession
            End SyncLock
        End If
        Return Nothing
    End Function

    Public Shared Function Contains(ByVal ASPSessionID As String) As Boolean
        If String.IsNullOrEmpty(ASPSessionID) = False Then
            SyncLock (_SessionList)
                Return _SessionList.ContainsKey(ASPSessionID)
            End SyncLock
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only this lookup and SetItem refresh LastAccess, so sessions checked through Contains alone
    ''' still age toward the 12-hour sweep.
    ''' </summary>
    Public Shared Function GetItem(ByVal NewASPSessionID As String) As SessionItem
        If String.IsNullOrEmpty(NewASPSessionID) = False Then
            SyncLock (_SessionList)
                If _SessionList.ContainsKey(NewASPSessionID) = True Then
                    _SessionList(NewASPSessionID).LastAccess = Date.Now
                    Return _SessionList(NewASPSessionID)
                End If
            End SyncLock
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Replaces only an already registered ID; an unknown session is ignored rather than added.
    ''' </summary>
    Friend Shared Sub SetItem(ByVal SessionObj As SessionItem)
        If SessionObj Is Nothing = False Then
            SyncLock _SessionList
                If _SessionList.ContainsKey(SessionObj.ASPSessionID) Then
                    _SessionList(SessionObj.ASPSessionID) = SessionObj
                    _SessionList(SessionObj.ASPSessionID).LastAccess = Date.Now
                End If
            End SyncLock

        End If

    End Sub

End Class
