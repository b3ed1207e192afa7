<%@ Control Language="vb" AutoEventWireup="false" Inherits="Spread.Web.AddCampaign_Create" %>
<asp:Label ID="lbReferer" runat="server" Visible="False" /><asp:Label ID="lbCurrentName" runat="server" Visible="False" />
<p>
  <asp:HyperLink ID="hlinkHome" runat="server" Text="Campaigns" />
  <asp:HyperLink ID="hlinkTemplate" runat="server" Text="Template" />
  <asp:HyperLink ID="hlinkWhat" runat="server" Text="Content" />
  <asp:HyperLink ID="hlinkWho" runat="server" Text="Recipients" />
  <asp:HyperLink ID="hlinkWhen" runat="server" Text="Schedule" />
</p>
<h2><asp:Label ID="lbCampaign" runat="server" /></h2>
<table>
  <tr><td>Name:</td><td><asp:TextBox ID="tbCampaignName" runat="server" Columns="50" />
    <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="tbCampaignName" ErrorMessage="* Please enter a name." /></td></tr>
  <tr id="rowSender" runat="server"><td>Sender:</td><td><asp:DropDownList ID="ddlEmail" runat="server" /></td></tr>
</table>
<asp:Label ID="lbExist" runat="server" /><br />
<asp:Button ID="bPrevious" runat="server" Text="Back" CausesValidation="False" />
<asp:Button ID="bNext" runat="server" Text="Next" />
