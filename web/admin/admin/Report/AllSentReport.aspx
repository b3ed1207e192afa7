<%@ Page Language="vb" AutoEventWireup="false" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<%@ Register TagPrefix="spread" TagName="AllSentReport" Src="~/DesktopModules/Spread/Management/AllSentReport.ascx" %>
<html>
<head><title>All sent campaigns</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<h2>All sent campaigns</h2>
<spread:AllSentReport ID="AllSentReport1" runat="server" />
</form>
</body>
</html>
