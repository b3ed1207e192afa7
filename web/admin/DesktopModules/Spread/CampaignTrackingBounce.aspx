<%@ Page Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_CampaignTrackingBounce" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<%@ Register TagPrefix="spread" TagName="RawReportNav" Src="~/DesktopModules/Spread/rawreportnav.ascx" %>
<%@ Register TagPrefix="spread" TagName="Bounce" Src="~/DesktopModules/Spread/CampaignTracking/bounce.ascx" %>
<html>
<head><title>Bounces</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<spread:RawReportNav ID="RawReportNav1" runat="server" />
<h2>Bounced addresses</h2>
<spread:Bounce ID="CampaignTracking_Bounce1" runat="server" />
</form>
</body>
</html>
