<%@ Page Language="vb" AutoEventWireup="false" %>
<%@ Register TagPrefix="spread" TagName="Upload" Src="~/DesktopModules/Spread/upload_Subscribers.ascx" %>
<html>
<head><title>Add subscribers</title></head>
<body>
<form id="form1" runat="server" enctype="multipart/form-data">
<spread:Upload ID="upload_Subscribers1" runat="server" />
</form>
</body>
</html>
