<%@ Page Language="C#" AutoEventWireup="false" Inherits="System.Web.UI.Page" %>
<!DOCTYPE html>
<html>
<head><title>WebAdmin</title></head>
<body>
    <p>Your session has timed out.</p>
    <p><a href="<%= ResolveUrl("~/Login.aspx") %>" target="_top">Log in again</a></p>
</body>
</html>
