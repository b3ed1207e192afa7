<%@ Control Language="vb" AutoEventWireup="false" Inherits="Spread.Web.AddCampaign_Template" %>
<asp:Label ID="lbReferer" runat="server" Visible="False" />
<table>
  <tr id="hiddenRow1" runat="server"><td>
    <asp:HyperLink ID="hlinkHome" runat="server" Text="Campaigns" />
    <asp:HyperLink ID="hlinkName" runat="server" Text="Name" />
    <asp:HyperLink ID="hlinkWhat" runat="server" Text="Content" />
    <asp:HyperLink ID="hlinkWho" runat="server" Text="Recipients" />
    <asp:HyperLink ID="hlinkWhen" runat="server" Text="Schedule" />
  </td></tr>
  <tr id="hiddenRow2" runat="server"><td><h2>Template of <asp:Label ID="lbCampaign" runat="server" /></h2></td></tr>
</table>
<table>
  <tr>
    <td valign="top">
      <asp:TreeView ID="Tree" runat="server">
        <Nodes><asp:TreeNode Value="0" Text="Template Category" Selected="True" /></Nodes>
      </asp:TreeView>
    </td>
    <td valign="top">
      <asp:DataList ID="DLTemplate" runat="server" RepeatColumns="3">
        <ItemTemplate>
          <%# Eval("template_name") %><br />
          <asp:Button ID="bAdd" runat="server" Text="Use" CommandName="Add" CommandArgument='<%# Eval("template_id") %>' />
        </ItemTemplate>
      </asp:DataList>
    </td>
  </tr>
</table>
<img id="IMG" runat="server" visible="false" />
<asp:Label ID="lbResult" runat="server" /><br />
<asp:Button ID="bPrevious" runat="server" Text="Back" />
<asp:Button ID="bNext" runat="server" Text="Next" />
