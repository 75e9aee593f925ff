<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/IXRORIOMaster.Master" Inherits="TORBELIO.RDPWeb.RDPInterface.Pages.Page_SendPass" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<rdp:TxtCtrl ID="TxtLogonDesc" runat="server" Key="Page_SendPass_Title" />
<asp:Panel ID="passpanel" runat="server">
<rdp:TxtCtrl ID="TxtCtrlDesc" runat="server" />
<asp:TextBox ID="TxtUserName" runat="server" />
<asp:TextBox ID="TxtEmailAddress" runat="server" />
<rdp:IXRORIOCaptchaControl ID="IXRORIOCaptchaControl1" runat="server" />
<asp:Button ID="SaveButton" runat="server" OnClientClick="cl();" />
</asp:Panel>
<rdp:RDPPanel ID="ErrorText" runat="server" Visible="false"><asp:Image ID="ErrorImg" runat="server" /><rdp:TxtCtrl ID="ErrorTextTitle" runat="server" /> <asp:Literal ID="ErrorTextDesc" runat="server" /></rdp:RDPPanel>
</asp:Content>
