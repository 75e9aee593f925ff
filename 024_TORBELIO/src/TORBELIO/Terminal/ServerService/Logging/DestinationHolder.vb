' Holds the configuration of one logging destination: a type string, a trace level that starts at
' Info, and a dictionary of named settings.
Namespace TORBELIO.Terminal.ServerService.Logging
Friend Class DestinationHolder
    Private _Type As String
    Private _Settings As Dictionary(Of String, Setting)
    Private _Level As TraceLevel = TraceLevel.Info

    ''' <summary>
    ''' The dictionary stays Nothing until the first AddSetting call or the Settings setter supplies
    ''' one.
    ''' </summary>
    Public Sub AddSetting(ByVal Name As String, ByVal Value As String)
        If _Settings Is Nothing Then
            _Settings = New Dictionary(Of String, Setting)
        End If

        ' A name that already exists has its Setting replaced instead of throwing, so the last
        ' value given for a name wins.
        If _Settings.ContainsKey(Name) Then
            _Settings(Name) = New Setting(Name, Value)
        Else
            _Settings.Add(Name, New Setting(Name, Value))
        End If
    End Sub

    Public Property Level() As TraceLevel
        Get
            Return _Level
        End Get
        Set(ByVal value As TraceLevel)
            _Level = value
        End Set
    End Property


    Public Property Settings() As Dictionary(Of String, Setting)
        Get
            Return _Settings
        End Get
        Set(ByVal value As Dictionary(Of String, Setting))
            _Settings = value
        End Set
    End Property

    Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(ByVal value As String)
            _Type = value
        End Set
    End Property
End Class
End Namespace
