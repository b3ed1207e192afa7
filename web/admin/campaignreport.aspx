<%@ Page Language="vb" AutoEventWireup="false" Inherits="campaignReport" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<%@ Register TagPrefix="spread" TagName="CampaignTracking" Src="~/DesktopModules/Spread/CampaignTracking.ascx" %>
<html>
<head><title>Campaign reports</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<h2>Campaign reports</h2>
<spread:CampaignTracking ID="CampaignTracking1" runat="server" />
</form>
</body>
</html>
