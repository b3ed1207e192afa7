<%@ Control Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_CampaignTracking_Sent" %>
<asp:Label ID="lbSort" runat="server" Visible="false" />
<asp:Label ID="lbRow" runat="server" Visible="false" />
<asp:Label ID="lbReferer" runat="server" Visible="false" />
<asp:GridView ID="gvSubscriber" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" PageSize="10" EmptyDataText="None.">
  <Columns>
    <asp:TemplateField HeaderText="Subscriber" SortExpression="subscriber_email">
      <ItemTemplate><asp:HyperLink ID="hlSubscriber" runat="server" Text='<%# getText() %>' NavigateUrl='<%# getURL() %>' /></ItemTemplate>
    </asp:TemplateField>
    <asp:BoundField DataField="sending_status_time" HeaderText="Sent" SortExpression="sending_status_time" />
    <asp:BoundField DataField="sent_status_id" HeaderText="Result (1 sent, -1 failed)" SortExpression="sent_status_id" />
  </Columns>
</asp:GridView>
Rows per page: <asp:DropDownList ID="ddlRecord" runat="server" AutoPostBack="true">
  <asp:ListItem>10</asp:ListItem>
  <asp:ListItem>20</asp:ListItem>
  <asp:ListItem>50</asp:ListItem>
</asp:DropDownList>
<asp:Button ID="bPrevious" runat="server" Text="Previous" />
