''' <summary>
''' Repräsentiert eine Liste von OwaItems
''' </summary>
Public Class OwaItemCollection : Inherits System.Collections.CollectionBase
    ''' <summary>
    ''' Fügt einen OwaItem zur Collection hinzu
    ''' </summary>
    Public Overridable Function Add(ByVal value As OwaItem) As Integer
        ' CollectionBase rejects Nothing with ArgumentNullException. The returned value is the new
        ' item's index.
        Return MyBase.List.Add(value)
    End Function
    ''' <summary>
    ''' Liefert einen OwaItem
    ''' </summary>
    Default Public Overridable ReadOnly Property Item(ByVal index As Integer) As OwaItem
        Get
            ' An index outside 0 to Count minus 1 throws ArgumentOutOfRangeException.
            Return CType(MyBase.List(index), OwaItem)
        End Get
    End Property
End Class
