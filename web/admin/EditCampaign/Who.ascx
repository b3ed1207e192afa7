<%@ Control Language="vb" AutoEventWireup="false" Inherits="EditCampaign_Who" %>
<asp:Label ID="lbReferer" runat="server" Visible="False" />
<table>
  <tr id="hiddenRow1" runat="server"><td>
    <asp:HyperLink ID="hlinkHome" runat="server" Text="Campaigns" />
    <asp:HyperLink ID="hlinkName" runat="server" Text="Name" />
    <asp:HyperLink ID="hlinkTemplate" runat="server" Text="Template" />
    <asp:HyperLink ID="hlinkWhat" runat="server" Text="Content" />
    <asp:HyperLink ID="hlinkWhen" runat="server" Text="Schedule" />
  </td></tr>
  <tr id="hiddenRow2" runat="server"><td><h2>Recipients of <asp:Label ID="lbCampaign" runat="server" /></h2></td></tr>
</table>
<asp:Panel ID="Panel1" runat="server">
  Your subscription lists:
  <asp:DataGrid ID="dgAllSubscription" runat="server" AutoGenerateColumns="False">
    <Columns>
      <asp:TemplateColumn><ItemTemplate><input type="checkbox" id="dgAllCheckbox" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:BoundColumn DataField="category_id" HeaderText="ID" />
      <asp:BoundColumn DataField="category_name" HeaderText="List" />
      <asp:BoundColumn DataField="subscriber_no" HeaderText="Subscribers" />
    </Columns>
  </asp:DataGrid>
  <asp:Button ID="bAdd" runat="server" Text="Add" />
</asp:Panel>
<asp:Panel ID="Panel2" runat="server">
  Lists <asp:Label ID="lbCampaign2" runat="server" /> goes to:
  <asp:DataGrid ID="dgCurrentSubscription" runat="server" AutoGenerateColumns="False">
    <Columns>
      <asp:TemplateColumn><ItemTemplate><input type="checkbox" id="dgCurrentCheckbox" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:BoundColumn DataField="category_id" HeaderText="ID" />
      <asp:BoundColumn DataField="category_name" HeaderText="List" />
      <asp:BoundColumn DataField="subscriber_no" HeaderText="Subscribers" />
    </Columns>
  </asp:DataGrid>
  <asp:Button ID="BRemove" runat="server" Text="Remove" />
</asp:Panel>
<asp:Button ID="bBack" runat="server" Text="Back" />
<asp:Button ID="bNext" runat="server" Text="Next" />
