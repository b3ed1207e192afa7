<%@ Control Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_RawReportNav" %>
<asp:HyperLink ID="Sent" runat="server" Text="Sent" /> |
<asp:HyperLink ID="Opens" runat="server" Text="Opens" /> |
<asp:HyperLink ID="Clicks" runat="server" Text="Clicks" /> |
<asp:HyperLink ID="Bounces" runat="server" Text="Bounces" />
