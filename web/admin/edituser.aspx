<%@ Page Language="vb" AutoEventWireup="false" Inherits="Spread.Web.EditUser" %>
<%@ Register TagPrefix="uc1" TagName="UserOptionBanner" Src="~/DesktopModules/Spread/useroptionbanner.ascx" %>
<%@ Register TagPrefix="uc1" TagName="EditUserLogin" Src="~/EditUser/Login.ascx" %>
<html>
<head><title>Account details</title></head>
<body>
<form id="form1" runat="server">
<uc1:UserOptionBanner ID="UserOptionBanner1" runat="server" />
<uc1:EditUserLogin ID="EditUser_Login1" runat="server" />
</form>
</body>
</html>
