<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/IXRORIOMaster.Master" Inherits="TORBELIO.RDPWeb.RDPInterface.Pages.Page_Default" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<asp:Repeater ID="ServerListRepeater" runat="server">
<ItemTemplate><a href="<%# Eval("PostbackUrl") %>"><img src="<%# Eval("ImageData") %>" alt="" /> <%# Eval("RessourceName") %></a><br /></ItemTemplate>
</asp:Repeater>
<rdp:TxtCtrl ID="TxtCtrlTitle" runat="server" />
<rdp:TxtCtrl ID="TxtCtrlDesc" runat="server" />
<asp:Image ID="imgsrv" runat="server" />
<input type="checkbox" id="OpenNewWin" runat="server" /><rdp:TxtCtrl ID="TxtCtrl12" runat="server" />
<asp:Button ID="logonremoteButton" runat="server" />
<rdp:TxtCtrl ID="TxtCtrl1" runat="server" />
</asp:Content>
