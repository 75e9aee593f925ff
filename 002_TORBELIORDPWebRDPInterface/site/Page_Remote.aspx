<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/IXRORIOMaster.Master" Inherits="TORBELIO.RDPWeb.RDPInterface.Pages.Page_Remote" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<rdp:RDPDivLabel ID="serverIdlabel" runat="server" />
<rdp:RDPDivLabel ID="progIdlabel" runat="server" />
<rdp:RDPDivLabel ID="nameIdlabel" runat="server" />
<rdp:RDPDropdownMenu ID="RDPMenu" runat="server" />
<rdp:RDPWebViewer ID="remoteviewer" runat="server" />
</asp:Content>
