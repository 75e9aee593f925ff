' Stand-in for the Windows print spooler query (winspool GetPrinter, level 2) of the printer tool
' (021): a queue's port is taken from the [Spooler] section of the tool's INI file (queue=port)
' where that names the queue, else from this machine's CUPS spooler (lpstat -v: the device URI).
Imports System.IO

Public NotInheritable Class PrinterHelper
    Public Structure PRINTER_INFO_2
        Public pPrinterName As String
        Public pPortName As String
    End Structure

    ''' <summary>The queue's name and port; Nothing where neither source knows the queue.</summary>
    Public Shared Function GetPrinterInfo(ByVal PrinterName As String) As PRINTER_INFO_2?
        Dim Port As String = ""
        Dim Settings As IniData = IniData.Load(Path.Combine(Path.GetDirectoryName(GetType(PrinterHelper).Assembly.Location), My.Resources.DefaultIniFilename))
        If Settings IsNot Nothing Then Port = Settings("Spooler")(PrinterName, "")
        If Port.Length = 0 Then Port = CupsDevice(PrinterName)
        If Port.Length = 0 Then Return Nothing
        Return New PRINTER_INFO_2 With {.pPrinterName = PrinterName, .pPortName = Port}
    End Function

    Private Shared Function CupsDevice(ByVal PrinterName As String) As String
        Try
            Using Lpstat As Process = Process.Start(New ProcessStartInfo("lpstat", "-v """ & PrinterName & """") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
                ' "device for <queue>: <uri>"
                Dim Output As String = Lpstat.StandardOutput.ReadToEnd()
                Lpstat.WaitForExit()
                If Output.IndexOf(": ") > -1 Then Return Output.Substring(Output.IndexOf(": ") + 2).Trim()
            End Using
        Catch ex As ComponentModel.Win32Exception
            ' lpstat is not installed
        End Try
        Return ""
    End Function
End Class
