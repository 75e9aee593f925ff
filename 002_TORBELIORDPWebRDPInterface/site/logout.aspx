<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/IXRORIOMaster.Master" Inherits="TORBELIO.RDPWeb.RDPInterface.Pages.Page_Logoff" %>
<asp:Content ContentPlaceHolderID="Content" runat="server" />
