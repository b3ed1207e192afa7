<%@ Page Language="vb" AutoEventWireup="false" Inherits="admin_Spread_EditTemplate" ValidateRequest="false" %>
<%@ Register TagPrefix="spread" TagName="NavMenu" Src="~/admin/Spread/templateSettingNavMenu.ascx" %>
<%@ Register TagPrefix="spread" TagName="EditTemplate" Src="~/admin/Spread/Edit_Template.ascx" %>
<html>
<head><title>Template</title></head>
<body>
<form id="form1" runat="server">
<spread:NavMenu ID="TemplateSettingNavMenu1" runat="server" />
<spread:EditTemplate ID="Edit_Template1" runat="server" />
</form>
</body>
</html>
