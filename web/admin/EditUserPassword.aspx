<%@ Page Language="vb" AutoEventWireup="false" Inherits="EditUserPassword" %>
<%@ Register TagPrefix="uc1" TagName="UserOptionBanner" Src="~/DesktopModules/Spread/useroptionbanner.ascx" %>
<%@ Register TagPrefix="uc1" TagName="EditUserPassword" Src="~/EditUser/Password.ascx" %>
<html>
<head><title>Password</title></head>
<body>
<form id="form1" runat="server">
<uc1:UserOptionBanner ID="UserOptionBanner1" runat="server" />
<uc1:EditUserPassword ID="EditUser_Password1" runat="server" />
</form>
</body>
</html>
