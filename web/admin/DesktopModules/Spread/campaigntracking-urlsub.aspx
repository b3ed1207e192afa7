<%@ Page Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_CampaignTrackingURLSub" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<%@ Register TagPrefix="spread" TagName="URLSub" Src="~/DesktopModules/Spread/CampaignTracking/URLSub.ascx" %>
<html>
<head><title>Who clicked</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<h2>Subscribers who clicked the link</h2>
<spread:URLSub ID="CampaignTracking_URLSub1" runat="server" />
</form>
</body>
</html>
