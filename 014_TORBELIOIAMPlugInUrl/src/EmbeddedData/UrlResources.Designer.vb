Namespace EmbeddedData
    ''' <summary>
    ''' The plug-in's embedded data (EmbeddedData/UrlResources.resx): its image, its icon (both
    ''' kept as Base64 text) and the SQL scripts that CheckDataBase runs.
    ''' </summary>
    Friend Class UrlResources
        Private Shared _ResourceManager As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If _ResourceManager Is Nothing Then
                    _ResourceManager = New Global.System.Resources.ResourceManager("TORBELIO.IAM.PlugInUrl.UrlResources", GetType(UrlResources).Assembly)
                End If
                Return _ResourceManager
            End Get
        End Property

        ''' <summary>The admin panel's image (GIF).</summary>
        Friend Shared ReadOnly Property url() As Byte()
            Get
                Return Convert.FromBase64String(ResourceManager.GetString("url"))
            End Get
        End Property

        Friend Shared ReadOnly Property url32() As System.Drawing.Icon
            Get
                Return New System.Drawing.Icon(New IO.MemoryStream(Convert.FromBase64String(ResourceManager.GetString("url32"))))
            End Get
        End Property

        Friend Shared ReadOnly Property DBTableCreate() As String
            Get
                Return ResourceManager.GetString("DBTableCreate")
            End Get
        End Property

        Friend Shared ReadOnly Property DB_UrlData_Load() As String
            Get
                Return ResourceManager.GetString("DB_UrlData_Load")
            End Get
        End Property

        Friend Shared ReadOnly Property DB_UrlData_LoadByAccessID() As String
            Get
                Return ResourceManager.GetString("DB_UrlData_LoadByAccessID")
            End Get
        End Property

        Friend Shared ReadOnly Property DB_UrlData_Delete() As String
            Get
                Return ResourceManager.GetString("DB_UrlData_Delete")
            End Get
        End Property

        Friend Shared ReadOnly Property DB_UrlData_DeleteByAccessID() As String
            Get
                Return ResourceManager.GetString("DB_UrlData_DeleteByAccessID")
            End Get
        End Property

        Friend Shared ReadOnly Property DB_UrlItem_Update() As String
            Get
                Return ResourceManager.GetString("DB_UrlItem_Update")
            End Get
        End Property

        Friend Shared ReadOnly Property DB_UrlItem_Insert() As String
            Get
                Return ResourceManager.GetString("DB_UrlItem_Insert")
            End Get
        End Property
    End Class
End Namespace
