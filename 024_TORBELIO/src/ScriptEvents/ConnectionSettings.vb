Imports System.Configuration

Namespace ScriptEvents
''' <summary>
''' The database connection of the service, from the appSettings of its configuration file.
''' </summary>
Friend NotInheritable Class ConnectionSettings
    Friend Shared ReadOnly Property ConnectionString As String
        Get
            Return Read("ConnectionString", "")
        End Get
    End Property
    Friend Shared ReadOnly Property AlternateConnectionString As String
        Get
            Return Read("AlternateConnectionString", "")
        End Get
    End Property
    Friend Shared ReadOnly Property ServerAccessKey As String
        Get
            Return Read("ServerAccessKey", "")
        End Get
    End Property
    Friend Shared ReadOnly Property ConnectTimeOut As Integer
        Get
            Return CInt(Read("ConnectTimeOut", "5"))
        End Get
    End Property
    Friend Shared ReadOnly Property ConnectStringIsWebService As Boolean
        Get
            Return CBool(Read("ConnectStringIsWebService", "False"))
        End Get
    End Property

    Private Shared Function Read(ByVal Key As String, ByVal DefaultValue As String) As String
        Dim value As String = ConfigurationManager.AppSettings(Key)
        Return If(String.IsNullOrEmpty(value), DefaultValue, value)
    End Function
End Class
End Namespace
