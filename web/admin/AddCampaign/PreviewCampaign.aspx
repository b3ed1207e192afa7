<%@ Page Language="vb" AutoEventWireup="false" Inherits="Spread.Web.AddCampaign_PreviewCampaign" %>
<html>
<head><title>Campaign preview</title></head>
<body>
<form id="Form1" runat="server"></form>
</body>
</html>
