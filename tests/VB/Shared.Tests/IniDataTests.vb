Imports System.IO
Imports TORBELIO.INI
Imports Xunit

Public Class IniDataTests
    <Fact>
    Public Sub ReadChangeSaveReadBack()
        Dim FileName As String = Path.GetTempFileName()
        File.WriteAllText(FileName, "LanguageCount=2" & vbLf & "; note" & vbLf & "[Database]" & vbLf & "ConnectString = a=b;c" & vbLf)
        Dim Ini As IniData = IniData.Load(FileName)
        Assert.Equal("2", Ini.Global("languagecount", "0"))
        Assert.Equal("a=b;c", Ini("DataBase")("ConnectString", ""))
        Assert.Equal("x", Ini("Missing")("Key", "x"))
        Ini("Database")("ConnectString") = "new"
        Ini.Global.RemoveKey("LanguageCount")
        Ini("Web")("WebFlags") = "1"
        Ini.Save()
        Ini = IniData.Load(FileName)
        Assert.Equal("new", Ini("Database")("ConnectString", ""))
        Assert.Equal(0, Ini.Global.Count)
        Assert.Equal("1", Ini.Sections("Web")("WebFlags", "0"))
        File.Delete(FileName)
        Assert.Null(IniData.Load(FileName))
    End Sub
End Class
