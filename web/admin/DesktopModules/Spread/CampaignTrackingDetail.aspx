<%@ Page Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_CampaignTrackingDetail" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<%@ Register TagPrefix="spread" TagName="RawReportNav" Src="~/DesktopModules/Spread/rawreportnav.ascx" %>
<%@ Register TagPrefix="spread" TagName="Detail" Src="~/DesktopModules/Spread/campaigntracking_detail.ascx" %>
<html>
<head><title>Clicks</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<spread:RawReportNav ID="RawReportNav1" runat="server" />
<h2>Clicks per link</h2>
<spread:Detail ID="CampaignTracking_Detail1" runat="server" />
</form>
</body>
</html>
