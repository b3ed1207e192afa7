<%@ Control Language="vb" AutoEventWireup="false" Inherits="admin_Spread_templateSettingNavMenu" %>
<asp:HyperLink ID="hlTemplates" runat="server" NavigateUrl="~/templateSetting.aspx" Text="Templates" /> |
<asp:HyperLink ID="hlNewTemplate" runat="server" NavigateUrl="~/Admin/EditTemplate.aspx" Text="New template" /> |
<asp:HyperLink ID="hlCategories" runat="server" NavigateUrl="~/Admin/EditTempCat.aspx" Text="Template categories" />
