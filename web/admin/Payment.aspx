<%@ Page Language="vb" AutoEventWireup="false" Inherits="Payment" %>
<%@ Register TagPrefix="uc1" TagName="UserOptionBanner" Src="~/DesktopModules/Spread/useroptionbanner.ascx" %>
<%@ Register TagPrefix="uc1" TagName="Payment" Src="~/DesktopModules/Spread/payment.ascx" %>
<html>
<head><title>Payment</title></head>
<body>
<form id="form1" runat="server">
<uc1:UserOptionBanner ID="UserOptionBanner1" runat="server" />
<uc1:Payment ID="Payment1" runat="server" />
<h2>Payment</h2>
<p>See your monthly fee and pay with PayPal: <asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="~/DesktopModules/Spread/SpreadPayment.aspx" Text="monthly fee" /></p>
</form>
</body>
</html>
