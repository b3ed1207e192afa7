<%@ Page Language="vb" AutoEventWireup="false" Inherits="DesktopDefault" %>
<%@ Register TagPrefix="spread" TagName="Signin" Src="~/Signin.ascx" %>
<%@ Register TagPrefix="spread" TagName="Announcements" Src="~/Announcements.ascx" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<html>
<head><title>Spread</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<asp:Panel ID="pnlLogin" runat="server">
  <asp:Table ID="Table1" runat="server"><asp:TableRow><asp:TableCell>
    <spread:Signin ID="Signin1" runat="server" />
  </asp:TableCell></asp:TableRow></asp:Table>
</asp:Panel>
<asp:Panel ID="pnlWelcome" runat="server">
  <asp:Table ID="Table4" runat="server"><asp:TableRow><asp:TableCell>
    <h2>Welcome to Spread</h2>
    <ul>
      <li><a href="MyAccount.aspx">My account</a></li>
      <li><a href="Management/Subscription/SubscriptionMgt.aspx">Subscription lists</a></li>
      <li><a href="Management/Campaign/CampaignMgt.aspx">Campaigns</a></li>
      <li><a href="Management/Campaign/AddCampaign.aspx">New campaign</a></li>
      <li><a href="campaignreport.aspx">Campaign reports</a></li>
      <li><a href="templateSetting.aspx">Templates</a></li>
      <li><a href="admin/AdminAnnouncement.aspx">Announcements (Admins)</a></li>
      <li><a href="Admin/ManageUsers.aspx">Users and roles (Admins)</a></li>
      <li><a href="admin/Spread/SpreaderManagement.aspx">Spreaders (Admins)</a></li>
      <li><a href="site-setup.aspx">Site settings (Admins)</a></li>
      <li><a href="admin/Report/AllSentReport.aspx">All sent campaigns (Admins)</a></li>
    </ul>
    <asp:LinkButton ID="lbSignOut" runat="server" Text="Sign out" />
    <spread:Announcements ID="announcementToSpreader" runat="server" ModuleID="2" />
  </asp:TableCell></asp:TableRow></asp:Table>
</asp:Panel>
<asp:Table ID="Table2" runat="server"><asp:TableRow><asp:TableCell>
  <spread:Announcements ID="announcementToPublic" runat="server" ModuleID="1" />
</asp:TableCell></asp:TableRow></asp:Table>
</form>
</body>
</html>
