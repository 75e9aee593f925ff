' Typed list of TerminalAppsBase objects on CollectionBase, filled by the shared query methods of
' TerminalAppsBase and read by position through the default Item property.
Namespace TORBELIO.Terminal.TerminalData
Public Class TerminalAppsCollection
    Inherits CollectionBase

    Public Overridable Function Add(ByVal value As TerminalAppsBase) As Integer
        Return MyBase.List.Add(value)
    End Function

    Default Public Overridable ReadOnly Property Item(ByVal index As Integer) As TerminalAppsBase
        Get
            Return MyBase.List.Item(index)
        End Get
    End Property

End Class
End Namespace
