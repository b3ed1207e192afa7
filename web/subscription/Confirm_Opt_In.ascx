<%@ Control Language="vb" AutoEventWireup="false" Inherits="Spread.subscription.Manager.DesktopModules_Spread_Confirm_Opt_In" %>
<meta id="metaRedirect" runat="server" />
<asp:HyperLink ID="hlLogo" runat="server" Visible="false" />
<h3>Your subscription could not be confirmed.</h3>
<asp:Label ID="lbEnquiry" runat="server" Visible="false" Text="For enquiries please write to " />
<asp:HyperLink ID="hlEmail" runat="server" /><br />
<asp:HyperLink ID="hlRedirect" runat="server" Visible="false" Text="Continue" />
