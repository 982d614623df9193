<%@ Page Language="C#" AutoEventWireup="false" Inherits="VBNet.Index" %>
<html>
<head><title>Index</title></head>
<body>
<p>Index</p>
</body>
</html>
