<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/SpreaderMaster.Master" Inherits="Spread.subscription.Manager.SubscribeFormDetail" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>Tell us more about you (optional)</h3>
First name: <asp:TextBox ID="tbFirstName" runat="server" /><br />
Middle name: <asp:TextBox ID="tbMiddleName" runat="server" /><br />
Last name: <asp:TextBox ID="tbLastName" runat="server" /><br />
Job title: <asp:TextBox ID="tbJobTitle" runat="server" /><br />
Company: <asp:TextBox ID="tbCompanyName" runat="server" /><br />
Home phone: <asp:TextBox ID="tbHomePhone" runat="server" /><br />
Address: <asp:TextBox ID="tbAddress1" runat="server" /><br />
<asp:TextBox ID="tbAddress2" runat="server" /><br />
<asp:TextBox ID="tbAddress3" runat="server" /><br />
City: <asp:TextBox ID="tbCity" runat="server" /><br />
State: <asp:TextBox ID="tbState" runat="server" /><br />
Country: <asp:DropDownList ID="ddlCountry" runat="server" AppendDataBoundItems="true"><asp:ListItem Value="0" Text="" /></asp:DropDownList><br />
Postal code: <asp:TextBox ID="tbPostalCode" runat="server" /> <asp:TextBox ID="tbSubPostCode" runat="server" /><br />
<asp:Button ID="bSave" runat="server" Text="Save" />
<asp:HyperLink ID="hlSkip" runat="server" Text="Skip" />
<asp:Label ID="lbResult" runat="server" />
</asp:Content>
