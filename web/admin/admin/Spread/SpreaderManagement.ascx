<%@ Control Language="vb" AutoEventWireup="false" Inherits="admin_Spread_SpreaderManagement" %>
<%@ Register TagPrefix="spread" TagName="DateControl" Src="~/DesktopModules/Spread/datecontrol.ascx" %>
<asp:Label ID="lbSort" runat="server" Visible="false" />
<asp:Label ID="lbRow" runat="server" Visible="false" />
<asp:Label ID="lbLastAction" runat="server" Visible="false" />
Show: <asp:DropDownList ID="ddlSpreader" runat="server" AutoPostBack="true">
  <asp:ListItem>View All But Deleted Spreaders</asp:ListItem>
  <asp:ListItem>View Active Spreaders</asp:ListItem>
  <asp:ListItem>View Trial Spreaders</asp:ListItem>
  <asp:ListItem>View Expired Spreaders</asp:ListItem>
  <asp:ListItem>View Hold Spreaders</asp:ListItem>
  <asp:ListItem>View Deleted Spreaders</asp:ListItem>
</asp:DropDownList><br />
Name or e-mail: <asp:TextBox ID="tbSpreader" runat="server" /> <asp:Button ID="bSearch" runat="server" Text="Search" /><br />
Registered: <spread:DateControl ID="DateControl1" runat="server" />
<asp:Button ID="bSearchDate" runat="server" Text="Search by date" /> <asp:Label ID="lbDate" runat="server" /><br />
Set the ticked spreaders to:
<asp:Button ID="bActive" runat="server" Text="Active" /> <asp:Button ID="bHold" runat="server" Text="Hold" />
<asp:Button ID="bTrial" runat="server" Text="Trial" /> <asp:Button ID="bExpire" runat="server" Text="Expired" />
<asp:Button ID="bDelete" runat="server" Text="Deleted" />
<asp:GridView ID="gvSpreader" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" PageSize="10">
  <Columns>
    <asp:TemplateField>
      <ItemTemplate>
        <input id="cbSpreader" type="checkbox" runat="server" value='<%# Eval("UserID") %>' />
      </ItemTemplate>
    </asp:TemplateField>
    <asp:BoundField DataField="UserID" HeaderText="ID" SortExpression="UserID" />
    <asp:BoundField DataField="Name" HeaderText="Name" SortExpression="Name" />
    <asp:BoundField DataField="Email" HeaderText="E-mail" SortExpression="Email" />
    <asp:BoundField DataField="date_registered" HeaderText="Registered" SortExpression="date_registered" />
    <asp:BoundField DataField="status" HeaderText="Status" SortExpression="status_id" />
    <asp:TemplateField>
      <ItemTemplate>
        <asp:LinkButton ID="lbLogin" runat="server" OnCommand="loginCommand" CommandArgument='<%# Eval("Email") %>' Text="Log in as" />
      </ItemTemplate>
    </asp:TemplateField>
  </Columns>
</asp:GridView>
<table id="TABLE2" runat="server" visible="false"><tr><td>
<asp:Button ID="bActive2" runat="server" Text="Active" /> <asp:Button ID="bHold2" runat="server" Text="Hold" />
<asp:Button ID="bTrial2" runat="server" Text="Trial" /> <asp:Button ID="bExpire2" runat="server" Text="Expired" />
<asp:Button ID="bDelete2" runat="server" Text="Deleted" />
</td></tr></table>
Rows per page: <asp:DropDownList ID="ddlRecord" runat="server" AutoPostBack="true">
  <asp:ListItem>10</asp:ListItem>
  <asp:ListItem>20</asp:ListItem>
  <asp:ListItem>50</asp:ListItem>
</asp:DropDownList>
