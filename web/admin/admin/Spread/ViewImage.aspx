<%@ Page Language="vb" AutoEventWireup="false" Inherits="admin_Spread_ViewImage" %>
<html>
<head><title>Preview</title></head>
<body>
<form id="form1" runat="server">
<asp:Image ID="ImgPreview" runat="server" />
</form>
</body>
</html>
