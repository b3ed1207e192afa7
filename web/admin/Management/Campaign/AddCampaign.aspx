<%@ Page Language="vb" AutoEventWireup="false" Inherits="AddCampaign" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<%@ Register TagPrefix="spread" TagName="Create" Src="~/AddCampaign/Create.ascx" %>
<html>
<head><title>Campaign: name</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<spread:Create ID="AddCampaign_Create1" runat="server" />
</form>
</body>
</html>
