<%@ Page Language="vb" AutoEventWireup="false" Inherits="Campaign_Report_CampaignRawDetail" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<%@ Register TagPrefix="spread" TagName="RawReportNav" Src="~/DesktopModules/Spread/rawreportnav.ascx" %>
<%@ Register TagPrefix="spread" TagName="Sent" Src="~/DesktopModules/Spread/CampaignTracking/Sent.ascx" %>
<html>
<head><title>Sent</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<spread:RawReportNav ID="RawReportNav1" runat="server" />
<h2>Sent mails</h2>
<spread:Sent ID="CampaignTracking_Sent1" runat="server" />
</form>
</body>
</html>
