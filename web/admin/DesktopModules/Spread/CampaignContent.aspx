<%@ Page Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_CampaignContent" %>
<form id="form1" runat="server"></form>
