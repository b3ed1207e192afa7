<%@ Page Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_SubscribeForm" %>
