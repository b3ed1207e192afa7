<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/SpreaderMaster.Master" Inherits="Spread.subscription.Manager.DesktopModules_Spread_SubscribeFormAdvance" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:HyperLink ID="hlLogo" runat="server" Visible="false" />
<h3>Subscribe</h3>
<asp:GridView ID="gvSubscription" runat="server" AutoGenerateColumns="false">
  <Columns>
    <asp:TemplateField>
      <ItemTemplate>
        <input id="cbCategory" type="checkbox" runat="server" value='<%# Eval("category_id") %>' />
      </ItemTemplate>
    </asp:TemplateField>
    <asp:BoundField DataField="category_name" HeaderText="Newsletter" />
  </Columns>
</asp:GridView>
E-mail: <asp:TextBox ID="tbEmail" runat="server" />
<asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="tbEmail" ValidationGroup="subscribe" Display="Dynamic" ErrorMessage="Required" />
<asp:RegularExpressionValidator ID="RegularExpressionValidator1" runat="server" ControlToValidate="tbEmail" ValidationGroup="subscribe" Display="Dynamic"
  ValidationExpression="^([0-9a-zA-Z]([-.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$" ErrorMessage="Please fill in a valid email." />
<asp:Button ID="bSubmit" runat="server" Text="Subscribe" ValidationGroup="subscribe" />
<asp:Label ID="lbSubscribe" runat="server" /><br />
<asp:HyperLink ID="hlinkPrevious" runat="server" Text="Back" />
<asp:HyperLink ID="hlLogo2" runat="server" Visible="false" />
<h3>Unsubscribe</h3>
E-mail: <asp:TextBox ID="tbUnsubscribe" runat="server" />
<asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="tbUnsubscribe" ValidationGroup="unsubscribe" Display="Dynamic" ErrorMessage="Required" />
<asp:RegularExpressionValidator ID="RegularExpressionValidator2" runat="server" ControlToValidate="tbUnsubscribe" ValidationGroup="unsubscribe" Display="Dynamic"
  ValidationExpression="^([0-9a-zA-Z]([-.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$" ErrorMessage="Please fill in a valid email." />
<asp:Button ID="bUnsubscribe" runat="server" Text="Unsubscribe" ValidationGroup="unsubscribe" />
<asp:Label ID="lbResult" runat="server" /><br />
<asp:HyperLink ID="hlinkBack" runat="server" Text="Back" />
</asp:Content>
