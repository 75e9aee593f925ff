' Keeps TerminalLog objects in an index-ordered list: Add appends an entry and returns its
' position, and the default Item property casts the stored entry back to TerminalLog.
Namespace TORBELIO.Terminal.TerminalData

    Public Class TerminalLogCollection
        Inherits System.Collections.CollectionBase


        Public Overridable Function Add(ByVal value As TerminalLog) As Integer
            Return MyBase.List.Add(value)
        End Function

        Default Public Overridable ReadOnly Property Item(ByVal index As Integer) As TerminalLog
            Get
                Return CType(MyBase.List.Item(index), TerminalLog)
            End Get
        End Property

    End Class

End Namespace
