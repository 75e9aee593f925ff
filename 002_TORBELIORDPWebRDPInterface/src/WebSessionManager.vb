Imports TORBELIO.RDPWeb.RDPInterface.Pages
Imports System.Threading

''' <summary>
''' Store of WebSessionItem objects keyed by ASP.NET session ID. Every access is guarded by a
''' reader/writer lock, and any failure inside is rethrown as "Lock Error".
''' </summary>
Friend Class WebSessionManager
    Implements IDisposable

#Region " IDisposable Support "
    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.

    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposedValue = False Then
            If disposing = True Then
                SessionDispose()
                'SessionDispose: sessionstore.Clear() und Dispose der SessionItems
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode oben in der Überladung
        Dispose(True)
    End Sub
#End Region

    'Private Member-Deklarationen
    Private sessionstore As New System.Collections.Generic.Dictionary(Of String, WebSessionItem)
    ''' <summary>
    ''' Shared while sessionstore is per instance, so all managers in the process serialize on
    ''' this one lock.
    ''' </summary>
    Private Shared rwl As New System.Threading.ReaderWriterLock
    ''' <summary>
    ''' 60000 ms = 60 s. If a lock cannot be had in this time, the acquire call throws, and this
    ''' surfaces as "Lock Error".
    ''' </summary>
    Private Shared timeout_rwlMs As Integer = 60000

    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' Disposes every item, then empties the store, all under the writer lock.
    ''' </summary>
    Friend Sub SessionDispose()
        Try
            rwl.AcquireWriterLock(timeout_rwlMs)
            Try
                'Wenn die SessionItems nicht zuvor dispose wurden, so könnte die .clear() den DfoObjPointer der ActivX Komponente (8 Bytes) im Memory belassen
                Using sr = sessionstore.GetEnumerator
                    While sr.MoveNext
                        sr.Current.Value.Dispose()
                    End While
                End Using
                sessionstore.Clear()
            Finally
                rwl.ReleaseWriterLock()
            End Try
        Catch ex As Exception
            ' Any exception is wrapped, including one from an item's Dispose. The original is
            ' kept as InnerException.
            Throw New Exception("Lock Error", ex)
        End Try
    End Sub

    Friend Function ContainsSession(ByVal SessionID As String) As Boolean
        Try
            rwl.AcquireReaderLock(timeout_rwlMs)
            Try
                Return sessionstore.ContainsKey(SessionID)
            Finally
                rwl.ReleaseReaderLock()
            End Try
        Catch ex As Exception
            Throw New Exception("Lock Error", ex)
        End Try
    End Function

    Friend Sub AddSession(ByVal sSession As WebSessionItem)
        Try
            rwl.AcquireWriterLock(timeout_rwlMs)
            Try
                ' A SessionID already present makes Dictionary.Add throw, which reaches the
                ' caller as "Lock Error".
                sessionstore.Add(sSession.SessionID, sSession)
            Finally
                rwl.ReleaseWriterLock()
            End Try
        Catch ex As Exception
            Throw New Exception("Lock Error", ex)
        End Try
    End Sub

    ''' <summary>
    ''' An unknown SessionID does nothing.
    ''' </summary>
    Friend Sub RemoveSession(ByVal SessionID As String)
        Try
            Dim itemrem As WebSessionItem = Nothing
            rwl.AcquireWriterLock(timeout_rwlMs)
            Try
                If sessionstore.ContainsKey(SessionID) = True Then
                    'Anmerkung: SessionItem.Dispose() MUSS AUSSERHALB des Locks aufgerufen werden, da hier
                    '           u.U. Web-Interop-Funktionen verwendet werden, welcher bei einem Aufruf aus einem Fremdthread fehlschlagen.
                    itemrem = sessionstore(SessionID)
                    sessionstore.Remove(SessionID)
                End If
            Finally
                rwl.ReleaseWriterLock()
            End Try

            If itemrem Is Nothing = False Then
                itemrem.Dispose()
            End If
            itemrem = Nothing

        Catch ex As Exception
            Throw New Exception("Lock Error", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when no item exists for SessionID.
    ''' </summary>
    Friend Function GetSession(RequestURL As System.Uri, ByVal SessionID As String) As IWebSessionItem
        'Gibt bei Nichtvorhandensein des SessionStoreItems Nothing (!) zurück!
        Dim item As WebSessionItem = Nothing
        Try
            rwl.AcquireReaderLock(timeout_rwlMs)
            Try
                If sessionstore.ContainsKey(SessionID) = True Then
                    item = sessionstore(SessionID)
                End If
            Finally
                rwl.ReleaseReaderLock()
            End Try
        Catch ex As Exception
            Throw New Exception("Lock Error", ex)
        End Try

        If item Is Nothing = False Then
            ' Runs after the lock is released. Each lookup overwrites RequestHost with the
            ' host of the current request.
            item.RequestHost = RequestURL.DnsSafeHost
        End If

        Return item
    End Function
End Class
