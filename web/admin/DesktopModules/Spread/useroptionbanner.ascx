<%@ Control Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_UserOptionBanner" %>
<p>
<asp:HyperLink ID="hlinkInfo" runat="server" NavigateUrl="~/MyAccount.aspx" Text="My account" /> |
<asp:HyperLink ID="hlinkVerifyEmail" runat="server" NavigateUrl="~/edituser.aspx" Text="Details and e-mail" /> |
<asp:HyperLink ID="hlinkPassword" runat="server" NavigateUrl="~/EditUserPassword.aspx" Text="Password" /> |
<asp:HyperLink ID="hlinkDoubleOptIn" runat="server" NavigateUrl="~/DoubleOptIn.aspx" Text="Double opt-in" /> |
<asp:HyperLink ID="hlinkSetting" runat="server" NavigateUrl="~/MyAccount/usersetting.aspx" Text="Settings" /> |
<asp:HyperLink ID="hlinkPayment" runat="server" NavigateUrl="~/Payment.aspx" Text="Payment" />
</p>
