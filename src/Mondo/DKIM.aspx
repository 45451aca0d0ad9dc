<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/Views/Dialog.Master" Inherits="CylaTia.Clients.WebAdmin.Mondo.DKIM" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="ScriptsInclude" Src="~/_ScriptsInclude.ascx" %>
<%@ Register TagPrefix="me" TagName="Button" Src="~/Mondo/uscButton.ascx" %>
<%@ Register TagPrefix="me" TagName="Search" Src="~/Mondo/uscSearch.ascx" %>
<%@ Register TagPrefix="me" TagName="MessageList" Src="~/Mondo/uscMessageList.ascx" %>
<asp:Content ContentPlaceHolderID="CustomHeader" runat="server">
    <me:StyleHeader ID="UscStyleHeader1" runat="server" />
    <me:ScriptsInclude ID="ScriptsInclude1" runat="server" />
    <script type="text/javascript">
        window.onListAction = function (sType, sId) {
            if (sType == 'CREATE') ShowWindow('DKIMNew.aspx?Domain=' + encodeURIComponent(sId) + '&ME_VALIDATIONTOKEN=<%= Session["ME_VALIDATIONTOKEN"] %>', 'CylaTiaDKIM', 'resizable:1;center:yes;dialogWidth:400px;dialogHeight:260px');
        };
    </script>
</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <me:LanguageToken ID="uscToken" runat="server" />
    <form id="frmDomainList" runat="server">
        <h1><%= GetTranslation("[ME_TXT-DKIM]") %></h1>
        <me:Search ID="btnSearch" runat="server" />
        <p><asp:Label ID="lblWarning" runat="server" CssClass="Warning"><%= GetTranslation("[ME_TXT-DKIMSigningIsOff]") %></asp:Label></p>
        <me:MessageList ID="tblDirectories" runat="server" Cmd="LIST-DKIM-DOMAINS" />
        <asp:Table ID="tblAdd" runat="server">
            <asp:TableRow><asp:TableCell><me:Button ID="btnAdd" runat="server" Visible="false" /></asp:TableCell></asp:TableRow>
        </asp:Table>
    </form>
</asp:Content>
