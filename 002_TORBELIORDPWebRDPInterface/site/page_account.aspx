<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/IXRORIOMaster.Master" Inherits="TORBELIO.RDPWeb.RDPInterface.Pages.Page_Account" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<rdp:TxtCtrl ID="TxtLogonDesc" runat="server" Key="Page_Account_Title" />
<asp:Label ID="TxtValueName" runat="server" /><br />
<asp:Label ID="TxtValueCompany" runat="server" /><br />
<asp:Label ID="TxtValueEmail" runat="server" /><br />
<asp:Label ID="TxtValueUser" runat="server" /><br />
<asp:Panel ID="passpanel" runat="server">
<rdp:TxtCtrl ID="TxtCtrlDesc" runat="server" />
<asp:TextBox ID="TxtPassword" runat="server" TextMode="Password" />
<asp:TextBox ID="TxtPasswordRetry" runat="server" TextMode="Password" />
<asp:Button ID="SaveButton" runat="server" />
</asp:Panel>
<rdp:RDPPanel ID="ErrorText" runat="server" Visible="false"><asp:Image ID="ErrorImg" runat="server" /><rdp:TxtCtrl ID="ErrorTextTitle" runat="server" /> <asp:Literal ID="ErrorTextDesc" runat="server" /></rdp:RDPPanel>
</asp:Content>
