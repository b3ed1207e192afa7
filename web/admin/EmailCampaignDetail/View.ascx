<%@ Control Language="C#" AutoEventWireup="true" Inherits="EmailCampaignDetail_View" %>
<asp:DataList ID="dlCampaign" runat="server">
  <ItemTemplate>
    <h2><%# Server.HtmlEncode(Eval("campaign_name").ToString()) %></h2>
    <table>
      <tr><td>Status:</td><td><%# Eval("status") %></td></tr>
      <tr><td>From:</td><td><%# Server.HtmlEncode(Eval("campaign_from") + " <" + Eval("campaign_email") + ">") %></td></tr>
      <tr><td>Subject:</td><td><%# Server.HtmlEncode(Eval("campaign_subject").ToString()) %></td></tr>
      <tr><td>Created:</td><td><%# Eval("cdate_created") %></td></tr>
      <tr><td>Schedule:</td><td><%# Eval("schedule") %></td></tr>
      <tr><td>Repeat:</td><td><%# Eval("regular_interval").ToString() == "-1" ? "once" : Eval("regular_interval") + " days after each subscriber joins" %></td></tr>
    </table>
  </ItemTemplate>
</asp:DataList>
<asp:HyperLink ID="hlinkExit" runat="server" NavigateUrl="~/Management/Campaign/CampaignMgt.aspx" Text="Back" />
