Namespace My.Resources
    ''' <summary>
    ''' The project's resources (My/Resources.resx).
    ''' </summary>
    Friend Module Resources
        Private _ResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If _ResourceManager Is Nothing Then
                    _ResourceManager = New Global.System.Resources.ResourceManager("TORBELIO.RDPWeb.RDPInterface.Resources", GetType(Resources).Assembly)
                End If
                Return _ResourceManager
            End Get
        End Property

        ''' <summary>The icon of a resource that has none (an .ico, kept as Base64 text).</summary>
        Friend ReadOnly Property _default() As Byte()
            Get
                Return Convert.FromBase64String(ResourceManager.GetString("_default"))
            End Get
        End Property
    End Module
End Namespace
