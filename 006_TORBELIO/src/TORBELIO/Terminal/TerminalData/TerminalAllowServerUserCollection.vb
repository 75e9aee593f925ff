' Holds TerminalAllowServerUser objects in a list built on CollectionBase, adding them through Add
' and returning them by position through the default Item property.
Namespace TORBELIO.Terminal.TerminalData
Public Class TerminalAllowServerUserCollection
    Inherits CollectionBase

    Public Overridable Function Add(ByVal value As TerminalAllowServerUser) As Integer
        Return MyBase.List.Add(value)
    End Function
    Default Public Overridable ReadOnly Property Item(ByVal index As Integer) As TerminalAllowServerUser
        Get
            Return MyBase.List.Item(index)
        End Get
    End Property

End Class
End Namespace
