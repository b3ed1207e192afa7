<%@ Control Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_Management_AllSentReport" %>
<asp:SqlDataSource ID="SqlDataSource2" runat="server" ConnectionString="<%$ ConnectionStrings:DefConnStr %>"
  SelectCommand="SELECT DISTINCT r.email FROM Spread_Report_Sent r WHERE r.email IS NOT NULL ORDER BY r.email" />
<asp:SqlDataSource ID="SqlDataSource3" runat="server" ConnectionString="<%$ ConnectionStrings:DefConnStr %>"
  SelectCommand="SELECT cs.status_id, cs.status FROM NewsLetterSystem_CampaignStatus cs ORDER BY cs.status_id" />
<asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:DefConnStr %>" DataSourceMode="DataSet"
  SelectCommand="SELECT r.campaign_id, r.email, r.campaign_name, r.status_id, r.sent_date, r.total_sent, r.total_failed, r.total_opened, r.total_clicked, r.total_bounced, r.total_spam, r.total_unsubscribed FROM Spread_Report_Sent r ORDER BY r.campaign_id DESC" />
User: <asp:DropDownList ID="ddlfilterUser" runat="server" DataSourceID="SqlDataSource2" DataTextField="email" DataValueField="email" />
Status: <asp:DropDownList ID="ddlfilterStatus" runat="server" DataSourceID="SqlDataSource3" DataTextField="status" DataValueField="status_id" />
<asp:Button ID="btnFilter" runat="server" Text="Filter" />
<asp:GridView ID="gvReport" runat="server" DataSourceID="SqlDataSource1" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" PageSize="10" EmptyDataText="None.">
  <Columns>
    <asp:BoundField DataField="campaign_id" HeaderText="ID" SortExpression="campaign_id" />
    <asp:BoundField DataField="email" HeaderText="User" SortExpression="email" />
    <asp:BoundField DataField="campaign_name" HeaderText="Campaign" SortExpression="campaign_name" />
    <asp:TemplateField HeaderText="Status" SortExpression="status_id">
      <ItemTemplate><%# GetStatusName(Eval("status_id")) %></ItemTemplate>
    </asp:TemplateField>
    <asp:BoundField DataField="sent_date" HeaderText="Last sent" SortExpression="sent_date" />
    <asp:BoundField DataField="total_sent" HeaderText="Sent" SortExpression="total_sent" />
    <asp:BoundField DataField="total_failed" HeaderText="Failed" SortExpression="total_failed" />
    <asp:BoundField DataField="total_opened" HeaderText="Opened" SortExpression="total_opened" />
    <asp:BoundField DataField="total_clicked" HeaderText="Clicked" SortExpression="total_clicked" />
    <asp:BoundField DataField="total_bounced" HeaderText="Bounced" SortExpression="total_bounced" />
    <asp:BoundField DataField="total_spam" HeaderText="Spam reports" SortExpression="total_spam" />
    <asp:BoundField DataField="total_unsubscribed" HeaderText="Unsubscribed" SortExpression="total_unsubscribed" />
  </Columns>
</asp:GridView>
Rows per page: <asp:DropDownList ID="ddlRecord" runat="server" AutoPostBack="true">
  <asp:ListItem>10</asp:ListItem>
  <asp:ListItem>20</asp:ListItem>
  <asp:ListItem>50</asp:ListItem>
</asp:DropDownList>
