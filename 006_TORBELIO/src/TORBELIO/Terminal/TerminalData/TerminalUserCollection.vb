' Typed list of TerminalUser built on CollectionBase: Add returns the new item's index, and the
' indexer casts each stored item back.
Namespace TORBELIO.Terminal.TerminalData
Public Class TerminalUserCollection
    Inherits CollectionBase


    Public Overridable Function Add(ByVal value As TerminalUser) As Integer
        Return MyBase.List.Add(value)
    End Function

    Default Public Overridable Overloads ReadOnly Property Item(ByVal index As Integer) As TerminalUser
        Get
            Return CType(MyBase.List(index), TerminalUser)
        End Get
    End Property


End Class
End Namespace
