<%@ Page Language="vb" AutoEventWireup="false" Inherits="Spread.Web.AddCampaignWhen" %>
<%@ Register TagPrefix="spread" TagName="When" Src="~/AddCampaign/When.ascx" %>
<html>
<head><title>Campaign: schedule</title></head>
<body>
<form id="form1" runat="server">
<spread:When ID="AddCampaign_When1" runat="server" />
</form>
</body>
</html>
