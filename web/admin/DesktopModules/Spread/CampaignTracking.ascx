<%@ Control Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_CampaignTracking" %>
<asp:Label ID="lbSort" runat="server" Visible="false" />
<asp:Label ID="lbRow" runat="server" Visible="false" />
<asp:GridView ID="gvTracking" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" PageSize="10" EmptyDataText="None.">
  <Columns>
    <asp:HyperLinkField DataTextField="campaign_name" HeaderText="Campaign" SortExpression="campaign_name"
      DataNavigateUrlFields="campaign_id" DataNavigateUrlFormatString="~/Campaign/Report/CampaignRawDetail.aspx?campid={0}" />
    <asp:BoundField DataField="status" HeaderText="Status" SortExpression="status" />
    <asp:BoundField DataField="sent_date" HeaderText="Last sent" SortExpression="sent_date" />
    <asp:BoundField DataField="total_sent" HeaderText="Sent" SortExpression="total_sent" />
    <asp:BoundField DataField="total_failed" HeaderText="Failed" SortExpression="total_failed" />
    <asp:HyperLinkField DataTextField="total_opened" HeaderText="Opened" SortExpression="total_opened"
      DataNavigateUrlFields="campaign_id" DataNavigateUrlFormatString="~/DesktopModules/Spread/CampaignOpenDetail.aspx?campid={0}" />
    <asp:HyperLinkField DataTextField="total_clicked" HeaderText="Clicked" SortExpression="total_clicked"
      DataNavigateUrlFields="campaign_id" DataNavigateUrlFormatString="~/DesktopModules/Spread/CampaignTrackingDetail.aspx?campid={0}" />
    <asp:HyperLinkField DataTextField="total_bounced" HeaderText="Bounced" SortExpression="total_bounced"
      DataNavigateUrlFields="campaign_id" DataNavigateUrlFormatString="~/DesktopModules/Spread/CampaignTrackingBounce.aspx?campid={0}" />
  </Columns>
</asp:GridView>
Rows per page: <asp:DropDownList ID="ddlRecord" runat="server" AutoPostBack="true">
  <asp:ListItem>10</asp:ListItem>
  <asp:ListItem>20</asp:ListItem>
  <asp:ListItem>50</asp:ListItem>
</asp:DropDownList>
