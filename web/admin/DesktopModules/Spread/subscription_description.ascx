<%@ Control Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_Subscription_Description" %>
<asp:Label ID="lbReferer" runat="server" Visible="False" />
<p>
  <asp:HyperLink ID="hlinkHome" runat="server" Text="Subscription lists" />
  <asp:HyperLink ID="hlinkSubscriber" runat="server" Text="Subscribers" />
  <asp:HyperLink ID="hlinkSubscription" runat="server" Text="Rename" />
</p>
<h2><asp:Label ID="lbSubscription" runat="server" /></h2>
Description:<br />
<asp:TextBox ID="tbDescription" runat="server" TextMode="MultiLine" Rows="6" Columns="60" /><br />
<asp:Button ID="bPrevious" runat="server" Text="Back" />
<asp:Button ID="bSave" runat="server" Text="Save" />
<asp:Label ID="lbResult" runat="server" />
