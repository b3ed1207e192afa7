<%@ Control Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_DateControl" %>
<asp:RadioButtonList ID="rblDateRange" runat="server" AutoPostBack="true" RepeatDirection="Horizontal">
  <asp:ListItem Value="DateRange" Text="Date range" Selected="True" />
  <asp:ListItem Value="SpecificDateRange" Text="Specific dates" />
</asp:RadioButtonList>
<asp:DropDownList ID="ddlDateRange" runat="server">
  <asp:ListItem>All</asp:ListItem>
  <asp:ListItem>Today</asp:ListItem>
  <asp:ListItem>Yesterday</asp:ListItem>
  <asp:ListItem>Last 7 Days</asp:ListItem>
  <asp:ListItem>Last Week</asp:ListItem>
  <asp:ListItem>This Week</asp:ListItem>
  <asp:ListItem>Last Month</asp:ListItem>
  <asp:ListItem>This Month</asp:ListItem>
</asp:DropDownList><br />
From <asp:DropDownList ID="ddlStartDate" runat="server" Enabled="false" /><asp:DropDownList ID="ddlStartMonth" runat="server" Enabled="false" /><asp:DropDownList ID="ddlStartYear" runat="server" Enabled="false" />
to <asp:DropDownList ID="ddlEndDate" runat="server" Enabled="false" /><asp:DropDownList ID="ddlEndMonth" runat="server" Enabled="false" /><asp:DropDownList ID="ddlEndYear" runat="server" Enabled="false" />
