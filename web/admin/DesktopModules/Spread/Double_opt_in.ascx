<%@ Control Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_Double_opt_in" %>
<h2>Double opt-in</h2>
<p>With double opt-in on, a new subscriber gets a mail to confirm the subscription.</p>
<asp:RadioButton ID="rbOn" runat="server" GroupName="DoubleOptIn" AutoPostBack="True" Text="On" />
<asp:RadioButton ID="rbOff" runat="server" GroupName="DoubleOptIn" AutoPostBack="True" Text="Off" />
<p><asp:Label ID="lbset" runat="server" /><asp:Label ID="lbOption" runat="server" /></p>
