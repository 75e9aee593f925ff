<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/IXRORIOMaster.Master" Inherits="TORBELIO.RDPWeb.RDPInterface.Pages.Page_NotSupported" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<rdp:RDPPanel ID="Contentpanel" runat="server" />
</asp:Content>
