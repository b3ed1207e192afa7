<%@ Control Language="vb" AutoEventWireup="false" Inherits="EditUser_Login" %>
<h2>Account details</h2>
<table>
<tr><td>Name:</td><td><asp:TextBox ID="tbName" runat="server" /></td></tr>
<tr><td>E-mail (sign-in):</td><td><asp:TextBox ID="tbEmail" runat="server" /> <asp:Label ID="lbVerified" runat="server" /></td></tr>
<tr><td>First name:</td><td><asp:TextBox ID="tbFirstName" runat="server" /></td></tr>
<tr><td>Middle name:</td><td><asp:TextBox ID="tbMiddleName" runat="server" /></td></tr>
<tr><td>Last name:</td><td><asp:TextBox ID="tbLastName" runat="server" /></td></tr>
<tr><td>Job title:</td><td><asp:TextBox ID="tbJobTitle" runat="server" /></td></tr>
<tr><td>Company:</td><td><asp:TextBox ID="tbCompany" runat="server" /></td></tr>
<tr><td>Phone:</td><td><asp:TextBox ID="tbPhone" runat="server" /></td></tr>
<tr><td>Fax:</td><td><asp:TextBox ID="tbFax" runat="server" /></td></tr>
<tr><td>Web address:</td><td><asp:TextBox ID="tbWebAddress" runat="server" /></td></tr>
<tr><td>Address:</td><td><asp:TextBox ID="tbAddress1" runat="server" /><br /><asp:TextBox ID="tbAddress2" runat="server" /><br /><asp:TextBox ID="tbAddress3" runat="server" /></td></tr>
<tr><td>City:</td><td><asp:TextBox ID="tbCity" runat="server" /></td></tr>
<tr><td>State:</td><td><asp:TextBox ID="tbState" runat="server" /></td></tr>
<tr><td>Postal code:</td><td><asp:TextBox ID="tbPostalCode" runat="server" /></td></tr>
<tr><td>Country:</td><td><asp:DropDownList ID="ddlCountry" runat="server" /></td></tr>
</table>
<asp:Button ID="bSave" runat="server" Text="Save details" />
<asp:Button ID="bVerify" runat="server" Text="Send a verification mail" />
<asp:Label ID="lbResult" runat="server" EnableViewState="false" />
