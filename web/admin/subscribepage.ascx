<%@ Control Language="vb" AutoEventWireup="false" Inherits="SubscribePage" %>
<asp:Label ID="lbSort" runat="server" Visible="False" /><asp:Label ID="lbRow" runat="server" Visible="False" />
Choose the list visitors sign up to:
<asp:DataGrid ID="dgSubscription" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True" PageSize="20">
  <PagerStyle Mode="NumericPages" />
  <Columns>
    <asp:TemplateColumn><ItemTemplate><input type="checkbox" id="dgCheckbox" runat="server" /></ItemTemplate></asp:TemplateColumn>
    <asp:BoundColumn DataField="category_id" HeaderText="Id" SortExpression="category_id" />
    <asp:BoundColumn DataField="category_name" HeaderText="Name" SortExpression="category_name" />
  </Columns>
</asp:DataGrid>
<asp:Label ID="lbError" runat="server" /><br />
Page to return to after signing up (optional, without http://):
<asp:TextBox ID="tbReturnAddress" runat="server" Columns="50" />
<asp:RegularExpressionValidator ID="RegularExpressionValidator1" runat="server" ControlToValidate="tbReturnAddress" ValidationExpression="[\w-]+(\.[\w-]+)+(:\d+)?(/\S*)?" ErrorMessage="* Please enter an address such as www.example.com/thanks.html" /><br />
<asp:CheckBox ID="chkboxAutoRedirect" runat="server" Text="Return there by itself after signing up" /><br />
<asp:Button ID="bCreate" runat="server" Text="Make the form" /><br />
<asp:Label ID="lbStatus" runat="server" /><br />
<asp:TextBox ID="tbHtmlContent" runat="server" TextMode="MultiLine" Rows="15" Columns="80" />
