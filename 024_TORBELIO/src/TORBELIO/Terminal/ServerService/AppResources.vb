Namespace TORBELIO.Terminal.ServerService
''' <summary>
''' The service's own images; each call gives a new copy, which the caller disposes.
''' </summary>
Friend Module AppResources
    Friend ReadOnly Property AppIcon As Drawing.Icon
        Get
            Return CType(Drawing.SystemIcons.Application.Clone(), Drawing.Icon)
        End Get
    End Property
End Module
End Namespace
