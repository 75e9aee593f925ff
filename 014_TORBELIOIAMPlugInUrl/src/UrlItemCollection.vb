' Typed list of UrlItem built on CollectionBase and filled by UrlItem.GetList; Add returns the new
' index and Item casts back.
Option Explicit On 
Option Strict On

''' <summary>
''' List Containing a List of UrlItem 
''' </summary>
Public Class UrlItemCollection
    Inherits CollectionBase

    Public Overridable Function Add(ByVal value As UrlItem) As Integer
        Return List.Add(value)
    End Function

    Default Public Overridable ReadOnly Property Item(ByVal index As Integer) As UrlItem
        Get
            Return CType(List.Item(index), UrlItem)
        End Get
    End Property

End Class
