<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/SpreaderMaster.Master" Inherits="Spread.subscription.Manager.DesktopModules_Spread_SubscribeForm" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:HyperLink ID="hlLogo" runat="server" Visible="false" />
<asp:Panel ID="PanelSubscribe" runat="server">
<h3>Newsletter signup</h3>
E-mail: <asp:TextBox ID="tbEmail" runat="server" />
<asp:RegularExpressionValidator ID="RegularExpressionValidator1" runat="server" ControlToValidate="tbEmail" Display="Dynamic"
  ValidationExpression="^([0-9a-zA-Z]([-.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$" ErrorMessage="Please fill in a valid email." />
<asp:Button ID="bSubmit" runat="server" Text="Subscribe" /><br />
<asp:HyperLink ID="hlinkPrevious" runat="server" Text="Back" />
</asp:Panel>
</asp:Content>
