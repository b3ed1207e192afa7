<%@ Control Language="vb" AutoEventWireup="false" Inherits="Spread.Web.MenuBar_EmailCampaign_Funtion" %>
<%@ Register TagPrefix="uc1" TagName="UserAccount" Src="~/UserAccount.ascx" %>
<asp:Label ID="lbSort" runat="server" Visible="False" /><asp:Label ID="lbRow" runat="server" Visible="False" /><asp:Label ID="lbLastAction" runat="server" Visible="False" />
<uc1:UserAccount ID="UserAccount1" runat="server" />
<table id="table_tips" runat="server">
  <tr><td colspan="2"><b>First steps</b></td></tr>
  <tr><td><asp:Label ID="lblStepVerify" runat="server" /></td><td><asp:HyperLink ID="HyperLink4" runat="server" NavigateUrl="~/edituser.aspx" Text="Verify a sender e-mail address" /></td></tr>
  <tr><td><asp:Label ID="lblStepSubscription" runat="server" /></td><td><asp:HyperLink ID="hlinkSubscription" runat="server" NavigateUrl="~/Management/Subscription/AddSubscription.aspx" Text="Make a subscription list" /></td></tr>
  <tr><td><asp:Label ID="lblStepCampaign" runat="server" /></td><td><asp:HyperLink ID="HyperLink5" runat="server" NavigateUrl="~/Management/Campaign/AddCampaign.aspx" Text="Make a campaign" /></td></tr>
  <tr><td><asp:Label ID="lblStepSend" runat="server" Text="&#9744;" /></td><td>Send it</td></tr>
  <tr><td><asp:Label ID="lblStepGrow" runat="server" Text="&#9744;" /></td><td><asp:HyperLink ID="HyperLink2" runat="server" NavigateUrl="~/Management/Subscription/SubscribePage.aspx" Text="Grow your lists with a sign-up form" /></td></tr>
</table>
<p><asp:HyperLink ID="HyperLink3" runat="server" NavigateUrl="~/Management/Campaign/AddCampaign.aspx" Text="New campaign" /></p>
<table>
  <tr><td>Show:</td><td>
    <asp:DropDownList ID="ddlViewCampaign" runat="server" AutoPostBack="True">
      <asp:ListItem>View All Campaigns</asp:ListItem>
      <asp:ListItem Selected="True">View All But Deleted Campaigns</asp:ListItem>
      <asp:ListItem>View Sending Campaigns</asp:ListItem>
      <asp:ListItem>View Waiting Campaigns</asp:ListItem>
      <asp:ListItem>View Sent Campaigns</asp:ListItem>
      <asp:ListItem>View Drafted Campaigns</asp:ListItem>
      <asp:ListItem>View Paused Campaigns</asp:ListItem>
    </asp:DropDownList></td></tr>
  <tr><td valign="top">Created:</td><td>
    <asp:RadioButtonList ID="rblDateRange" runat="server" AutoPostBack="True" RepeatLayout="Flow">
      <asp:ListItem Value="DateRange" Selected="True" />
      <asp:ListItem Value="SpecificDateRange" />
    </asp:RadioButtonList>
    (first: a period, second: from a day to a day)<br />
    <asp:DropDownList ID="ddlDateRange" runat="server" AutoPostBack="True">
      <asp:ListItem>All</asp:ListItem>
      <asp:ListItem>Today</asp:ListItem>
      <asp:ListItem>Yesterday</asp:ListItem>
      <asp:ListItem>Last 7 Days</asp:ListItem>
      <asp:ListItem>Last 30 Days</asp:ListItem>
      <asp:ListItem>Last Week</asp:ListItem>
      <asp:ListItem>This Week</asp:ListItem>
      <asp:ListItem>Last Month</asp:ListItem>
      <asp:ListItem>This Month</asp:ListItem>
    </asp:DropDownList><br />
    from <asp:DropDownList ID="ddlStartDate" runat="server" Enabled="False" /><asp:DropDownList ID="ddlStartMonth" runat="server" Enabled="False" /><asp:DropDownList ID="ddlStartYear" runat="server" Enabled="False" />
    to <asp:DropDownList ID="ddlEndDate" runat="server" Enabled="False" /><asp:DropDownList ID="ddlEndMonth" runat="server" Enabled="False" /><asp:DropDownList ID="ddlEndYear" runat="server" Enabled="False" />
    <asp:Button ID="bSearchByDateRange" runat="server" Text="Search" Enabled="False" />
    <asp:Label ID="lbDate" runat="server" /></td></tr>
</table>
<p><b><asp:Label ID="lbResult" runat="server" /></b></p>
<p>
  <asp:Button ID="bPause" runat="server" Text="Pause" />
  <asp:Button ID="bResume" runat="server" Text="Resume" />
  <asp:Button ID="bDelete" runat="server" Text="Delete" />
  <asp:Button ID="bRename" runat="server" Text="Rename" />
  <asp:Label ID="lbError" runat="server" />
</p>
<asp:DataGrid ID="dgEmailCampaign" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True" PageSize="10">
  <PagerStyle Mode="NumericPages" />
  <Columns>
    <asp:TemplateColumn><ItemTemplate><input type="checkbox" id="dgCheckbox" runat="server" /></ItemTemplate></asp:TemplateColumn>
    <asp:BoundColumn DataField="campaign_id" HeaderText="Id" SortExpression="campaign_id" />
    <asp:HyperLinkColumn DataTextField="campaign_name" DataNavigateUrlField="campaign_id" DataNavigateUrlFormatString="~/DesktopModules/Spread/viewcampaign.aspx?campaign_id={0}" HeaderText="Name (view, copy)" SortExpression="campaign_name" />
    <asp:BoundColumn DataField="cdate_created" HeaderText="Created" SortExpression="cdate_created" />
    <asp:BoundColumn DataField="status" HeaderText="Status" SortExpression="status" />
    <asp:BoundColumn DataField="schedule" HeaderText="Schedule" SortExpression="schedule" />
    <asp:HyperLinkColumn Text="Details" DataNavigateUrlField="campaign_id" DataNavigateUrlFormatString="~/EmailCampaignDetail.aspx?campaign_id={0}" />
    <asp:HyperLinkColumn Text="Content" DataNavigateUrlField="campaign_id" DataNavigateUrlFormatString="~/DesktopModules/Spread/CampaignContent.aspx?campaign_id={0}" />
    <asp:HyperLinkColumn Text="Edit" DataNavigateUrlField="campaign_id" DataNavigateUrlFormatString="~/Campaign/EditCampaign.aspx?campaign_id={0}" />
  </Columns>
</asp:DataGrid>
Rows per page: <asp:DropDownList ID="ddlRecord" runat="server" AutoPostBack="True">
  <asp:ListItem>10</asp:ListItem>
  <asp:ListItem>20</asp:ListItem>
  <asp:ListItem>50</asp:ListItem>
</asp:DropDownList>
<table id="Table2" runat="server"><tr><td>
  <asp:Button ID="bPause2" runat="server" Text="Pause" />
  <asp:Button ID="bResume2" runat="server" Text="Resume" />
  <asp:Button ID="bDelete2" runat="server" Text="Delete" />
  <asp:Button ID="bRename2" runat="server" Text="Rename" />
  <asp:Label ID="lbError2" runat="server" />
</td></tr></table>
