<%@ Page Language="vb" AutoEventWireup="false" Inherits="Management_Subscription_SubscriptionDetail" %>
<html>
<head><title>Subscription list</title></head>
<body>
<form id="form1" runat="server">
<p>
  <asp:HyperLink ID="hlinkHome" runat="server" NavigateUrl="~/Management/Subscription/SubscriptionMgt.aspx" Text="Subscription lists" />
  <asp:HyperLink ID="hlinkUpload" runat="server" Text="Add subscribers" />
  <asp:HyperLink ID="hlinkDescription" runat="server" Text="Description" />
  <asp:HyperLink ID="hlinkRename" runat="server" Text="Rename" />
</p>
<h2><asp:Label ID="lbSubscription" runat="server" /></h2>
Subscribers: <asp:Label ID="lbCount" runat="server" />
<asp:DataGrid ID="dgSubscriber" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="50" DataKeyField="subscriber_id">
  <PagerStyle Mode="NumericPages" />
  <Columns>
    <asp:TemplateColumn><ItemTemplate><input type="checkbox" id="cbSubscriber" runat="server" /></ItemTemplate></asp:TemplateColumn>
    <asp:HyperLinkColumn DataTextField="subscriber_email" DataNavigateUrlField="subscriber_id" DataNavigateUrlFormatString="~/Management/Subscription/SubscriberDetail.aspx?sub_id={0}" HeaderText="E-mail" />
    <asp:BoundColumn DataField="first_name" HeaderText="First name" />
    <asp:BoundColumn DataField="last_name" HeaderText="Last name" />
    <asp:BoundColumn DataField="status" HeaderText="Status" />
    <asp:BoundColumn DataField="added_date" HeaderText="Added" />
  </Columns>
</asp:DataGrid>
<asp:Button ID="bRemove" runat="server" Text="Remove from the list" />
</form>
</body>
</html>
