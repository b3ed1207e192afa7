<%@ Page Language="vb" AutoEventWireup="false" Inherits="Management_Subscription_SubscriptionDescription" %>
<%@ Register TagPrefix="spread" TagName="Description" Src="~/DesktopModules/Spread/subscription_description.ascx" %>
<html>
<head><title>Subscription list description</title></head>
<body>
<form id="form1" runat="server">
<spread:Description ID="Subscription_Description1" runat="server" />
</form>
</body>
</html>
