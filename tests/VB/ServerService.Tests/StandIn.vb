Imports System.Data.SqlClient
Imports System.IO
Imports TORBELIO.Terminal.TerminalData

''' <summary>
''' The SQL Server stand-in on a free loopback port with a new database from 006's schema; 006's
''' Connection points at it.
''' </summary>
Public NotInheritable Class StandIn
    Implements IDisposable

    ''' <summary>The repository's root folder.</summary>
    Public ReadOnly Root As String
    Private ReadOnly process As Process
    Private ReadOnly db As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString & ".db")

    Public Sub New()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Root = dir
        Do Until Directory.Exists(Path.Combine(Root, "006_TORBELIO"))
            Root = Path.GetDirectoryName(Root)
        Loop
        process = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" --db ""{1}"" --schema ""{2}"" --listen 127.0.0.1:0",
            Path.Combine(dir, "SqlServer.exe"), db, Path.Combine(Root, "006_TORBELIO", "data", "terminal.sql"))) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim line As String = process.StandardOutput.ReadLine()
        Connection.DefaultConnectionString = "Data Source=127.0.0.1," & line.Substring(line.LastIndexOf(":"c) + 1) & ";User ID=sa;Password=x;Initial Catalog=terminal"
    End Sub

    ''' <summary>Runs one statement and gives the first column of its first row.</summary>
    Public Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using c As New SqlConnection(Connection.DefaultConnectionString)
            c.Open()
            Dim command As New SqlCommand(sql, c)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return command.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        process.Kill()
        process.WaitForExit()
        For Each f As String In {db, db & "-wal", db & "-shm"}
            File.Delete(f)
        Next
    End Sub
End Class
