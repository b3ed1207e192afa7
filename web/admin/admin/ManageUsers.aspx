<%@ Page Language="vb" AutoEventWireup="false" Inherits="Spread.Web.ManageUsers" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<html>
<head><title>Manage users</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<h2><span id="title" runat="server">Manage User</span></h2>
E-mail: <asp:TextBox ID="Email" runat="server" /><br />
Password: <asp:TextBox ID="Password" runat="server" TextMode="Password" />
<asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="Password" ErrorMessage="Required" /><br />
Confirm password: <asp:TextBox ID="ConfirmPassword" runat="server" TextMode="Password" />
<asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="ConfirmPassword" ErrorMessage="Required" />
<asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="ConfirmPassword" ControlToCompare="Password" ErrorMessage="The passwords differ" /><br />
<asp:LinkButton ID="UpdateUserBtn" runat="server" Text="Save e-mail and password" />
<asp:Label ID="lblResult" runat="server" />
<h3>Roles</h3>
<asp:DataList ID="userRoles" runat="server" DataKeyField="RoleID">
  <ItemTemplate>
    <%# Server.HtmlEncode(Eval("RoleName").ToString()) %>
    <asp:LinkButton ID="removeRole" runat="server" CommandName="delete" CausesValidation="False" Text="Remove" />
  </ItemTemplate>
</asp:DataList>
<asp:DropDownList ID="allRoles" runat="server" DataTextField="RoleName" DataValueField="RoleID" />
<asp:LinkButton ID="addExisting" runat="server" CausesValidation="False" Text="Add role" /><br />
<asp:HyperLink ID="lnkBack" runat="server" Text="Back" />
</form>
</body>
</html>
