<%@ Page Language="vb" AutoEventWireup="false" Inherits="Spread.subscription.Manager.Unsubscribe" %>
<%@ Register TagPrefix="spread" TagName="UnsubscribeProcess" Src="~/UnsubscribeProcess.ascx" %>
<html>
<head><title>Unsubscribe</title></head>
<body>
<form id="Form1" runat="server">
<spread:UnsubscribeProcess ID="UnsubscribeProcess1" runat="server" />
</form>
</body>
</html>
