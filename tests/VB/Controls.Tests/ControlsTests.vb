Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TORBELIO.Terminal.WebControls
Imports Xunit

Public Class ControlsTests

    Private Shared Function Hosted(Of T As Control)(control As T, ParamArray others As Control()) As T
        Dim page As New Page() With {.EnableEventValidation = False}
        page.Controls.Add(control)
        For Each other In others
            page.Controls.Add(other)
        Next
        Return control
    End Function

    Private Shared Function Rendered(control As Control) As String
        Dim text As New StringWriter()
        control.RenderControl(New HtmlTextWriter(text))
        Return text.ToString()
    End Function

    <Fact>
    Public Sub ValueParserKeepsLastValueAndValuesWithSeparators()
        Dim values = Utils.ValueParser.Parse("a=1;b=2;a=3;k=x=y;flag")
        Assert.Equal("3", values("a"))
        Assert.Equal("2", values("b"))
        Assert.Equal("x=y", values("k"))
        Assert.Equal("", values("flag"))
    End Sub

    Public Class Person
        Public Property Name As String
        Public Property Active As Boolean
        Public Property Friends As Person()
    End Class

    <Fact>
    Public Sub DataBinderEvaluatesPathsAndFormats()
        Dim ann As New Person With {.Name = "Alpha beta", .Active = True, .Friends = {New Person With {.Name = "Bob"}, New Person With {.Name = "Cy"}}}
        Assert.Equal("Cy", IXRORIODataBinder.Eval(ann, "Friends[1].Name"))
        Assert.Equal("Yes", IXRORIODataBinder.Eval(ann, "Active"))
        Assert.Equal("Alpha <span CLASS=""hit"">beta</span>", IXRORIODataBinder.EvalHighLight(ann, "Name", "BETA", "hit"))
        Assert.Equal("Name: Bob", IXRORIODataBinder.EvalTitle(ann.Friends(0), "Name", "Name", "{0}: {1}"))
        Assert.Throws(Of Exception)(Function() IXRORIODataBinder.Eval(ann, "Missing"))
    End Sub

    <Fact>
    Public Sub TabsSelectOnlyAnotherTabInRange()
        Dim tabs = Hosted(New IXRORIOTabs())
        HttpContext.Current = New HttpContext(New HttpRequest("Default.aspx", "http://localhost/Default.aspx", ""), New HttpResponse(TextWriter.Null))
        tabs.AddItem("One") : tabs.AddItem("Two") : tabs.AddItem("Three")
        Dim changes As New List(Of String)
        AddHandler tabs.SelectedIndexChanged, Sub(sender, e) changes.Add(e.BeforeIndex & ">" & e.Index)
        tabs.RaisePostBackEvent("select=2")
        tabs.RaisePostBackEvent("select=5")
        tabs.RaisePostBackEvent("SELECT=2")
        Assert.Equal({"0>2"}, changes)
        Assert.Equal(2, tabs.SelectIndex)
        HttpContext.Current = Nothing
    End Sub

    <Fact>
    Public Sub SplitterTakesOnlyPositiveSizes()
        Dim splitter As New IXRORIOSplitter()
        Dim sizes As New List(Of Integer)
        AddHandler splitter.SizeChanged, Sub(sender, width) sizes.Add(width)
        splitter.RaiseCallbackEvent("SIZE=240")
        splitter.RaiseCallbackEvent("size=0")
        splitter.RaiseCallbackEvent("size=1=2")
        Assert.Equal({240}, sizes)
        Assert.Equal(240, splitter.Leftvalue)
    End Sub

    <Fact>
    Public Sub ModalPopupRendersItsContentWhenItCanBeOpened()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("de-DE")
        Dim popup = Hosted(New IXRORIOModalPopup() With {.ID = "Popup", .BoxWidthPixel = 301})
        popup.Controls.Add(New LiteralControl("content"))
        Dim html = Rendered(popup)
        Threading.Thread.CurrentThread.CurrentCulture = culture
        Assert.Contains("margin-left: -150.5px", html)
        Assert.Contains("content", html)
        popup.AutoClose = False
        Assert.DoesNotContain("content", Rendered(popup))
        popup.ShowPopup()
        Assert.Contains("content", Rendered(popup))
        popup.HidePopup()
        Assert.DoesNotContain("content", Rendered(popup))
    End Sub

    <Fact>
    Public Sub RoundButtonImageClicksTheButton()
        Dim button = Hosted(New RoundButton() With {.ID = "Go", .ButtonImageCss = "ico"})
        Assert.Contains("<div class=""pcsbutton blue""><input", Rendered(button))
        Assert.Contains("<span class=""ico"" onclick=""document.getElementById('Go').click();""></span></div>", Rendered(button))
        button.Enabled = False
        Assert.Contains("<div class=""pcsbutton disable"">", Rendered(button))
    End Sub

    Private Class RequiredValidator
        Inherits IXRORIORequiredFieldValidator
        Public Sub Check()
            OnLoad(EventArgs.Empty)
            Validate()
            OnPreRender(EventArgs.Empty)
        End Sub
    End Class

    Private Class NumberValidator
        Inherits IXRORIOCustomValidator
        Public Sub Check()
            OnLoad(EventArgs.Empty)
            Validate()
            OnPreRender(EventArgs.Empty)
        End Sub
    End Class

    <Fact>
    Public Sub ValidatorsMarkTheFieldWhileItFails()
        Dim field As New TextBox() With {.ID = "Number", .CssClass = "field"}
        Dim required As New RequiredValidator() With {.ControlToValidate = "Number", .CssClassControlError = "error", .CssClassControlDefault = "field", .ControlFocusOnInvalid = "Elsewhere", .EnableClientScript = False}
        Dim number As New NumberValidator() With {.ControlToValidate = "Number", .CssClassControlError = "error", .CssClassControlDefault = "field", .ControlFocusOnInvalid = "Elsewhere", .EnableClientScript = False}
        AddHandler number.ServerValidate, Sub(source, e) e.IsValid = Integer.TryParse(e.Value, Nothing)
        Hosted(field, required, number)
        required.Check()
        Assert.False(required.IsValid)
        Assert.Equal("error", field.CssClass)
        field.Text = "abc"
        required.Check()
        number.Check()
        Assert.True(required.IsValid)
        Assert.False(number.IsValid)
        Assert.Equal("error", field.CssClass)
        field.Text = "42"
        required.Check()
        number.Check()
        Assert.True(number.IsValid)
        Assert.Equal("field", field.CssClass)
        Assert.Null(field.Attributes("onChange"))
    End Sub

    <Fact>
    Public Sub CheckBoxAndImageListRaiseTheirCommand()
        Dim commands As New List(Of String)
        Dim check As New IXRORIOCheckBox() With {.CommandName = "Toggle", .CommandArgument = "7"}
        AddHandler check.Command, Sub(sender, e) commands.Add(e.CommandName & " " & CStr(e.CommandArgument))
        check.RaisePostBackEvent("")
        Dim images = Hosted(New IXRORIOImageDropDownList() With {.CommandName = "Pick", .CommandArgTemplate = "{0}:{1}"})
        AddHandler images.Command, Sub(sender, e) commands.Add(e.CommandName & " " & CStr(e.CommandArgument))
        images.AddItem("German", "de", "flag_1031.png")
        images.AddItem("", "xx", "")
        images.AddItem("English", "en", "flag_1033.png")
        images.SelectedIndex = 1
        CType(images, IPostBackDataHandler).RaisePostDataChangedEvent()
        Assert.Equal({"Toggle 7", "Pick 1:en"}, commands)
        Assert.Equal("flag_1033.png", images.Items(1).Attributes("title"))
    End Sub

    <Fact>
    Public Sub GroupBoxMenuSwitchesTheLanguageShown()
        Dim german As New IXRORIOFlagTextBox() With {.CurrentEditLCID = 1031}
        Dim english As New IXRORIOFlagTextBox() With {.CurrentEditLCID = 1033}
        Dim englishChoice As New IXRORIOFlagDropDown() With {.CurrentEditLCID = 1033}
        Dim group = Hosted(New IXRORIOGroupBox() With {.ID = "Group"})
        group.Controls.Add(german) : group.Controls.Add(english) : group.Controls.Add(englishChoice)
        group.RaisePostBackEvent("1031")
        Assert.True(german.Visible)
        Assert.False(english.Visible)
        group.RaisePostBackEvent("1033")
        Assert.False(german.Visible)
        Assert.True(english.Visible AndAlso englishChoice.Visible)
        Dim html = Rendered(group)
        Assert.Matches("<td class=""tablanguage""><a [^>]*>DE</a></td><td class=""tablanguage selectedTablanguage""><a [^>]*1033[^>]*>EN</a></td>", html)
    End Sub

    Private Class PicturePanel
        Inherits IXRORIOPicturePanel
        Public Overloads Sub Init()
            OnInit(EventArgs.Empty)
        End Sub
        Public Sub Loaded()
            OnLoad(EventArgs.Empty)
        End Sub
    End Class

    Public Class Picture
        Public Property Id As Guid
        Public Property Name As String
    End Class

    <Fact>
    Public Sub PicturePanelListsPicturesWithIdAndName()
        Dim panel = Hosted(New PicturePanel() With {.ID = "Pictures", .DataIdField = "Id", .DataNameField = "Name", .UploadPath = "/srv/pictures", .PanelHeight = Unit.Pixel(200)})
        Assert.Equal("/srv/pictures", panel.UploadPath)
        panel.Init()
        Dim id = Guid.NewGuid()
        panel.DataSource = {New Picture With {.Id = id, .Name = "Sea"}, New Picture With {.Id = Guid.Empty, .Name = "None"}, New Picture With {.Id = Guid.NewGuid()}}
        panel.DataBind()
        panel.DataBind()
        Assert.Equal(1, panel.ImageSet.Count)
        Dim html = Rendered(panel)
        Assert.Contains("SelectItem=" & id.ToString("N"), html)
        Assert.Contains("height:200px;", html)
    End Sub

    <Fact>
    Public Sub PicturePanelMarksThePostedPictureAndLabelsItByName()
        Dim panel = Hosted(New PicturePanel() With {.ID = "Pictures", .DataIdField = "Id", .DataNameField = "Name", .CssClassSelecterImageSelect = "chosen"})
        panel.Init()
        Dim id = Guid.NewGuid()
        AddHandler panel.RequestDataSource, Sub() panel.DataSource = {New Picture With {.Id = Guid.NewGuid(), .Name = "Sea"}, New Picture With {.Id = id, .Name = "Hill"}}
        ' Any postback (marked as the page marks a posted form) lists the pictures again.
        GetType(Page).GetField("isPostBack", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(panel.Page, True)
        panel.Loaded()
        Assert.Contains("<span>Sea</span>", Rendered(panel))
        panel.RaisePostBackEvent("SelectItem=" & id.ToString("N"))
        Dim html = Rendered(panel)
        Assert.Matches("<a [^>]*class=""chosen""[^>]*SelectItem=" & id.ToString("N") & "[^>]*><span>Hill</span></a>", html)
        Assert.Single(Text.RegularExpressions.Regex.Matches(html, "class=""chosen"""))
    End Sub

    <Fact>
    Public Sub RangeConvertersTurnBlankTextIntoAnEmptyRange()
        Dim fromConverter As New RangeConverters.RangeFromConverter()
        Dim toConverter As New RangeConverters.RangeToConverter()
        Assert.IsType(Of TORBELIO.Terminal.WebSite.RangeFrom)(fromConverter.ConvertFrom(Nothing, Nothing, "  "))
        Assert.IsType(Of TORBELIO.Terminal.WebSite.RangeTo)(toConverter.ConvertFrom(Nothing, Nothing, ""))
        Assert.Equal("", toConverter.ConvertTo(Nothing, Nothing, New TORBELIO.Terminal.WebSite.RangeTo, GetType(String)))
        Assert.True(fromConverter.CanConvertFrom(GetType(String)))
        Assert.Throws(Of NotSupportedException)(Function() fromConverter.ConvertFrom(Nothing, Nothing, "x"))
    End Sub
End Class
