<%@ Page Language="vb" AutoEventWireup="false" ValidateRequest="false" Inherits="Campaign_EditCampaign" %>
<%@ Register TagPrefix="spread" TagName="Wizard" Src="~/DesktopModules/Spread/EditCampaign_Wizard.ascx" %>
<html>
<head><title>Edit a campaign</title></head>
<body>
<form id="form1" runat="server">
<spread:Wizard ID="EditCampaign_Wizard1" runat="server" />
</form>
</body>
</html>
