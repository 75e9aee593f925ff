<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/IXRORIOMaster.Master" Inherits="TORBELIO.RDPWeb.RDPInterface.Pages.Page_Support" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<rdp:TxtCtrl ID="TxtLogonDesc" runat="server" Key="Page_Support_Title" />
<rdp:TxtCtrl ID="LogonServer" runat="server" />
<rdp:RDPPanel ID="Contentpanel" runat="server" />
</asp:Content>
