<%@ Control Language="vb" AutoEventWireup="false" Inherits="Spread.Web.AddCampaign_When" %>
<asp:Label ID="lbReferer" runat="server" Visible="False" />
<table>
  <tr id="hiddenRow1" runat="server"><td>
    <asp:HyperLink ID="hlinkHome" runat="server" Text="Campaigns" />
    <asp:HyperLink ID="hlinkName" runat="server" Text="Name" />
    <asp:HyperLink ID="hlinkTemplate" runat="server" Text="Template" />
    <asp:HyperLink ID="hlinkWhat" runat="server" Text="Content" />
    <asp:HyperLink ID="hlinkWho" runat="server" Text="Recipients" />
  </td></tr>
  <tr id="hiddenRow2" runat="server"><td><h2>Schedule of <asp:Label ID="lbCampaign" runat="server" /></h2></td></tr>
</table>
<asp:Label ID="lbWarning" runat="server" Visible="False" />
<p>Check the <asp:HyperLink ID="hlinkWhat2" runat="server" Text="content" /> and the
  <asp:HyperLink ID="hlinkWho2" runat="server" Text="recipients" /> before sending.</p>
<asp:Label ID="lbSchedule" runat="server" />
<table id="Table2" runat="server">
  <tr><td>Send:</td><td>
    <asp:DropDownList ID="ddlWhen" runat="server" AutoPostBack="True">
      <asp:ListItem>Now</asp:ListItem>
      <asp:ListItem>After an hour</asp:ListItem>
      <asp:ListItem>After 3 hours</asp:ListItem>
      <asp:ListItem>After 6 hours</asp:ListItem>
      <asp:ListItem>Tomorrow</asp:ListItem>
      <asp:ListItem>The day after tomorrow</asp:ListItem>
      <asp:ListItem>After 1 week</asp:ListItem>
      <asp:ListItem>After 2 weeks</asp:ListItem>
      <asp:ListItem>After 1 month</asp:ListItem>
      <asp:ListItem>After 3 months</asp:ListItem>
      <asp:ListItem>After 6 months</asp:ListItem>
      <asp:ListItem>After 1 year</asp:ListItem>
      <asp:ListItem>Customize...</asp:ListItem>
    </asp:DropDownList>
    <asp:DropDownList ID="ddlDay" runat="server" Visible="False" />
    <asp:DropDownList ID="ddlMonth" runat="server" Visible="False" />
    <asp:DropDownList ID="ddlYear" runat="server" Visible="False" />
    <asp:Label ID="lbTime" runat="server" Text="at" Visible="False" />
    <asp:DropDownList ID="ddlHour" runat="server" Visible="False" />
    <asp:DropDownList ID="ddlMin" runat="server" Visible="False" />
    <asp:Label ID="lbDateError" runat="server" />
  </td></tr>
  <tr><td>How:</td><td>
    <asp:RadioButton ID="RBOnce" runat="server" GroupName="interval" Text="Once" AutoPostBack="True" Checked="True" /><br />
    <asp:RadioButton ID="RBPreplan" runat="server" GroupName="interval" Text="To each subscriber," AutoPostBack="True" />
    <asp:DropDownList ID="ddlRegularInterval" runat="server" AutoPostBack="True">
      <asp:ListItem Value="0">the day he joins</asp:ListItem>
      <asp:ListItem Value="1">1 day</asp:ListItem>
      <asp:ListItem Value="2">2 days</asp:ListItem>
      <asp:ListItem Value="3">3 days</asp:ListItem>
      <asp:ListItem Value="7">1 week</asp:ListItem>
      <asp:ListItem Value="14">2 weeks</asp:ListItem>
      <asp:ListItem Value="30">30 days</asp:ListItem>
      <asp:ListItem Value="n">other:</asp:ListItem>
    </asp:DropDownList>
    <asp:TextBox ID="TBdays" runat="server" Columns="4" />
    <asp:Label ID="LBDays" runat="server" Text="days" />
    <asp:Label ID="lbSentence" runat="server" Text="after he joins the list" />
    <asp:RangeValidator ID="RangeValidator1" runat="server" ControlToValidate="TBdays" Type="Integer" MinimumValue="0" MaximumValue="3650" ErrorMessage="* Enter a number of days." Visible="False" />
    <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="TBdays" ErrorMessage="* Enter a number of days." Visible="False" />
  </td></tr>
</table>
<asp:Label ID="lbResult" runat="server" /><br />
<asp:HyperLink ID="hlGoBack" runat="server" Text="Back to the campaigns" /><br />
<asp:Button ID="bPrevious" runat="server" Text="Back" CausesValidation="False" />
<asp:Button ID="bSaveAsDraft" runat="server" Text="Save as draft" CausesValidation="False" />
<asp:Button ID="bSend" runat="server" Text="Send" />
