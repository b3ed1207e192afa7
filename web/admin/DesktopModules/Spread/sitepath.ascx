<%@ Control Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_SitePath" %>
<asp:SiteMapPath ID="SiteMapPath1" runat="server" />
