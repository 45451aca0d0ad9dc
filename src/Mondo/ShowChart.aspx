<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.Mondo.ShowChart" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<!DOCTYPE html>
<html>
<head>
    <title>WebAdmin</title>
</head>
<body>
    <form id="form1" runat="server">
        <me:LanguageToken ID="uscToken" runat="server" />
    </form>
</body>
</html>
