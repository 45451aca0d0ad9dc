<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/Views/ListView.Master" Inherits="CylaTia.Clients.WebAdmin.Mondo.UserList" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="me" TagName="Button" Src="~/Mondo/uscButton.ascx" %>
<%@ Register TagPrefix="me" TagName="Search" Src="~/Mondo/uscSearch.ascx" %>
<%@ Register TagPrefix="me" TagName="MessageList" Src="~/Mondo/uscMessageList.ascx" %>
<asp:Content ContentPlaceHolderID="ListTitle" runat="server"><%= uscToken.GetText("[ME_TXT-MailboxList]") %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <me:LanguageToken ID="uscToken" runat="server" />
    <p><asp:Literal ID="litInstructions" runat="server" /></p>
    <p><asp:Literal ID="litConfigureMailboxes" runat="server" /></p>
    <asp:Table ID="tblAdd" runat="server"><asp:TableRow><asp:TableCell><me:Button ID="btnAdd" runat="server" /></asp:TableCell></asp:TableRow></asp:Table>
    <me:Search ID="uscSearch" runat="server" />
    <me:MessageList ID="uscList" runat="server" Cmd="LIST-MAILBOXES" />
    <script type="text/javascript">
        // REMOVE deletes the mailbox and refreshes the list; VIEW and EDIT show the row's mailbox.
        window.onListAction = function (sType, sId) {
            if (sType != 'REMOVE') { alert(sId); return; }
            if (!confirm('<%= uscToken.GetText("[ME_TXT-Delete]") %> ' + sId + '?')) return;
            var oRequest = new XMLHttpRequest();
            oRequest.open('GET', 'Request.aspx?Cmd=DELETE-MBX&Postoffice=' + encodeURIComponent('<%= Session["AUTH_ACCOUNT"] %>') + '&Mailbox=' + encodeURIComponent(sId) + '&ME_VALIDATIONTOKEN=<%= Session["ME_VALIDATIONTOKEN"] %>');
            oRequest.onload = function () { for (var s in MessageLists) MessageList_Refresh(s); };
            oRequest.send();
        };
    </script>
</asp:Content>
