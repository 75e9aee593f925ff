' Holds the service objects that belong to one ASP session, keyed by a ServiceID Guid and found
' either by that Guid or by their AccessID. Values are stored as Object, so AccessID, Dispose and
' the other members are resolved at run time and must exist on every stored item. The lookup,
' remove and create methods lock the dictionary itself. The create methods are get-or-create: an
' existing item with the same AccessID is returned instead of a new one, and disposing the session
' disposes every stored item.
Imports System.Collections.Generic

Friend Class SessionItem
    Implements IDisposable

    Private _RDPServiceItems As Dictionary(Of Guid, Object)

    Friend Sub New(ByVal NewASPSessionID As String)
        ASPSessionID = NewASPSessionID
        _RDPServiceItems = New Dictionary(Of Guid, Object)()
    End Sub


    Public Property ASPSessionID As String = ""
    Public Property LastAccess As Date = Date.Now

    ''' <summary>
    ''' Returns the live dictionary that the methods below lock on, not a copy.
    ''' </summary>
    Public ReadOnly Property RDPServiceItems As Dictionary(Of Guid, Object)
        Get
            Return _RDPServiceItems
        End Get
    End Property

    ''' <summary>
    ''' Linear scan over all stored items, comparing each one's AccessID; Nothing when none matches.
    ''' </summary>
    Public Function GetServiceTypeByAccessID(ByVal AccessID As Integer) As System.Type
        SyncLock (_RDPServiceItems)
            For Each tmp In _RDPServiceItems.Values
                If tmp.AccessID = AccessID Then
                    Return tmp.GetType
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

    Public Function GetByAccessID(ByVal AccessID As Integer) As Object
        SyncLock (_RDPServiceItems)
            For Each tmp In _RDPServiceItems.Values
                If tmp.AccessID = AccessID Then
                    Return tmp
                End If
            Next
        End SyncLock
        Return Nothing
    End Function
    Public Function Contains(ByVal AccessID As Integer) As Boolean
        Return Not GetByAccessID(AccessID) Is Nothing
    End Function

    Public Function Contains(ByVal ServiceID As Guid) As Boolean
        SyncLock (_RDPServiceItems)
            Return _RDPServiceItems.ContainsKey(ServiceID)
        End SyncLock
    End Function
    Public Function GetByServiceID(ByVal ServiceID As Guid) As Object
        SyncLock (_RDPServiceItems)
            If _RDPServiceItems.ContainsKey(ServiceID) Then
                Return _RDPServiceItems(ServiceID)
            End If
        End SyncLock
        Return Nothing
    End Function
    ''' <summary>
    ''' Disposes the item before removing it, so a caller must not keep using an object removed
    ''' here; returns False when the ID is absent.
    ''' </summary>
    Public Function RemoveByServiceID(ByVal ServiceID As Guid) As Boolean
        SyncLock (_RDPServiceItems)
            If _RDPServiceItems.ContainsKey(ServiceID) Then
                _RDPServiceItems(ServiceID).Dispose()
                _RDPServiceItems.Remove(ServiceID)
                Return True
            End If
        End SyncLock
        Return False

    End Function
    ''' <summary>
    ''' An AccessID of 0 or less creates nothing and returns Nothing. The check for an existing item
    ''' and the Add run under one lock, so two concurrent calls cannot create two items for the same
    ''' AccessID.
    ''' </summary>
    Public Function CreateServiceItem(ByVal AccessID As Integer, ByVal KeyLcid As Integer, ByVal SendAlive As Boolean, ByVal SendAliveInterval As Integer) As Object
        If AccessID > 0 Then
            SyncLock (_RDPServiceItems)
                For Each tmp In _RDPServiceItems.Values
                    If tmp.AccessID = AccessID Then
                        Return tmp
                    End If
                Next

            Dim tmpServiceItem As New ServiceItem
            With tmpServiceItem
                ' New Guid requires ASPSessionID to be a Guid string; CreateNewSession() supplies
                ' the "N" form, while any other format throws FormatException here.
                .SessionID = New Guid(ASPSessionID)
                .SendAlive = SendAlive
                .SendAliveInterval = SendAliveInterval
                .LastAlive = Date.Now
                ' The new ServiceID becomes the dictionary key, and LastAlive starts from the
                ' moment of creation.
                .ServiceID = Guid.NewGuid
                .KeyBoardLayout = KeyLcid
                .AccessID = AccessID
            End With
            _RDPServiceItems.Add(tmpServiceItem.ServiceID, tmpServiceItem)
            Return tmpServiceItem
            End SyncLock

        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Follows the same get-or-create rule as CreateServiceItem, so an AccessID already held by a
    ''' service item returns that service item rather than a plugin item.
    ''' </summary>
    Public Function CreatePlugInItem(ByVal AccessID As Integer) As Object
        If AccessID > 0 Then
            SyncLock (_RDPServiceItems)
                For Each tmp In _RDPServiceItems.Values
                    If tmp.AccessID = AccessID Then
                        Return tmp
                    End If
                Next

            Dim tmpServiceItem As New PluginItem

            With tmpServiceItem
                .ServiceID = Guid.NewGuid
                .AccessID = AccessID
            End With
            _RDPServiceItems.Add(tmpServiceItem.ServiceID, tmpServiceItem)

            Return tmpServiceItem
            End SyncLock
        End If
        Return Nothing
    End Function

#Region "Dispose Methods"
    ' To detect redundant calls 
    Private disposedValue As Boolean
    ' IDisposable 
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue turns repeated Dispose calls into no-ops; every item is disposed before
        ' Clear, so none is dropped undisposed.
        If Not Me.disposedValue Then
            If disposing Then
                If _RDPServiceItems.Count > 0 Then
                    For Each tmp In _RDPServiceItems.Values
                        tmp.Dispose()
                    Next
                    _RDPServiceItems.Clear()
                End If
            End If
        End If

        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
