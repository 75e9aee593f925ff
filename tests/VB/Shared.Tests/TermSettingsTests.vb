Imports System.IO
Imports TORBELIO.Terminal.TerminalData
Imports Xunit

Public Class TermSettingsTests
    <Fact>
    Public Sub LoadsShippedConfigAndStoresConnectStringEncrypted()
        Dim FileName As String = Path.GetTempFileName()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "terminal.config"), FileName, True)
        File.AppendAllText(FileName, "[ClientLoader]" & vbLf & "ExeName=Loader" & vbLf)
        Dim Settings As New TermSettings(FileName, "TORBELIO\IAM\")
        Assert.Equal("Data Source=127.0.0.1,14330;Initial Catalog=terminal;User ID=sa;Password=sa", Settings.DBConnectstring)
        Assert.Equal("Loader.exe", Settings.LoaderExeName)
        Assert.Contains("ConnectString=XENC_", File.ReadAllText(FileName))
        Assert.Equal(Settings.DBConnectstring, New TermSettings(FileName, "TORBELIO\IAM\").DBConnectstring)
        File.Delete(FileName)
    End Sub
End Class
