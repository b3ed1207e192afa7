<%@ Page Language="vb" %>
<html>
<head><title>Invalid page</title></head>
<body>
<h3>Invalid page</h3>
<p>The address you opened is not valid. Please check the link you followed.</p>
</body>
</html>
