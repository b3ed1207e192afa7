<%@ Page Language="vb" AutoEventWireup="false" Inherits="admin_RenewPassword" %>
<html>
<head><title>Renew your password</title></head>
<body>
<form id="form1" runat="server">
New password: <asp:TextBox ID="password1" runat="server" TextMode="Password" />
<asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="password1" ErrorMessage="Required" /><br />
Again: <asp:TextBox ID="password2" runat="server" TextMode="Password" />
<asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="password2" ControlToCompare="password1" ErrorMessage="The passwords differ" /><br />
<asp:Button ID="Button1" runat="server" Text="Renew password" />
<asp:Label ID="msg" runat="server" />
<asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="~/desktopDefault.aspx" Text="Sign in" />
</form>
</body>
</html>
