<%@ Page Language="vb" AutoEventWireup="false" Inherits="admin_Spread_EditTempCat" %>
<%@ Register TagPrefix="spread" TagName="NavMenu" Src="~/admin/Spread/templateSettingNavMenu.ascx" %>
<%@ Register TagPrefix="spread" TagName="EditTemplateCat" Src="~/admin/Edit_TemplateCat.ascx" %>
<html>
<head><title>Template categories</title></head>
<body>
<form id="form1" runat="server">
<spread:NavMenu ID="TemplateSettingNavMenu1" runat="server" />
<spread:EditTemplateCat ID="Edit_TemplateCat1" runat="server" />
</form>
</body>
</html>
