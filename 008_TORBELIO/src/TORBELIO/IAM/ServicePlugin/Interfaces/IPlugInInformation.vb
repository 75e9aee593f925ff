' Describes a service plug-in: per-LCID title and description, factories for its admin, web and
' client parts, and schema check and data removal through IDataBaseAccess.
Namespace TORBELIO.IAM.ServicePlugin.Interfaces

    Public Interface IPlugInInformation

        ''' <summary>
        ''' Marked Default, so an instance can be indexed directly by LCID to get the title.
        ''' </summary>
        Default ReadOnly Property PlugInTitle(ByVal LCID As Integer) As String

        ReadOnly Property PlugInDescription(ByVal LCID As Integer) As String

        ReadOnly Property PlugInAdminClass() As String

        Function CreatePlugInAdminControl() As PlugInAdminControl

        Function CreatePlugInWebControl() As PlugInWebControl

        Function CreatePlugInClient() As PlugInClientProcessor

        ReadOnly Property PlugInRuntimeClientClass() As String

        ReadOnly Property PlugInRuntimeWebClass() As String

        ReadOnly Property PlugInID() As Guid

        ReadOnly Property PlugInVersion() As Integer

        ''' <summary>
        ''' Takes the current schema version and returns an integer computed by the implementation.
        ''' </summary>
        Function CheckDataBase(ByVal DB As IDataBaseAccess, ByVal CurrentVersion As Integer) As Integer

        Function DeletePluginData(ByVal DB As IDataBaseAccess, ByVal AccessID As Integer) As Boolean

    End Interface

End Namespace
