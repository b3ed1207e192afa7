<%@ Control Language="vb" AutoEventWireup="false" Inherits="admin_Spread_Edit_TemplateCat" %>
<table><tr><td valign="top">
<asp:TreeView ID="Tree" runat="server" />
</td><td valign="top">
<asp:Panel ID="netvigationBar" runat="server" />
<asp:GridView ID="gvTempCat" runat="server" AutoGenerateColumns="False" EmptyDataText="No sub-categories.">
  <Columns>
    <asp:HyperLinkField DataTextField="category_name" HeaderText="Category"
      DataNavigateUrlFields="tempcat_id" DataNavigateUrlFormatString="~/Admin/EditTempCat.aspx?tempcat_id={0}" />
    <asp:TemplateField>
      <ItemTemplate>
        <asp:Button ID="bDeleteCat" runat="server" Text="Delete" CommandName="DeleteCat" CommandArgument='<%# Eval("tempcat_id") %>' />
      </ItemTemplate>
    </asp:TemplateField>
  </Columns>
</asp:GridView>
New sub-category: <asp:TextBox ID="TBadd" runat="server" />
<asp:Button ID="BNadd" runat="server" Text="Add" />
<asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="~/templateSetting.aspx" Text="Back to the templates" />
</td></tr></table>
