<%@ Page Language="VB" Inherits="view" %>
<html>
<head><title>Whois</title></head>
<body>
<p><%= Reply %></p>
</body>
</html>
