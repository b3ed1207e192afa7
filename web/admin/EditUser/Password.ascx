<%@ Control Language="vb" AutoEventWireup="false" Inherits="EditUser_Password" %>
<h2>Change your password</h2>
Old password: <asp:TextBox ID="tbOldPassword" runat="server" TextMode="Password" /><br />
New password: <asp:TextBox ID="tbNewPassword" runat="server" TextMode="Password" /><br />
New password again: <asp:TextBox ID="tbConfirmPassword" runat="server" TextMode="Password" /><br />
<asp:Button ID="bSave" runat="server" Text="Change password" />
<asp:Label ID="lbResult" runat="server" EnableViewState="false" />
