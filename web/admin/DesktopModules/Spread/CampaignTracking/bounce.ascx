<%@ Control Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_CampaignTracking_Bounce" %>
<asp:Label ID="lbReferer" runat="server" Visible="false" />
<asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:DefConnStr %>"
  SelectCommand="SELECT b.subscriber_id, b.subscriber_email, s.status_id, b.delivery_status, b.diagnostic_code, b.chkdate FROM newslettersystem_bounce b JOIN NewsLetterSystem_Subscriber s ON s.subscriber_id = b.subscriber_id WHERE b.campaign_id = @campid ORDER BY b.chkdate">
  <SelectParameters>
    <asp:QueryStringParameter Name="campid" QueryStringField="campid" Type="Int32" />
  </SelectParameters>
</asp:SqlDataSource>
<asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" PageSize="10" EmptyDataText="None.">
  <Columns>
    <asp:TemplateField HeaderText="Subscriber" SortExpression="subscriber_email">
      <ItemTemplate><asp:HyperLink ID="hlSubscriber" runat="server" Text='<%# getText() %>' NavigateUrl='<%# getURL() %>' /></ItemTemplate>
    </asp:TemplateField>
    <asp:BoundField DataField="delivery_status" HeaderText="Status" SortExpression="delivery_status" />
    <asp:BoundField DataField="diagnostic_code" HeaderText="Diagnostic" SortExpression="diagnostic_code" />
    <asp:BoundField DataField="chkdate" HeaderText="Date" SortExpression="chkdate" />
  </Columns>
</asp:GridView>
Rows per page: <asp:DropDownList ID="ddlRecord" runat="server" AutoPostBack="true">
  <asp:ListItem>10</asp:ListItem>
  <asp:ListItem>20</asp:ListItem>
  <asp:ListItem>50</asp:ListItem>
</asp:DropDownList>
<asp:Button ID="bPrevious" runat="server" Text="Previous" />
