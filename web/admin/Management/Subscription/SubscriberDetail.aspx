<%@ Page Language="vb" AutoEventWireup="false" Inherits="Management_Subscription_SubscriberDetail" %>
<html>
<head><title>Subscriber</title></head>
<body>
<form id="form1" runat="server">
<p><asp:HyperLink ID="hlinkHome" runat="server" NavigateUrl="~/Management/Subscription/SubscriptionMgt.aspx" Text="Subscription lists" /></p>
<h2>Subscriber</h2>
<table>
  <tr><td>Status</td><td><asp:Label ID="lbStatus" runat="server" /></td></tr>
  <tr><td>E-mail</td><td><asp:TextBox ID="tbEmail" runat="server" /></td></tr>
  <tr><td>First name</td><td><asp:TextBox ID="tbFirstName" runat="server" /></td></tr>
  <tr><td>Middle name</td><td><asp:TextBox ID="tbMiddleName" runat="server" /></td></tr>
  <tr><td>Last name</td><td><asp:TextBox ID="tbLastName" runat="server" /></td></tr>
  <tr><td>Job title</td><td><asp:TextBox ID="tbJobTitle" runat="server" /></td></tr>
  <tr><td>Company</td><td><asp:TextBox ID="tbCompanyName" runat="server" /></td></tr>
  <tr><td>Home phone</td><td><asp:TextBox ID="tbHomePhone" runat="server" /></td></tr>
  <tr><td>Address</td><td><asp:TextBox ID="tbAddress1" runat="server" /><br /><asp:TextBox ID="tbAddress2" runat="server" /><br /><asp:TextBox ID="tbAddress3" runat="server" /></td></tr>
  <tr><td>City</td><td><asp:TextBox ID="tbCity" runat="server" /></td></tr>
  <tr><td>State</td><td><asp:TextBox ID="tbState" runat="server" /></td></tr>
  <tr><td>Country</td><td><asp:DropDownList ID="ddlCountry" runat="server" DataTextField="country" DataValueField="country_id" /></td></tr>
  <tr><td>Postal code</td><td><asp:TextBox ID="tbPostalCode" runat="server" /> <asp:TextBox ID="tbSubPostCode" runat="server" /></td></tr>
  <tr><td>Custom fields</td><td><asp:TextBox ID="tbCustomField1" runat="server" /><br /><asp:TextBox ID="tbCustomField2" runat="server" /><br /><asp:TextBox ID="tbCustomField3" runat="server" /></td></tr>
</table>
<asp:Button ID="bSave" runat="server" Text="Save" />
<asp:Label ID="lbResult" runat="server" />
</form>
</body>
</html>
