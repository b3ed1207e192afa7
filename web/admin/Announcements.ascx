<%@ Control Language="vb" AutoEventWireup="false" Inherits="Spread.Web.Announcements" %>
<asp:DataList ID="dlAnnouncements" runat="server">
  <ItemTemplate>
    <b><%# Server.HtmlEncode(Eval("Title").ToString()) %></b>
    <div><%# Server.HtmlEncode(Eval("Description").ToString()) %></div>
    <asp:HyperLink runat="server" NavigateUrl='<%# Eval("MoreLink") %>' Text="more..." Visible='<%# Eval("MoreLink").ToString() <> "" %>' />
    <asp:LinkButton runat="server" CommandName="Edit" CommandArgument='<%# Eval("ItemID") %>' Text="Edit" Visible="<%# CanEdit %>" />
    <asp:LinkButton runat="server" CommandName="Delete" CommandArgument='<%# Eval("ItemID") %>' Text="Delete" Visible="<%# CanEdit %>" />
  </ItemTemplate>
</asp:DataList>
<asp:Panel ID="pnlEdit" runat="server">
  <asp:Label ID="lbItemID" runat="server" Visible="false" />
  Title: <asp:TextBox ID="tbTitle" runat="server" /><br />
  Description: <asp:TextBox ID="tbDescription" runat="server" TextMode="MultiLine" /><br />
  More link: <asp:TextBox ID="tbMoreLink" runat="server" /><br />
  Expires (yyyy-mm-dd): <asp:TextBox ID="tbExpireDate" runat="server" /><br />
  <asp:Button ID="bSave" runat="server" Text="Save announcement" />
</asp:Panel>
