<%@ Page Language="vb" AutoEventWireup="false" %>
<%@ Register TagPrefix="spread" TagName="Who" Src="~/EditCampaign/Who.ascx" %>
<html>
<head><title>Campaign: recipients</title></head>
<body>
<form id="form1" runat="server">
<spread:Who ID="EditCampaign_Who1" runat="server" />
</form>
</body>
</html>
