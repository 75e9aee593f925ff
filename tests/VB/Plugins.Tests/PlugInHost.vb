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
    Private ReadOnly _Sql As Process
    Private ReadOnly _Dir As String = Path.Combine(Path.GetTempPath(), "plugins-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim root As String = bin
        While Not Directory.Exists(Path.Combine(root, "006_TORBELIO"))
            root = Path.GetDirectoryName(root)
        End While
        Directory.CreateDirectory(_Dir)
        _Sql = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" --db ""{1}"" --schema ""{2}"" --listen 127.0.0.1:0",
            Path.Combine(bin, "SqlServer.exe"), Path.Combine(_Dir, "terminal.db"), Path.Combine(root, "006_TORBELIO", "data", "terminal.sql"))) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim line As String = _Sql.StandardOutput.ReadLine()
        Connection.DefaultConnectionString = "Data Source=127.0.0.1," & line.Substring(line.LastIndexOf(":"c) + 1) & ";User ID=sa;Password=x;Initial Catalog=terminal"
        Dim site As String = Path.Combine(root, "002_TORBELIORDPWebRDPInterface", "site")
        Dim settings As String = Path.Combine(_Dir, "terminal.config")
        File.WriteAllText(settings, File.ReadAllText(Path.Combine(site, "terminal.config")).Replace("@SITE@", site))
        Folder = New TermSettings(settings, TermSettings.ProgramProductPath).PlugInServiceDirectory
        Handler = CType(Activator.CreateInstance(GetType(TORBELIO.RDPWeb.RDPInterface.Pages.Page_Plugin).Assembly.GetType("TORBELIO.RDPWeb.RDPInterface.PluginHandler"), Folder), IDataBaseAccess)
        Versions = {UrlInfo.CheckDataBase(Handler, 0), OwaInfo.CheckDataBase(Handler, 0)}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Sql.Kill()
        _Sql.WaitForExit()
        Directory.Delete(_Dir, True)
    End Sub
End Class
