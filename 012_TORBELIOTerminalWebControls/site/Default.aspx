<%@ Page Language="C#" %>
<%@ Register Assembly="TORBELIOTerminalWebControls" Namespace="TORBELIO.Terminal.WebControls" TagPrefix="x" %>
<%@ Import Namespace="TORBELIO.Terminal.WebControls" %>
<script runat="server">
// Example page for the 012 controls: the data and the handlers that show each control's events.
public class Person { public Guid Id { get; set; } public string Name { get; set; } public string City { get; set; } public bool Active { get; set; } }
static readonly Person[] People = Array.ConvertAll(new[] { "Anna", "Bert", "Carl", "Dora", "Emil", "Anton", "Berta", "Zoe" },
    n => new Person { Id = Guid.NewGuid(), Name = n, City = n + "stadt", Active = n.Length == 4 });
protected Person Current = People[0];

void Page_Load(object sender, EventArgs e) {
    if (!IsPostBack) {
        List.DataSource = People; List.DataBind();
        Pictures.DataSource = People; Pictures.DataBind();
        Tabs.AddItem("First"); Tabs.AddItem("Second"); Tabs.AddItem("Third");
        Images.AddItem("German", "de", "images/flags/flag_1031.png"); Images.AddItem("English", "en", "images/flags/flag_1033.png");
        PersonForm.DataBind();
    }
    if (Session["split"] != null) Result.Text = "Splitter width " + Session["split"];
}
void List_Request(object sender, EventArgs e) { List.DataSource = People; }
void List_Select(object sender, EventArgs e) { Result.Text = "Selected " + ((Person)List.SelectItem).Name; }
void Pictures_Request(object sender, EventArgs e) { Pictures.DataSource = People; }
void Split_Script(object sender, string script) { ClientScript.RegisterStartupScript(GetType(), "split", script, true); }
void Split_Size(object sender, int width) { Session["split"] = width; }
void Tabs_Changed(object sender, IXRORIOTabs.IXRORIOTabEventargs e) { Result.Text = "Tab " + e.BeforeIndex + " to " + e.Index; }
void Open_Click(object sender, EventArgs e) { Popup.ShowPopup(); }
void Close_Click(object sender, EventArgs e) { Popup.HidePopup(); }
void Number_Validate(object source, ServerValidateEventArgs e) { int n; e.IsValid = int.TryParse(e.Value, out n); }
void Check_Click(object sender, EventArgs e) { Result.Text = Page.IsValid ? "Valid" : "Invalid"; }
void Save_Click(object sender, EventArgs e) {
    var p = new Person { Name = PName.Text, City = PCity.Text };
    Result.Text = IXRORIODataBinder.EvalTitle(p, "Name", "Name", "{0}: {1}") + ", " + IXRORIODataBinder.EvalTitle(p, "City", "City", "{0}: {1}");
}
void Control_Command(object sender, CommandEventArgs e) { Result.Text = "Command " + e.CommandName + " " + e.CommandArgument; }
</script>
<html>
<head><title>Web controls</title></head>
<body>
<form id="Main" runat="server">
<p><asp:Label ID="Result" runat="server" /></p>

<x:IXRORIOListData ID="List" runat="server" DataTextField="Name" DataSortField="Name" DataIdentyField="Name"
    Pagging="true" PageSize="3" ShowLetterList="true" SearchBox="true" ShowSortDirection="true" CanSelect="true"
    NoDataText="No entries" Width="400px" Height="260px" Style="position:relative"
    OnRequestDataSource="List_Request" OnSelectItemChanged="List_Select">
  <LetterItemTemplate><asp:LinkButton runat="server" CommandName="Filter" CommandArgument='<%# Eval("Key") %>'
    Text='<%# Eval("Letter") %>' Enabled='<%# Eval("IsEnable") %>' CssClass='<%# Eval("CssClass") %>' /> </LetterItemTemplate>
  <DataItemTemplate><asp:Label runat="server" Text='<%# Eval("Name") + " (" + Eval("City") + ")" %>' /></DataItemTemplate>
  <DataSelectedItemTemplate><asp:Label runat="server" Font-Bold="true" Text='<%# Eval("Name") %>' /></DataSelectedItemTemplate>
</x:IXRORIOListData>

<div id="PageSplitter"><div>Left</div><div>Right</div></div>
<x:IXRORIOSplitter ID="Split" runat="server" Scriptfile="js/jquery.splitter.js" OnRegisterScript="Split_Script" OnSizeChanged="Split_Size" />

<x:IXRORIOTabs ID="Tabs" runat="server" CssClassTab="tab" CssClassSelectTab="selected" OnSelectedIndexChanged="Tabs_Changed" />
<br style="clear:both" />

<asp:Button ID="Open" runat="server" Text="Open popup" CausesValidation="false" OnClick="Open_Click" />
<x:IXRORIOModalPopup ID="Popup" runat="server" BoxWidthPixel="301" BoxHeightPixel="200">
  Popup content <asp:Button ID="Close" runat="server" Text="Close" CausesValidation="false" OnClick="Close_Click" />
</x:IXRORIOModalPopup>

<p><asp:TextBox ID="Number" runat="server" CssClass="field" />
<x:IXRORIORequiredFieldValidator ID="NumberRequired" runat="server" ControlToValidate="Number" ValidationGroup="check"
    ErrorMessage="Required" CssClassControlError="fielderror" CssClassControlDefault="field" EnableClientScript="false" />
<x:IXRORIOCustomValidator ID="NumberValid" runat="server" ControlToValidate="Number" ValidationGroup="check"
    ErrorMessage="Not a number" CssClassControlError="fielderror" CssClassControlDefault="field" OnServerValidate="Number_Validate" />
<x:RoundButton ID="Check" runat="server" Text="Check" ValidationGroup="check" ButtonImageCss="ico" OnClick="Check_Click" /></p>

<asp:Panel ID="PersonForm" runat="server">
  Name <asp:TextBox ID="PName" runat="server" Text='<%# IXRORIODataBinder.Eval(Current, "Name") %>' />
  City <asp:TextBox ID="PCity" runat="server" Text='<%# IXRORIODataBinder.Eval(Current, "City") %>' />
  Active <asp:Label ID="PActive" runat="server" Text='<%# IXRORIODataBinder.Eval(Current, "Active") %>' />
  <asp:Button ID="Save" runat="server" Text="Save" CausesValidation="false" OnClick="Save_Click" />
</asp:Panel>

<x:IXRORIOGroupBox ID="Group" runat="server" Title="Text per language">
  <x:IXRORIOFlagTextBox ID="TextDe" runat="server" CurrentEditLCID="1031" Text="Hallo" />
  <x:IXRORIOFlagTextBox ID="TextEn" runat="server" CurrentEditLCID="1033" Text="Hello" />
  <x:IXRORIOFlagDropDown ID="ChoiceEn" runat="server" CurrentEditLCID="1033"><asp:ListItem>One</asp:ListItem></x:IXRORIOFlagDropDown>
</x:IXRORIOGroupBox>

<x:IXRORIOCheckBox ID="Flag" runat="server" Text="Flag" AutoPostBack="true" CommandName="Toggle" CommandArgument="1" OnCommand="Control_Command" />
<x:IXRORIOImageDropDownList ID="Images" runat="server" AutoPostBack="true" CommandName="Pick" CommandArgTemplate="{0}:{1}" OnCommand="Control_Command" />
<x:IXRORIOPicturePanel ID="Pictures" runat="server" DataIdField="Id" DataNameField="Name" CssClassSelecterImageSelect="selected" OnRequestDataSource="Pictures_Request" />
</form>
</body>
</html>
