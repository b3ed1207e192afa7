<%@ Page Language="vb" AutoEventWireup="false" ValidateRequest="false" %>
<%@ Register TagPrefix="spread" TagName="Content" Src="~/AddCampaign/Content.ascx" %>
<html>
<head><title>Campaign: content</title></head>
<body>
<form id="form1" runat="server">
<spread:Content ID="AddCampaign_Content1" runat="server" />
</form>
</body>
</html>
