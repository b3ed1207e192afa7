<%@ Control Language="vb" AutoEventWireup="false" Inherits="Spread.Web.UserAccount" %>
<table>
<tr><td>Name:</td><td><asp:Label ID="lbName" runat="server" /></td></tr>
<tr><td>E-mail:</td><td><asp:Label ID="lbEmail" runat="server" /></td></tr>
<tr><td>Registered:</td><td><asp:Label ID="lbDateRegistered" runat="server" /></td></tr>
<tr><td>Status:</td><td><asp:Label ID="lbStatus" runat="server" /></td></tr>
<tr><td><asp:Label ID="lbExpireRemain" runat="server" /></td><td><asp:Label ID="lbExpireDate" runat="server" /></td></tr>
<tr><td>Peak subscribers:</td><td><asp:Label ID="lbPeak" runat="server" /></td></tr>
<tr><td>Current subscribers:</td><td><asp:Label ID="lbCurrent" runat="server" /> <asp:Label ID="lbPend" runat="server" /><asp:Label ID="lbPending" runat="server" /></td></tr>
<tr><td><asp:Label ID="lbDoubleOptin" runat="server" Text="Double opt-in:" /></td><td><asp:HyperLink ID="lbdouble" runat="server" NavigateUrl="~/DoubleOptIn.aspx" /></td></tr>
</table>
