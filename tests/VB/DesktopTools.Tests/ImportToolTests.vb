Imports System.IO
Imports ImportTool
Imports TORBELIO.Terminal.TerminalData
Imports Xunit

Public Class ImportToolTests
    Implements IClassFixture(Of StandIn)

    Public Sub New(ByVal standIn As StandIn)
    End Sub

    <Fact>
    Public Sub ImportSavesValidRowsAndLogsABadDateAndAMissingTemplate()
        ' Form1's start reads the settings file from the shared data folder; the access key set here
        ' keeps it from replacing the stand-in's connection and from CheckDB, which needs hidden strings.
        Dim Config As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TORBELIO", "IAM", "terminal.config")
        If Not File.Exists(Config) Then
            Directory.CreateDirectory(Path.GetDirectoryName(Config))
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "terminal.config"), Config)
        End If
        Connection.AccessKey = Guid.NewGuid()
        Dim Template As New TerminalUser With {.NumberUser = "template", .Enabled = True}
        Template.Save()
        Dim Csv As String = Path.GetTempFileName()
        File.WriteAllText(Csv, "username;title;firstname;lastname;phone;email;startdate;copyfromuser" & vbLf &
            "a.berg;Frau;Anna;Berg;0301234;anna@example.org;2026-01-01;template" & vbLf &
            "bkurz;Herr;Ben;Kurz;;ben@example.org;not a date;" & vbLf &
            "clang;Herr;Carl;Lang;;carl@example.org;;nobody" & vbLf)

        Assert.True(Form1.ImportData(Csv))

        Dim Anna As TerminalUser = TerminalUser.GetByName("a.berg")
        Assert.Equal("0301234", Anna.Phone)
        Assert.Equal(New Date(2026, 1, 1), Anna.StartAtDate)
        Assert.Null(TerminalUser.GetByName("bkurz"))
        Assert.Null(TerminalUser.GetByName("clang"))
        Dim Log As String = File.ReadAllText(Csv & ".log")
        Assert.Contains("User:a.berg was saved.", Log)
        Assert.Contains("Line: 2 Field: StartDate", Log)
        Assert.Contains("COPY USER NOT EXISTS user: nobody", Log)
        Assert.Contains("Import Ends 1 User was created", Log)
        File.Delete(Csv)
        File.Delete(Csv & ".log")
    End Sub
End Class
