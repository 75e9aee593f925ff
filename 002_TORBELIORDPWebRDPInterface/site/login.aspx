<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/IXRORIOMaster.Master" Inherits="TORBELIO.RDPWeb.RDPInterface.Pages.Page_Login" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
<rdp:TxtCtrl ID="TxtLogonDesc" runat="server" Key="Page_Login_Title" />
<rdp:TxtCtrl ID="TxtCtrlTitle" runat="server" />
<rdp:TxtCtrl ID="TxtCtrlDesc" runat="server" />
<rdp:RDPPanel ID="ErrorText" runat="server" Visible="false"><rdp:TxtCtrl ID="ErrorTextTitle" runat="server" /> <asp:Literal ID="ErrorTextDesc" runat="server" /></rdp:RDPPanel>
<rdp:RDPPanel ID="PanelPasswordInput" runat="server">
<asp:TextBox ID="TxtUserName" runat="server" /><rdp:TxtCtrl ID="TxtUserNameError" runat="server" /><br />
<asp:Label ID="PasswordLabel" runat="server" /><rdp:TxtCtrl ID="TxtCtrlPassword" runat="server" />
<asp:TextBox ID="TxtPassword" runat="server" TextMode="Password" /><rdp:TxtCtrl ID="TxtPasswordError" runat="server" /><br />
<input type="checkbox" id="CheckStayLogon" runat="server" /><br />
<asp:Button ID="LogonButton" runat="server" />
</rdp:RDPPanel>
<rdp:RDPPanel ID="RDPPanelToken" runat="server">
<rdp:TxtCtrl ID="TxtCtrlTxtToken" runat="server" /><asp:TextBox ID="TxtToken" runat="server" /><rdp:TxtCtrl ID="TxtCtrlErrorToken" runat="server" />
<asp:Button ID="TokenButton" runat="server" /><asp:Button ID="TokenCancel" runat="server" />
</rdp:RDPPanel>
<rdp:RDPPanel ID="RDPPanelTockenControl" runat="server" />
</asp:Content>
