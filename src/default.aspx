<%@ Page Language="VB" Inherits="_default" %>
<html>
<head><title>Domain search</title></head>
<body>
<form method="get" action="default.aspx">
<input type="text" name="dom" />
<input type="submit" value="Search" />
</form>
<table><%= Result %></table>
</body>
</html>
