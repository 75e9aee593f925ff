Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TORBELIO.IAM.ServicePlugin.Interfaces
Imports Xunit

Public Class PluginsTests
    Implements IClassFixture(Of PlugInHost)

    Private ReadOnly _Host As PlugInHost

    Public Sub New(ByVal host As PlugInHost)
        _Host = host
    End Sub

    Private Shared Function Box(ByVal parent As Control, ByVal id As String) As TextBox
        For Each c As Control In parent.Controls
            If c.ID = id Then Return CType(c, TextBox)
            Dim found As TextBox = Box(c, id)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Private Function Admin(ByVal info As IPlugInInformation, ByVal accessID As Integer, ByVal lcid As Integer) As PlugInAdminControl
        Dim control As PlugInAdminControl = info.CreatePlugInAdminControl()
        control.DB = _Host.Handler
        control.AccessID = accessID
        control.LCID = lcid
        Return control
    End Function

    Private Shared Function Render(ByVal control As Control) As String
        Dim text As New StringWriter()
        control.RenderControl(New HtmlTextWriter(text))
        Return text.ToString()
    End Function

    <Fact>
    Public Sub PlugInFolderOfTheSettingsHoldsBothPlugIns()
        ' The scan's test: each DLL's types that implement IPlugInInformation, created by name.
        Dim ids As New List(Of Guid)
        For Each dll As String In Directory.GetFiles(_Host.Folder, "*.dll")
            Dim loaded As Reflection.Assembly = Reflection.Assembly.Load(File.ReadAllBytes(dll))
            For Each t As Type In loaded.GetTypes()
                If t.GetInterface(GetType(IPlugInInformation).FullName) IsNot Nothing Then ids.Add(CType(loaded.CreateInstance(t.FullName), IPlugInInformation).PlugInID)
            Next
        Next
        ids.Sort()
        Assert.Equal({PlugInHost.OwaInfo.PlugInID, PlugInHost.UrlInfo.PlugInID}.OrderBy(Function(g) g), ids)
    End Sub

    <Fact>
    Public Sub CheckDataBaseCreatesEachPlugInsTableAndProcedures()
        Assert.Equal({1, 1}, _Host.Versions)
        For Each name As String In {"PluginUrl", "OwaDaten"}
            Assert.True(_Host.Handler.DBObjectExists(name, "Table"), name)
        Next
        For Each name As String In {"PluginUrl_Get", "UrlItem_GetByAccessID", "PluginUrl_Delete", "UrlItem_DeleteByAccessID", "PluginUrl_Change", "PluginUrl_New",
                                    "uspOWA_OwaDaten_LoadOneByAccessID", "uspOWA_OwaDaten_InsertOne", "uspOWA_OwaDaten_UpdateOne", "uspOWA_OwaDaten_DeleteOneByAccessId"}
            Assert.True(_Host.Handler.DBObjectExists(name, "Procedure"), name)
        Next
    End Sub

    <Fact>
    Public Sub UrlItemIsSavedAndLoadedThroughItsAdminControl()
        Dim control As PlugInAdminControl = Admin(PlugInHost.UrlInfo, 11, 1033)
        Box(control, "urlstring").Text = ""
        Assert.False(control.SaveData())
        Assert.Equal("Enter URL, please.", control.ErrorText)
        Box(control, "urlstring").Text = "http://127.0.0.1/app"
        Box(control, "width").Text = "800"
        Box(control, "height").Text = "600"
        Assert.True(control.SaveData())
        Box(control, "urlstring").Text = "http://127.0.0.1/other"
        Assert.True(control.SaveData())
        Dim loaded As PlugInAdminControl = Admin(PlugInHost.UrlInfo, 11, 1033)
        Assert.True(loaded.LoadData())
        Assert.Equal({"http://127.0.0.1/other", "800", "600"}, {Box(loaded, "urlstring").Text, Box(loaded, "width").Text, Box(loaded, "height").Text})
        Assert.True(PlugInHost.UrlInfo.DeletePluginData(_Host.Handler, 11))
        Assert.Null(TORBELIO.IAM.PlugInUrl.UrlItem.CreateByAccessID(_Host.Handler, 11))
    End Sub

    <Fact>
    Public Sub OwaItemIsSavedAndLoadedThroughItsAdminControl()
        Dim control As PlugInAdminControl = Admin(PlugInHost.OwaInfo, 21, 1033)
        Assert.False(control.SaveData())
        Assert.Equal("No username entered.", control.ErrorText)
        control.LCID = 1031
        Assert.False(control.SaveData())
        Assert.Equal("Kein Name eingegeben.", control.ErrorText)
        Box(control, "txt_Admin_Username").Text = "anna"
        Box(control, "txt_Admin_Password").Text = "pw"
        Box(control, "txt_Admin_OwaUrl").Text = "https://127.0.0.1/owa/"
        Assert.True(control.SaveData())
        Dim loaded As PlugInAdminControl = Admin(PlugInHost.OwaInfo, 21, 1033)
        Assert.True(loaded.LoadData())
        Assert.Equal({"anna", "pw", "https://127.0.0.1/owa/"}, {Box(loaded, "txt_Admin_Username").Text, Box(loaded, "txt_Admin_Password").Text, Box(loaded, "txt_Admin_OwaUrl").Text})
        ' A password box posts back empty, so a save without retyping keeps the stored password.
        Box(loaded, "txt_Admin_Username").Text = "anne"
        Box(loaded, "txt_Admin_Password").Text = ""
        Assert.True(loaded.SaveData())
        Assert.Equal("pw", TORBELIO.IAM.PlugInOwa.OwaItem.CreateByAccessID(_Host.Handler, 21).Password)
    End Sub

    Private Const Url As String = "http://127.0.0.1/a?x=1&y=""<b>"""

    <Fact>
    Public Sub PluginPageRendersTheUsersUrlPlugIn()
        Dim item As New TORBELIO.IAM.PlugInUrl.UrlItem With {.AccessID = 12, .UrlUrl = "http://127.0.0.1/a?x=1&y=2"}
        item.Save(_Host.Handler)
        Dim web As PlugInWebControl = PlugInHost.UrlInfo.CreatePlugInWebControl()
        web.AccessID = 12
        web.LCID = 1033
        web.DB = _Host.Handler
        Assert.Contains("GetStream(""http://127.0.0.1/a?x=1&y=2"")", Render(web))
    End Sub

    <Fact>
    Public Sub ClientProcessorGivesTheUrlPlugInsCode()
        Dim item As New TORBELIO.IAM.PlugInUrl.UrlItem With {.AccessID = 13, .UrlUrl = Url}
        item.Save(_Host.Handler)
        Dim client As PlugInClientProcessor = PlugInHost.UrlInfo.CreatePlugInClient()
        client.AccessID = 13
        client.LCID = 1033
        client.DB = _Host.Handler
        Assert.True(client.Process())
        Assert.Contains("        Return """ & Url.Replace("""", """""") & """" & Environment.NewLine, client.ExecuteCode)
    End Sub

    <Fact>
    Public Sub OwaPlugInPostsTheLogonInThePageAndGivesTheClientItsAddress()
        Dim item As New TORBELIO.IAM.PlugInOwa.OwaItem With {.AccessID = 22, .UserName = "o'neil", .Password = "p</script>", .OwaUrl = "https://127.0.0.1/owa/"}
        item.Save(_Host.Handler)
        Dim web As PlugInWebControl = PlugInHost.OwaInfo.CreatePlugInWebControl()
        web.AccessID = 22
        web.DB = _Host.Handler
        Dim page As String = Render(web)
        Assert.Contains("f.action = 'https://127.0.0.1/owa/'", page)
        Assert.Contains("['username', 'o\u0027neil'], ['password', 'p\u003c/script\u003e']", page)
        Dim client As PlugInClientProcessor = PlugInHost.OwaInfo.CreatePlugInClient()
        client.AccessID = 22
        client.DB = _Host.Handler
        Assert.True(client.Process())
        Assert.Equal("        Return ""https://127.0.0.1/owa/""" & vbCrLf, client.ExecuteCode)
    End Sub
End Class
