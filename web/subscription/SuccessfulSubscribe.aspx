<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/SpreaderMaster.Master" Inherits="Spread.subscription.Manager.DesktopModules_Spread_SuccessfulSubscribe" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<meta id="metaRedirect" runat="server" />
<asp:HyperLink ID="hlLogo" runat="server" Visible="false" />
<asp:Panel ID="pSubscribe" runat="server" Visible="false">
<h3>You have been <asp:Label ID="lbType" runat="server" /> successfully.</h3>
</asp:Panel>
<asp:Panel ID="pConfirm" runat="server" Visible="false">
<h3>Thank you. A mail was sent to you: please open the link in it to confirm your subscription.</h3>
</asp:Panel>
<asp:HyperLink ID="hlRedirect" runat="server" Text="Continue" />
</asp:Content>
