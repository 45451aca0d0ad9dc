<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/Views/ListView.Master" Inherits="CylaTia.Clients.WebAdmin.Mondo.DomainList" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="me" TagName="Button" Src="~/Mondo/uscButton.ascx" %>
<%@ Register TagPrefix="me" TagName="Search" Src="~/Mondo/uscSearch.ascx" %>
<%@ Register TagPrefix="me" TagName="MessageList" Src="~/Mondo/uscMessageList.ascx" %>
<asp:Content ContentPlaceHolderID="ListTitle" runat="server"><%= uscToken.GetText("[ME_TXT-Domains]") %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <me:LanguageToken ID="uscToken" runat="server" />
    <me:Search ID="btnSearch" runat="server" />
    <me:MessageList ID="tblDomains" runat="server" Cmd="LIST-DOMAINS" />
    <asp:Table ID="tblAdd" runat="server">
        <asp:TableRow><asp:TableCell><me:Button ID="btnAdd" runat="server" /></asp:TableCell></asp:TableRow>
    </asp:Table>
</asp:Content>
