<%@ Control Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_CampaignTracking_Detail" %>
<asp:Label ID="lbSort" runat="server" Visible="false" />
<asp:Label ID="lbRow" runat="server" Visible="false" />
<asp:Label ID="lbReferer" runat="server" Visible="false" />
<asp:GridView ID="gvURLTracking" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" PageSize="10" EmptyDataText="None.">
  <Columns>
    <asp:HyperLinkField DataTextField="url" HeaderText="Link" SortExpression="url"
      DataNavigateUrlFields="link_id" DataNavigateUrlFormatString="~/DesktopModules/Spread/campaigntracking-urlsub.aspx?lid={0}" />
    <asp:BoundField DataField="total_clicks" HeaderText="Clicks" SortExpression="total_clicks" />
    <asp:BoundField DataField="unique_clicks" HeaderText="Subscribers" SortExpression="unique_clicks" />
    <asp:BoundField DataField="last_click" HeaderText="Last click" SortExpression="last_click" />
  </Columns>
</asp:GridView>
Rows per page: <asp:DropDownList ID="ddlRecord" runat="server" AutoPostBack="true">
  <asp:ListItem>10</asp:ListItem>
  <asp:ListItem>20</asp:ListItem>
  <asp:ListItem>50</asp:ListItem>
</asp:DropDownList>
<asp:Button ID="bPrevious" runat="server" Text="Previous" />
