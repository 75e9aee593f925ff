' Holds TerminalUserPool objects in a CollectionBase list. Add returns the new index, and the
' default Item property casts each stored entry back to TerminalUserPool.
Namespace TORBELIO.Terminal.TerminalData
    Public Class TerminalUserPoolCollection
        Inherits System.Collections.CollectionBase

        Public Overridable Function Add(ByVal value As TerminalUserPool) As Integer
            Return List.Add(value)
        End Function

        Default Public Overridable ReadOnly Property Item(ByVal index As Integer) As TerminalUserPool
            Get
                Return CType(List.Item(index), TerminalUserPool)
            End Get
        End Property
    End Class
End Namespace
