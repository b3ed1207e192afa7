<%@ Page Language="vb" AutoEventWireup="false" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<%@ Register TagPrefix="spread" TagName="Campaigns" Src="~/MenuBar/EmailCampaign/Funtion.ascx" %>
<html>
<head><title>Campaigns</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<h2>Campaigns</h2>
<spread:Campaigns ID="MenuBar_EmailCampaign_Funtion1" runat="server" />
</form>
</body>
</html>
