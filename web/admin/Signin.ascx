<%@ Control Language="vb" AutoEventWireup="false" Inherits="Spread.Web.Signin" %>
<h3>Sign in</h3>
E-mail: <asp:TextBox ID="email" runat="server" /><br />
Password: <asp:TextBox ID="password" runat="server" TextMode="Password" /><br />
<asp:CheckBox ID="RememberCheckbox" runat="server" Text="Remember me" /><br />
<asp:Button ID="SigninBtn" runat="server" Text="Sign in" />
<asp:LinkButton ID="ForgotBtn" runat="server" Text="Forgot your password?" />
<h3>Sign up</h3>
Name: <asp:TextBox ID="SignupName" runat="server" /><br />
E-mail: <asp:TextBox ID="SignupEmail" runat="server" /><br />
Password: <asp:TextBox ID="SignupPassword" runat="server" TextMode="Password" /><br />
<asp:Button ID="SignupBtn" runat="server" Text="Sign up" />
<p><asp:Label ID="Message" runat="server" EnableViewState="false" /></p>
