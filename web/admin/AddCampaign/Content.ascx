<%@ Control Language="vb" AutoEventWireup="false" Inherits="Spread.Web.AddCampaign_Content" %>
<asp:Label ID="lbReferer" runat="server" Visible="False" />
<p>
  <asp:HyperLink ID="hlinkHome" runat="server" Text="Campaigns" />
  <asp:HyperLink ID="hlinkName" runat="server" Text="Name" />
  <asp:HyperLink ID="hlinkTemplate" runat="server" Text="Template" />
  <asp:HyperLink ID="hlinkWho" runat="server" Text="Recipients" />
  <asp:HyperLink ID="hlinkWhen" runat="server" Text="Schedule" />
</p>
<h2>Content of <asp:Label ID="lbCampaign" runat="server" /></h2>
<table>
  <tr><td>E-mail:</td><td><asp:DropDownList ID="ddlEmail" runat="server" /></td></tr>
  <tr><td>From:</td><td><asp:TextBox ID="tbFrom" runat="server" Columns="50" /></td></tr>
  <tr><td>Subject:</td><td><asp:TextBox ID="tbSubject" runat="server" Columns="80" /></td></tr>
  <tr><td valign="top">Content:</td><td><asp:TextBox ID="tbContent" runat="server" TextMode="MultiLine" Rows="20" Columns="80" /><br />
    Placeholders: [FIRSTNAME], [LASTNAME], [EMAIL], [SIGNATURE], [EMAIL_FROM], [UNSUBSCRIBE] ...</td></tr>
  <tr><td valign="top">Signature:</td><td><asp:DropDownList ID="ddlSignature" runat="server" AutoPostBack="True" /><br />
    <asp:TextBox ID="tbSignature" runat="server" TextMode="MultiLine" Rows="4" Columns="80" /><br />
    Save as: <asp:TextBox ID="tbSignatureName" runat="server" />
    <asp:Button ID="bSaveSignature" runat="server" Text="Save signature" /></td></tr>
</table>
<asp:Label ID="lbResult" runat="server" /><br />
<asp:HyperLink ID="hlinkPreview" runat="server" Text="Preview" Target="_blank" /><br />
<asp:Button ID="bPrevious" runat="server" Text="Back" />
<asp:Button ID="bSave" runat="server" Text="Save" />
<asp:Button ID="bNext" runat="server" Text="Next" />
