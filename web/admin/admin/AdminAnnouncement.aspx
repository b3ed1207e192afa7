<%@ Page Language="vb" AutoEventWireup="false" Inherits="admin_AdminAnnouncement" %>
<%@ Register TagPrefix="spread" TagName="Announcements" Src="~/Announcements.ascx" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<html>
<head><title>Announcements</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<asp:Table ID="Table3" runat="server"><asp:TableRow><asp:TableCell>
  <asp:Panel ID="pnlEditAnctPublic" runat="server">
    <h3>To the public</h3>
    <spread:Announcements ID="EditAnnouncementToPublic" runat="server" ModuleID="1" Editable="true" />
  </asp:Panel>
  <h3>To spreaders</h3>
  <spread:Announcements ID="EditAnnouncementToSpreader" runat="server" ModuleID="2" Editable="true" />
</asp:TableCell></asp:TableRow></asp:Table>
</form>
</body>
</html>
