<%@ Control Language="vb" AutoEventWireup="false" Inherits="DesktopModules_Spread_EditCampaign_Wizard" %>
<%@ Register TagPrefix="spread" TagName="Content" Src="~/AddCampaign/Content.ascx" %>
<%@ Register TagPrefix="spread" TagName="Who" Src="~/EditCampaign/Who.ascx" %>
<%@ Register TagPrefix="spread" TagName="When" Src="~/AddCampaign/When.ascx" %>
<spread:Content ID="AddCampaign_Content1" runat="server" />
<hr />
<spread:Who ID="EditCampaign_Who1" runat="server" />
<hr />
<spread:When ID="AddCampaign_When1" runat="server" />
