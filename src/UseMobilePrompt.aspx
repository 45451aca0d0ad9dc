<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.UseMobilePrompt" %>
<!DOCTYPE html>
<html>
<head><title>WebAdmin</title></head>
<body>
    <p>Which version of WebAdmin do you want to use?</p>
    <p><a href="UseMobilePrompt.aspx?DeviceType=Mobile">Mobile</a> | <a href="UseMobilePrompt.aspx?DeviceType=Desktop">Desktop</a></p>
</body>
</html>
