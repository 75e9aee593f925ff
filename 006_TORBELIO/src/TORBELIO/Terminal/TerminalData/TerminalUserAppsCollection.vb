' Typed list of TerminalUserApps built on CollectionBase: Add returns the new item's index, and
' the indexer casts stored items back.
Namespace TORBELIO.Terminal.TerminalData
Public Class TerminalUserAppsCollection
    Inherits CollectionBase


    Public Overridable Function Add(ByVal value As TerminalUserApps) As Integer
        Return MyBase.List.Add(value)
    End Function

    Default Public Overridable Overloads ReadOnly Property Item(ByVal index As Integer) As TerminalUserApps
        Get
            Return CType(MyBase.List(index), TerminalUserApps)
        End Get
    End Property


End Class
End Namespace
