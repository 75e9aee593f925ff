Namespace SESign
    Public NotInheritable Class CAppSign
        ''' <summary>The application's signed identity: name, version, culture and public key token.</summary>
        Public Shared Function AppID() As String
            Return GetType(CAppSign).Assembly.GetName().FullName
        End Function
    End Class
End Namespace

Namespace Methods
    Public NotInheritable Class AppIDClass
        ''' <summary>The application's id: its assembly name.</summary>
        Public Shared Function AppID() As String
            Return GetType(AppIDClass).Assembly.GetName().Name
        End Function
    End Class
End Namespace
