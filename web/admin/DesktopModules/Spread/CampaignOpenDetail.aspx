<%@ Page Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_CampaignOpenDetail" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<%@ Register TagPrefix="spread" TagName="RawReportNav" Src="~/DesktopModules/Spread/rawreportnav.ascx" %>
<%@ Register TagPrefix="spread" TagName="OpenDetail" Src="~/DesktopModules/Spread/campaignopen_detail.ascx" %>
<html>
<head><title>Opens</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<spread:RawReportNav ID="RawReportNav1" runat="server" />
<h2>Subscribers who opened the campaign</h2>
<spread:OpenDetail ID="CampaignOpen_Detail1" runat="server" />
</form>
</body>
</html>
