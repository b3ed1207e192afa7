<%@ Control Language="vb" AutoEventWireup="false" Inherits="AddSubscription_Create" %>
<asp:Label ID="lbReferer" runat="server" Visible="False" /><asp:Label ID="lbCurrentName" runat="server" Visible="False" />
<p>
  <asp:HyperLink ID="hlinkHome" runat="server" Text="Subscription lists" />
  <asp:HyperLink ID="hlinkSubscriber" runat="server" Text="Subscribers" />
  <asp:HyperLink ID="hlinkDescription" runat="server" Text="Description" />
</p>
<h2><asp:Label ID="lbSubscription" runat="server" /></h2>
Name: <asp:TextBox ID="tbSubscriptionName" runat="server" Columns="50" />
<asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="tbSubscriptionName" ErrorMessage="* Please enter a name." />
<asp:Label ID="lbExist" runat="server" /><br />
<asp:Button ID="bPrevious" runat="server" Text="Back" CausesValidation="False" />
<asp:Button ID="bNext" runat="server" Text="Next" />
