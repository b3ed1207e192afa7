<%@ Control Language="vb" AutoEventWireup="false" Inherits="admin_Spread_TemplateSettings" %>
<table><tr><td valign="top">
<asp:TreeView ID="Tree" runat="server">
  <Nodes><asp:TreeNode Value="0" Text="Template Category" Selected="True" /></Nodes>
</asp:TreeView>
</td><td valign="top">
Show: <asp:DropDownList ID="ddlFilter" runat="server" AutoPostBack="True">
  <asp:ListItem Value="active">Active templates</asp:ListItem>
  <asp:ListItem Value="deleted">Deleted templates</asp:ListItem>
</asp:DropDownList>
<asp:Label ID="LBPrivate" runat="server" Visible="False" Text="User:" />
<asp:DropDownList ID="allUsers" runat="server" AutoPostBack="True" Visible="False" DataTextField="Email" DataValueField="UserID" />
<asp:Button ID="bActive" runat="server" Text="Make active" />
<asp:Button ID="bDelete" runat="server" Text="Delete" />
<asp:Label ID="lbSort" runat="server" Visible="False" Text="asc" />
<asp:Label ID="lbRow" runat="server" Visible="False" />
<asp:GridView ID="gvTemplate" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True" EmptyDataText="No templates.">
  <Columns>
    <asp:TemplateField>
      <ItemTemplate>
        <input type="checkbox" id="cbTemplate" runat="server" value='<%# Eval("template_id") %>' />
      </ItemTemplate>
    </asp:TemplateField>
    <asp:BoundField DataField="template_id" HeaderText="Id" SortExpression="template_id" />
    <asp:HyperLinkField DataTextField="template_name" HeaderText="Name" SortExpression="template_name"
      DataNavigateUrlFields="template_id" DataNavigateUrlFormatString="~/Admin/EditTemplate.aspx?TemplateID={0}" />
    <asp:ImageField DataImageUrlField="template_id" DataImageUrlFormatString="~/Template/{0}/thumbnail.jpg" HeaderText="Thumbnail" />
    <asp:HyperLinkField Text="preview" DataNavigateUrlFields="template_id,template_preview_url"
      DataNavigateUrlFormatString="~/admin/Spread/ViewImage.aspx?tempID={0}&Preview={1}" />
    <asp:BoundField DataField="template_date_edit" HeaderText="Edited" SortExpression="template_date_edit" />
  </Columns>
</asp:GridView>
Rows per page: <asp:DropDownList ID="ddlRecord" runat="server" AutoPostBack="True">
  <asp:ListItem>10</asp:ListItem><asp:ListItem>20</asp:ListItem><asp:ListItem>50</asp:ListItem>
</asp:DropDownList>
</td></tr></table>
