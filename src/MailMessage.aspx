<%@ Page Language="vb" %>
<!DOCTYPE html>
<html>
<head><title>Message</title></head>
<body><%= Server.HtmlEncode(Convert.ToString(Session("targetmessage"))) %></body>
</html>
