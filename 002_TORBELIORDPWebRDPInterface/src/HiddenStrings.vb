''' <summary>
''' 002's accessors of its hidden strings, which no part holds, pointed at the one
''' App.Scripts.StringTable of 006; its resource is absent, so a call fails here.
''' </summary>
Friend NotInheritable Class StringTable
    Friend Shared Function GetText(ByVal index As Integer) As String
        Return Global.App.Scripts.StringTable.GetString(index)
    End Function
End Class

Friend NotInheritable Class ProtectedStrings
    Friend Shared Function GetText(ByVal index As Integer) As String
        Return Global.App.Scripts.StringTable.GetString(index)
    End Function
End Class

''' <summary>
''' Session key under which the gateway (RDPWebService) keeps the session server's id.
''' </summary>
Friend NotInheritable Class ITERROR
    Friend Shared ReadOnly Property CNSTSessionserver() As String
        Get
            Return ProtectedStrings.GetText(106110)
        End Get
    End Property
End Class
