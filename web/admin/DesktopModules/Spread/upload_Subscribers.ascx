<%@ Control Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_upload_Subscribers" %>
<p>
  <asp:HyperLink ID="hlinkHome" runat="server" Text="Subscription lists" />
  <asp:HyperLink ID="lbSubscription" runat="server" />
</p>
<asp:HyperLink ID="hlinkInstruction" runat="server" Text="Type or paste e-mail addresses, one a line, or comma-separated lines under a header line:" /><br />
<asp:TextBox ID="tbSubscriber" runat="server" TextMode="MultiLine" Rows="10" Columns="60" />
<table id="AddTable" runat="server">
  <tr><td>
    <asp:HyperLink ID="hlinkInstruction2" runat="server" Text="Or import a .txt, .csv or .xls file (Sheet1) whose first row holds the headers: email address, first name, middle name, last name, job title, company name, home phone, address1, address2, address3, city, state, country, postal code, sub postal code, custom field1, custom field2, custom field3." /><br />
    <asp:FileUpload ID="FileUploadSubscriber" runat="server" />
    <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="tbSubscriber" Enabled="False" />
  </td></tr>
  <tr><td><asp:Button ID="bAdd" runat="server" Text="Add" /></td></tr>
</table>
<p>
  <asp:Label ID="lbInvalidEmail" runat="server" />
  <asp:Label ID="lbCount" runat="server" />
  <asp:Label ID="lbUnsubscribedEmail" runat="server" />
  <asp:Label ID="lbPending" runat="server" />
</p>
<asp:HyperLink ID="hlReturn" runat="server" Text="Back to the list" />
