<%@ Control Language="vb" AutoEventWireup="false" Inherits="Spread.subscription.Manager.SpreaderInfo" %>
<p>
<asp:Label ID="lbContactUs" runat="server" Visible="false" Text="Contact us:<br />" />
<asp:Label ID="lbCompany" runat="server" Visible="false" />
<asp:Label ID="lbAddress" runat="server" Visible="false" /><asp:Label ID="lbCity" runat="server" Visible="false" /><asp:Label ID="lbCountry" runat="server" Visible="false" />
<asp:Label ID="lbBR" runat="server" />
<asp:Label ID="lbPhone" runat="server" Visible="false" Text="Phone: " />
<asp:Label ID="lbFax" runat="server" Visible="false" Text=" Fax: " />
<asp:Label ID="lbWeb" runat="server" Visible="false" Text=" Web: " />
<asp:Label ID="lbBR2" runat="server" />
<asp:HyperLink ID="hlSpread" runat="server" Text="Powered by Spread" />
</p>
