<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/IXRORIOMaster.Master" Inherits="TORBELIO.RDPWeb.RDPInterface.Pages.Page_Plugin" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<img id="PluginSrvImg" runat="server" alt="" />
<asp:Label ID="WaitText" runat="server" />
<asp:Panel ID="PluginHolder" runat="server" />
</asp:Content>
