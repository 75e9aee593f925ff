Imports System.IO
Imports TORBELIO.IAM.ServicePlugin.Interfaces
Imports TORBELIO.Terminal.TerminalData

''' <summary>
''' The SQL Server stand-in with 006's schema, the plug-in folder that the portal's terminal.config
''' names, and the portal's PluginHandler on it (its scan and its IDataBaseAccess), with each
''' plug-in's CheckDataBase run through that handler from version 0, as the scan does.
''' </summary>
Public NotInheritable Class PlugInHost
    Implements IDisposable

    Public Shared ReadOnly UrlInfo As IPlugInInformation = New TORBELIO.IAM.PlugInUrl.PlugInInformation()
    Public Shared ReadOnly OwaInfo As IPlugInInformation = New TORBELIO.IAM.PlugInOwa.PlugInInformation()
    Public ReadOnly Folder As String
    Public ReadOnly Handler As IDataBaseAccess
    Public ReadOnly Versions As Integer()
    Private ReadOnly _Sql As New StandIn()
    Private ReadOnly _Dir As String = Path.Combine(Path.GetTempPath(), "plugins-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim root As String = _Sql.Root
        Directory.CreateDirectory(_Dir)
        Dim site As String = Path.Combine(root, "002_TORBELIORDPWebRDPInterface", "site")
        Dim settings As String = Path.Combine(_Dir, "terminal.config")
        File.WriteAllText(settings, File.ReadAllText(Path.Combine(site, "terminal.config")).Replace("@SITE@", site))
        Folder = New TermSettings(settings, TermSettings.ProgramProductPath).PlugInServiceDirectory
        Handler = CType(Activator.CreateInstance(GetType(TORBELIO.RDPWeb.RDPInterface.Pages.Page_Plugin).Assembly.GetType("TORBELIO.RDPWeb.RDPInterface.PluginHandler"), Folder), IDataBaseAccess)
        Versions = {UrlInfo.CheckDataBase(Handler, 0), OwaInfo.CheckDataBase(Handler, 0)}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Sql.Dispose()
        Directory.Delete(_Dir, True)
    End Sub
End Class
