<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/Views/ListView.Master" Inherits="CylaTia.Clients.WebAdmin.Mondo.DirectoryList" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="me" TagName="Button" Src="~/Mondo/uscButton.ascx" %>
<%@ Register TagPrefix="me" TagName="Search" Src="~/Mondo/uscSearch.ascx" %>
<%@ Register TagPrefix="me" TagName="MessageList" Src="~/Mondo/uscMessageList.ascx" %>
<asp:Content ContentPlaceHolderID="ListTitle" runat="server"><%= uscToken.GetText("[ME_TXT-Directory]") %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <me:LanguageToken ID="uscToken" runat="server" />
    <me:Search ID="btnSearch" runat="server" />
    <me:MessageList ID="tblDirectory" runat="server" Cmd="LIST-DIRECTORIES" />
    <asp:Table ID="tblAdd" runat="server">
        <asp:TableRow><asp:TableCell><me:Button ID="btnAdd" runat="server" /></asp:TableCell></asp:TableRow>
    </asp:Table>
</asp:Content>
