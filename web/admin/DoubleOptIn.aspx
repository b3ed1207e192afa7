<%@ Page Language="vb" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc1" TagName="UserOptionBanner" Src="~/DesktopModules/Spread/useroptionbanner.ascx" %>
<%@ Register TagPrefix="uc1" TagName="DoubleOptIn" Src="~/DesktopModules/Spread/Double_opt_in.ascx" %>
<html>
<head><title>Double opt-in</title></head>
<body>
<form id="form1" runat="server">
<uc1:UserOptionBanner ID="UserOptionBanner1" runat="server" />
<uc1:DoubleOptIn ID="Double_opt_in1" runat="server" />
</form>
</body>
</html>
