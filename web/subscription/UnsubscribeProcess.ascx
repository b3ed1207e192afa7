<%@ Control Language="vb" AutoEventWireup="false" Inherits="Spread.subscription.Manager.UnsubscribeProcess" %>
<asp:Label ID="lbResult" runat="server" />
