<%@ Page Language="vb" AutoEventWireup="false" EnableSessionState="False" Inherits="site_setup" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<html>
<head><title>Site settings</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<h2>Site settings</h2>
<asp:GridView ID="GridView1" runat="server" AutoGenerateColumns="false">
  <Columns>
    <asp:TemplateField HeaderText="Setting">
      <ItemTemplate><asp:Label ID="key" runat="server" Text='<%# Eval("Key") %>' /></ItemTemplate>
    </asp:TemplateField>
    <asp:TemplateField HeaderText="Value">
      <ItemTemplate><asp:TextBox ID="value" runat="server" Text='<%# Eval("Value") %>' /></ItemTemplate>
    </asp:TemplateField>
  </Columns>
</asp:GridView>
<asp:Button ID="Button1" runat="server" Text="Save settings" />
<asp:Label ID="lblResult" runat="server" />
</form>
</body>
</html>
