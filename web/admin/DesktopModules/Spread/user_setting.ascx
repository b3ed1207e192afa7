<%@ Control Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_User_Setting" %>
<h2>Settings</h2>
Language of your campaigns:
<asp:DropDownList ID="ddlLang" runat="server" DataSourceID="SqlDataSource1" DataTextField="lang" DataValueField="lang" />
<asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:DefConnStr %>"
  SelectCommand="SELECT 'en' AS lang UNION ALL SELECT 'de' UNION ALL SELECT 'es' UNION ALL SELECT 'fr' UNION ALL SELECT 'it' UNION ALL SELECT 'nl' UNION ALL SELECT 'pt'" />
<asp:Button ID="bSubmit" runat="server" Text="Save" />
<asp:Label ID="lblResult" runat="server" />
