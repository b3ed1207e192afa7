<%@ Page Language="vb" AutoEventWireup="false" %>
<%@ Register TagPrefix="spread" TagName="SpreaderManagement" Src="~/admin/Spread/SpreaderManagement.ascx" %>
<%@ Register TagPrefix="spread" TagName="SitePath" Src="~/DesktopModules/Spread/sitepath.ascx" %>
<html>
<head><title>Spreaders</title></head>
<body>
<form id="form1" runat="server">
<spread:SitePath ID="SitePath1" runat="server" />
<h2>Spreaders</h2>
<spread:SpreaderManagement ID="SpreaderManagement1" runat="server" />
</form>
</body>
</html>
