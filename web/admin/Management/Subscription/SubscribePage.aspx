<%@ Page Language="vb" AutoEventWireup="false" %>
<%@ Register TagPrefix="spread" TagName="SubscribePage" Src="~/subscribepage.ascx" %>
<html>
<head><title>Sign-up form</title></head>
<body>
<form id="form1" runat="server">
<p><a href="SubscriptionMgt.aspx">Subscription lists</a></p>
<h2>Sign-up form for your website</h2>
<spread:SubscribePage ID="SubscribePage1" runat="server" />
</form>
</body>
</html>
