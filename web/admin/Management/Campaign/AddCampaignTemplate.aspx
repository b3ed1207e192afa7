<%@ Page Language="vb" AutoEventWireup="false" %>
<%@ Register TagPrefix="spread" TagName="Template" Src="~/AddCampaign/Template.ascx" %>
<html>
<head><title>Campaign: template</title></head>
<body>
<form id="form1" runat="server">
<spread:Template ID="AddCampaign_Template1" runat="server" />
</form>
</body>
</html>
