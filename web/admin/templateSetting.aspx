<%@ Page Language="vb" AutoEventWireup="false" Inherits="templateSetting" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<%@ Register TagPrefix="spread" TagName="NavMenu" Src="~/admin/Spread/templateSettingNavMenu.ascx" %>
<%@ Register TagPrefix="spread" TagName="TemplateSettings" Src="~/admin/Spread/templatesettings.ascx" %>
<html>
<head><title>Templates</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<spread:NavMenu ID="TemplateSettingNavMenu1" runat="server" />
<spread:TemplateSettings ID="TemplateSettings1" runat="server" />
</form>
</body>
</html>
