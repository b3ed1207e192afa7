<%@ Page Language="vb" AutoEventWireup="false" ValidateRequest="false" Inherits="DesktopModules_Spread_ViewCampaign" %>
<html>
<head><title>Campaign</title></head>
<body>
<form id="form1" runat="server">
<asp:HyperLink ID="HLback" runat="server" Text="Back to the campaigns" />
<h2><asp:Label ID="TBCampaign" runat="server" /></h2>
<table>
  <tr><td>From:</td><td><asp:Label ID="lbEmail" runat="server" /></td></tr>
  <tr><td>Subject:</td><td><asp:Label ID="lbSubject" runat="server" /></td></tr>
</table>
<p>Copy as: <asp:TextBox ID="TCampaignName" runat="server" />
  <asp:Button ID="create" runat="server" Text="Copy" />
  <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="TCampaignName" ErrorMessage="* Please enter a name." />
  <asp:Label ID="LBmsg" runat="server" Visible="False" /></p>
<p>Content (HTML):<br /><asp:TextBox ID="Lhtml" runat="server" TextMode="MultiLine" ReadOnly="True" Rows="15" Columns="80" /></p>
<p>Report:</p>
<asp:GridView ID="gvReport" runat="server" AutoGenerateColumns="True" />
<p>Subscription lists:</p>
<asp:GridView ID="gvSubscription" runat="server" AutoGenerateColumns="False">
  <Columns>
    <asp:BoundField DataField="category_name" HeaderText="List" />
    <asp:BoundField DataField="subscriber_no" HeaderText="Subscribers" />
  </Columns>
</asp:GridView>
</form>
</body>
</html>
