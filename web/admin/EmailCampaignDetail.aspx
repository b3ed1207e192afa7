<%@ Page Language="vb" AutoEventWireup="false" Inherits="EmailCampaignDetail" %>
<%@ Register TagPrefix="spread" TagName="View" Src="~/EmailCampaignDetail/View.ascx" %>
<html>
<head><title>Campaign details</title></head>
<body>
<form id="form1" runat="server">
<spread:View ID="EmailCampaignDetail_View1" runat="server" />
</form>
</body>
</html>
