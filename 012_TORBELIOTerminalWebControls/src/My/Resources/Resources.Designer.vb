Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("TORBELIO.Terminal.WebControls.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property Category_Accessibility() As String
            Get
                Return ResourceManager.GetString("Category_Accessibility", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Category_Cache() As String
            Get
                Return ResourceManager.GetString("Category_Cache", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Category_Control() As String
            Get
                Return ResourceManager.GetString("Category_Control", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Category_Databindings() As String
            Get
                Return ResourceManager.GetString("Category_Databindings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Category_DefaultProperties() As String
            Get
                Return ResourceManager.GetString("Category_DefaultProperties", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Category_Links() As String
            Get
                Return ResourceManager.GetString("Category_Links", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Category_Navigation() As String
            Get
                Return ResourceManager.GetString("Category_Navigation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Category_Paging() As String
            Get
                Return ResourceManager.GetString("Category_Paging", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Category_Parameter() As String
            Get
                Return ResourceManager.GetString("Category_Parameter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Category_Styles() As String
            Get
                Return ResourceManager.GetString("Category_Styles", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Category_Validation() As String
            Get
                Return ResourceManager.GetString("Category_Validation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Category_Verbs() As String
            Get
                Return ResourceManager.GetString("Category_Verbs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Category_WebPart() As String
            Get
                Return ResourceManager.GetString("Category_WebPart", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Category_WebPartAppearance() As String
            Get
                Return ResourceManager.GetString("Category_WebPartAppearance", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Category_WebPartBehavior() As String
            Get
                Return ResourceManager.GetString("Category_WebPartBehavior", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NoImage_128() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NoImage_128", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Tab_JavaScript() As String
            Get
                Return ResourceManager.GetString("Tab_JavaScript", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
