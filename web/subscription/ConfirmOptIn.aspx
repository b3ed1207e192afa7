<%@ Page Language="vb" AutoEventWireup="false" Inherits="Spread.subscription.Manager.DesktopModules_Spread_ConfirmOptIn" %>
<%@ Register TagPrefix="spread" TagName="ConfirmOptIn" Src="~/Confirm_Opt_In.ascx" %>
<%@ Register TagPrefix="spread" TagName="SpreaderInfo" Src="~/SpreaderInfo.ascx" %>
<html>
<head><title>Confirm your subscription</title></head>
<body>
<form id="form1" runat="server">
<spread:ConfirmOptIn ID="Confirm_Opt_In1" runat="server" />
<spread:SpreaderInfo ID="SpreaderInfo1" runat="server" />
</form>
</body>
</html>
