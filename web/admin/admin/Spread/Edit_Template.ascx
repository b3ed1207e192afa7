<%@ Control Language="vb" AutoEventWireup="false" Inherits="admin_Spread_Edit_Template" %>
<table><tr><td valign="top">
Category (choose one):
<asp:TreeView ID="Tree" runat="server" />
<asp:CheckBox ID="CBPrivate" runat="server" AutoPostBack="True" Text="Private to user:" />
<asp:DropDownList ID="allUsers" runat="server" DataTextField="Email" DataValueField="UserID" />
</td><td valign="top">
Name: <asp:TextBox ID="tbTemplateName" runat="server" />
<asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="tbTemplateName" ErrorMessage="Required" /><br />
Source HTML: <asp:Label ID="lbSource" runat="server" /> <asp:FileUpload ID="fileSource" runat="server" />
<asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="fileSource" ErrorMessage="Required" /><br />
Preview image: <asp:Label ID="lbPreview" runat="server" /> <asp:FileUpload ID="filePreview" runat="server" />
<asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="filePreview" ErrorMessage="Required" /><br />
<asp:Label ID="lbSourceCode" runat="server" Text="Source:" /><br />
<asp:TextBox ID="tbTemplate" runat="server" TextMode="MultiLine" Rows="15" Columns="80" /><br />
Extra files:<br />
<asp:FileUpload ID="FileUpload1" runat="server" /> <asp:FileUpload ID="FileUpload2" runat="server" /><br />
<asp:FileUpload ID="FileUpload3" runat="server" /> <asp:FileUpload ID="FileUpload4" runat="server" /><br />
<asp:FileUpload ID="FileUpload5" runat="server" /> <asp:FileUpload ID="FileUpload6" runat="server" /><br />
<asp:FileUpload ID="FileUpload7" runat="server" /> <asp:FileUpload ID="FileUpload8" runat="server" /><br />
<asp:FileUpload ID="FileUpload9" runat="server" /> <asp:FileUpload ID="FileUpload10" runat="server" /><br />
<asp:Label ID="lbSort" runat="server" Visible="False" Text="asc" />
<asp:Label ID="lbRow" runat="server" Visible="False" />
<asp:GridView ID="gvUpload" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True">
  <Columns>
    <asp:TemplateField>
      <ItemTemplate>
        <input type="checkbox" id="cbFile" runat="server" value='<%# Eval("file_id") %>' />
      </ItemTemplate>
    </asp:TemplateField>
    <asp:BoundField DataField="file_name" HeaderText="File" SortExpression="file_name" />
    <asp:BoundField DataField="date_added" HeaderText="Added" SortExpression="date_added" />
  </Columns>
</asp:GridView>
<asp:Button ID="bDelete" runat="server" Text="Delete checked files" CausesValidation="False" />
<asp:Button ID="bSave" runat="server" Text="Save template" />
<asp:Label ID="lbResult" runat="server" /><br />
<asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="~/templateSetting.aspx" Text="Back to the templates" />
</td></tr></table>
