<%@ Page Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_SpreadPayment" %>
<html>
<head><title>Payment</title></head>
<body>
<h2>Payment</h2>
<p>Peak subscribers from <asp:Label ID="lbMonth" runat="server" />: <asp:Label ID="lbSubscriber" runat="server" /></p>
<table id="table_UpDownGrade" runat="server" visible="false"><tr><td>
Your peak subscribers <asp:Label ID="lbChange" runat="server" />d from <asp:Label ID="lbPreviousPeak" runat="server" />
to <asp:Label ID="lbLatestPeak" runat="server" />. Plan change: <asp:Label ID="lbUpDownGrade" runat="server" />.
A notice was sent to <asp:Label ID="lbEmail" runat="server" />.
</td></tr></table>
<p>Monthly fee by peak subscribers: up to 1000: 9 USD; up to 2500: 19 USD; up to 5000: 29 USD;
up to 10000: 39 USD; up to 25000: 59 USD; up to 50000: 89 USD.</p>
<p>Pay monthly with PayPal:</p>
<asp:Label ID="lbPayment" runat="server" />
<p><asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="~/MyAccount.aspx" Text="Back to my account" /></p>
</body>
</html>
