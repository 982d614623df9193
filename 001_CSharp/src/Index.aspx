<%@ Page Language="C#" %>
<html>
<head><title>Index</title></head>
<body>
<p>Index</p>
</body>
</html>
