Namespace My.Resources
    ''' <summary>
    ''' The project's resources (My/Resources.resx).
    ''' </summary>
    Friend Module Resources
        Private _ResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If _ResourceManager Is Nothing Then
                    _ResourceManager = New Global.System.Resources.ResourceManager("TORBELIO.Terminal.WebMapper.Resources", GetType(Resources).Assembly)
                End If
                Return _ResourceManager
            End Get
        End Property

        Friend ReadOnly Property IAM_RegisterSaas() As String
            Get
                Return ResourceManager.GetString("IAM_RegisterSaas")
            End Get
        End Property

        Friend ReadOnly Property MaintModeMessage() As String
            Get
                Return ResourceManager.GetString("MaintModeMessage")
            End Get
        End Property

        Friend ReadOnly Property IAM_ClientVersion() As String
            Get
                Return ResourceManager.GetString("IAM_ClientVersion")
            End Get
        End Property

        Friend ReadOnly Property Login() As String
            Get
                Return ResourceManager.GetString("Login")
            End Get
        End Property

        Friend ReadOnly Property Approve() As String
            Get
                Return ResourceManager.GetString("Approve")
            End Get
        End Property

        Friend ReadOnly Property ClientUpText() As String
            Get
                Return ResourceManager.GetString("ClientUpText")
            End Get
        End Property

        Friend ReadOnly Property IAM_UpdateUrl() As String
            Get
                Return ResourceManager.GetString("IAM_UpdateUrl")
            End Get
        End Property

        Friend ReadOnly Property IAM_AppName() As String
            Get
                Return ResourceManager.GetString("IAM_AppName")
            End Get
        End Property

        Friend ReadOnly Property ID_Prefix() As String
            Get
                Return ResourceManager.GetString("ID_Prefix")
            End Get
        End Property

        Friend ReadOnly Property PasswordMode() As String
            Get
                Return ResourceManager.GetString("PasswordMode")
            End Get
        End Property

        Friend ReadOnly Property LoginText() As String
            Get
                Return ResourceManager.GetString("LoginText")
            End Get
        End Property

        Friend ReadOnly Property SubLoginText() As String
            Get
                Return ResourceManager.GetString("SubLoginText")
            End Get
        End Property

        Friend ReadOnly Property LoginLinkText() As String
            Get
                Return ResourceManager.GetString("LoginLinkText")
            End Get
        End Property

        Friend ReadOnly Property LoginLink() As String
            Get
                Return ResourceManager.GetString("LoginLink")
            End Get
        End Property

        Friend ReadOnly Property ChangePasswordAllowed() As String
            Get
                Return ResourceManager.GetString("ChangePasswordAllowed")
            End Get
        End Property

        Friend ReadOnly Property SendPasswordAllowed() As String
            Get
                Return ResourceManager.GetString("SendPasswordAllowed")
            End Get
        End Property

        Friend ReadOnly Property ChangePasswordUrl() As String
            Get
                Return ResourceManager.GetString("ChangePasswordUrl")
            End Get
        End Property

        Friend ReadOnly Property ResetPasswordUrl() As String
            Get
                Return ResourceManager.GetString("ResetPasswordUrl")
            End Get
        End Property

        Friend ReadOnly Property ClientEditionLoadInfoText() As String
            Get
                Return ResourceManager.GetString("ClientEditionLoadInfoText")
            End Get
        End Property

        Friend ReadOnly Property ClientComEditionText() As String
            Get
                Return ResourceManager.GetString("ClientComEditionText")
            End Get
        End Property

        '''<summary>The maintenance text (009).</summary>
        Friend ReadOnly Property DeniedText_WartungsModus_DefaultText() As String
            Get
                Return Global.TORBELIO.RDPWeb.RessourceData.SR.GetString("DeniedText_WartungsModus_DefaultText")
            End Get
        End Property

        '''<summary>The icon of an application that has none (an .ico, kept as Base64 text).</summary>
        Friend ReadOnly Property pcstudioico() As Byte()
            Get
                Return Convert.FromBase64String(ResourceManager.GetString("pcstudioico"))
            End Get
        End Property
    End Module

    ''' <summary>
    ''' The loader's texts.
    ''' </summary>
    Friend NotInheritable Class ResText
        Friend Shared ReadOnly Property DeniedText_WartungsModus_DefaultText() As String
            Get
                Return Resources.DeniedText_WartungsModus_DefaultText
            End Get
        End Property

        Friend Shared ReadOnly Property Waring_No_UserData() As String
            Get
                Return Resources.ResourceManager.GetString("Waring_No_UserData")
            End Get
        End Property
    End Class
End Namespace
