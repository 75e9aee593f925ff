Namespace My.Resources
    ''' <summary>
    ''' The project's resources (My/Resources.resx): the admin panel's image and icon (kept as
    ''' Base64 text) and the SQL scripts that PlugInInformation.CheckDataBase runs, each named after
    ''' the database object that it creates.
    ''' </summary>
    Friend Module Resources
        Private _ResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If _ResourceManager Is Nothing Then
                    _ResourceManager = New Global.System.Resources.ResourceManager("TORBELIO.IAM.PlugInOwa.Resources", GetType(Resources).Assembly)
                End If
                Return _ResourceManager
            End Get
        End Property

        ''' <summary>The admin panel's image (GIF).</summary>
        Friend ReadOnly Property owa() As Byte()
            Get
                Return Convert.FromBase64String(ResourceManager.GetString("owa"))
            End Get
        End Property

        Friend ReadOnly Property owa32() As System.Drawing.Icon
            Get
                Return New System.Drawing.Icon(New IO.MemoryStream(Convert.FromBase64String(ResourceManager.GetString("owa32"))))
            End Get
        End Property
    End Module
End Namespace
