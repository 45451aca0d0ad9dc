<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.Mondo.Welcome" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<!DOCTYPE html>
<html>
<head>
    <title>WebAdmin</title>
    <me:StyleHeader ID="StyleHeader" runat="server" />
</head>
<body>
    <me:LanguageToken ID="uscToken" runat="server" />
    <h1><%= uscToken.GetText("[ME_TXT-WelcomeToWebAdmin]") %></h1>
    <p><asp:HyperLink ID="hypMailboxes" runat="server" NavigateUrl="UserList.aspx"><%= uscToken.GetText("[ME_TXT-ManageMailboxes]") %></asp:HyperLink></p>
    <script type="text/javascript">
        // The mailbox list needs the page's validation token, which this page's address carries.
        document.getElementById('hypMailboxes').href += location.search;
    </script>
</body>
</html>
