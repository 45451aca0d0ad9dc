<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.Mondo.SMS" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="ScriptsInclude" Src="~/_ScriptsInclude.ascx" %>
<%@ Register TagPrefix="me" TagName="Button" Src="~/Mondo/uscButton.ascx" %>
<%@ Register TagPrefix="me" TagName="Search" Src="~/Mondo/uscSearch.ascx" %>
<%@ Register TagPrefix="me" TagName="MessageList" Src="~/Mondo/uscMessageList.ascx" %>
<!DOCTYPE html>
<html>
<head>
    <title>SMS</title>
    <me:StyleHeader ID="UscStyleHeader1" runat="server" />
    <me:ScriptsInclude ID="ScriptsInclude1" runat="server" />
    <script type="text/javascript" src="<%= ResolveUrl("~/Mondo/WebAdmin.js") %>"></script>
    <script type="text/javascript">
        // Each row's action opens its dialog; a heading sorts the list by its column.
        window.onListAction = function (sType, sId) {
            var sCmd = { EDIT: 'Edit', REMOVE: 'Delete', VIEW: 'View' }[sType];
            if (sCmd) ShowWindow('SMSDetails.aspx?ME_VALIDATIONTOKEN=<%= Session["ME_VALIDATIONTOKEN"] %>&ID=' + encodeURIComponent(sId) + '&DialogCmd=' + sCmd, 'CylaTiaUser', 'resizable:1;center:yes;dialogWidth:510px;dialogHeight:500px');
        };
        function SMS_Sort(oEvent) {
            var oList = MessageLists['tblDirectories'], sField = oEvent.target.textContent;
            if (sField != 'NUMBER' && sField != 'ADDRESS') return;
            var sOrder = oList.extra == '&SortField=' + sField + '&SortOrder=Asc' ? 'Desc' : 'Asc';
            oList.extra = '&SortField=' + sField + '&SortOrder=' + sOrder;
            oList.page = 1;
            MessageList_Refresh('tblDirectories');
        }
    </script>
</head>
<body class="ListView">
    <me:LanguageToken ID="uscToken" runat="server" />
    <form id="frmUserList" runat="server">
        <p><asp:Literal ID="litInstructions" runat="server" /></p>
        <p><asp:Literal ID="litConfigureMailboxes" runat="server" /></p>
        <me:Button ID="btnAdd" runat="server" />
        <me:Search ID="btnSearch" runat="server" />
        <me:MessageList ID="tblDirectories" runat="server" Cmd="LIST-SMS" />
        <script type="text/javascript">document.getElementById('tblDirectories').tHead.onclick = SMS_Sort;</script>
    </form>
</body>
</html>
