<%@ Page Language="vb" AutoEventWireup="false" %>
<%@ Register TagPrefix="spread" TagName="Subscription" Src="~/Subscription.ascx" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<html>
<head><title>Subscription lists</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<h2>Subscription lists</h2>
<spread:Subscription ID="Subscription1" runat="server" />
<p><a href="SubscribePage.aspx">Make a sign-up form for your website</a></p>
</form>
</body>
</html>
