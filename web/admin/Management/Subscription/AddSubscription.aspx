<%@ Page Language="vb" AutoEventWireup="false" Inherits="Management_Subscription_AddSubscription" %>
<%@ Register TagPrefix="spread" TagName="Create" Src="~/AddSubscription/create.ascx" %>
<html>
<head><title>Subscription list</title></head>
<body>
<form id="form1" runat="server">
<spread:Create ID="AddSubscription_Create1" runat="server" />
</form>
</body>
</html>
