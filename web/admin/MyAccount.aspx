<%@ Page Language="vb" AutoEventWireup="false" Inherits="MyAccount" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<%@ Register TagPrefix="uc1" TagName="UserOptionBanner" Src="~/DesktopModules/Spread/useroptionbanner.ascx" %>
<%@ Register TagPrefix="uc1" TagName="UserAccount" Src="~/UserAccount.ascx" %>
<html>
<head><title>My account</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<uc1:UserOptionBanner ID="UserOptionBanner1" runat="server" />
<h2>My account</h2>
<uc1:UserAccount ID="UserAccount1" runat="server" />
</form>
</body>
</html>
