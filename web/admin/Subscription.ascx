<%@ Control Language="vb" AutoEventWireup="false" Inherits="Subscription" %>
<asp:Label ID="lbSort" runat="server" Visible="False" /><asp:Label ID="lbRow" runat="server" Visible="False" />
<asp:DropDownList ID="ddlSubscription" runat="server" AutoPostBack="True">
  <asp:ListItem>View All But Deleted Subscriptions</asp:ListItem>
  <asp:ListItem>View All Subscriptions</asp:ListItem>
  <asp:ListItem>View Active Subscriptions</asp:ListItem>
  <asp:ListItem>View Invisible Subscriptions</asp:ListItem>
  <asp:ListItem>View Deleted Subscriptions</asp:ListItem>
</asp:DropDownList>
<asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="~/Management/Subscription/AddSubscription.aspx" Text="New subscription list" />
<p>
  <asp:Button ID="bActiveSubscription" runat="server" Text="Active" />
  <asp:Button ID="bInvisible" runat="server" Text="Invisible" />
  <asp:Button ID="bDeleteSubscription" runat="server" Text="Delete" />
  <asp:Button ID="bRename" runat="server" Text="Rename" />
  <asp:Label ID="lbError" runat="server" />
</p>
<asp:Label ID="lbResult" runat="server" />
<asp:DataGrid ID="dgSubscription" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True" PageSize="10">
  <PagerStyle Mode="NumericPages" />
  <Columns>
    <asp:TemplateColumn><ItemTemplate><input type="checkbox" id="dgSubscriptionCheckbox" runat="server" /></ItemTemplate></asp:TemplateColumn>
    <asp:BoundColumn DataField="category_id" HeaderText="Id" SortExpression="category_id" />
    <asp:HyperLinkColumn DataTextField="category_name" DataNavigateUrlField="category_id" DataNavigateUrlFormatString="~/Management/Subscription/SubscriptionDetail.aspx?category_id={0}" HeaderText="Name" SortExpression="category_name" />
    <asp:BoundColumn DataField="subscriber_no" HeaderText="Subscribers" SortExpression="subscriber_no" />
    <asp:BoundColumn DataField="status" HeaderText="Status" SortExpression="status" />
  </Columns>
</asp:DataGrid>
<table id="TABLE2" runat="server"><tr><td>
  <asp:Button ID="bActive2" runat="server" Text="Active" />
  <asp:Button ID="bInvisible2" runat="server" Text="Invisible" />
  <asp:Button ID="bDelete2" runat="server" Text="Delete" />
  <asp:Button ID="bRename2" runat="server" Text="Rename" />
  <asp:Label ID="lbError2" runat="server" />
</td></tr></table>
Rows per page:
<asp:DropDownList ID="ddlRecord" runat="server" AutoPostBack="True">
  <asp:ListItem>10</asp:ListItem><asp:ListItem>20</asp:ListItem><asp:ListItem>50</asp:ListItem><asp:ListItem>100</asp:ListItem>
</asp:DropDownList>
