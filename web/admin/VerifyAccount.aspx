<%@ Page Language="vb" AutoEventWireup="false" Inherits="VerifyAccount" %>
<%@ Register TagPrefix="spread" TagName="VerifyAccount" Src="~/verify_account.ascx" %>
<html>
<head><title>Verify your e-mail</title></head>
<body>
<form id="Form1" runat="server">
<spread:VerifyAccount ID="Verify_Account1" runat="server" />
</form>
</body>
</html>
