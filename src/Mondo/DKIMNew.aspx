<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/Views/Dialog.Master" Inherits="CylaTia.Clients.WebAdmin.Mondo.DKIMNew" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="ScriptsInclude" Src="~/_ScriptsInclude.ascx" %>
<asp:Content ContentPlaceHolderID="CustomHeader" runat="server">
    <me:StyleHeader ID="UscStyleHeader1" runat="server" />
    <me:ScriptsInclude ID="ScriptsInclude" runat="server" />
</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <me:LanguageToken ID="uscToken" runat="server" />
    <form id="frmDKIMSelect" runat="server">
        <asp:Literal ID="litError" runat="server" />
        <table>
            <tr><td class="ME_FieldLabel"><%= GetTranslation("[ME_TXT-SelectorName]") %></td><td><asp:TextBox ID="txtSelectorName" runat="server" /></td></tr>
            <tr><td class="ME_FieldLabel"><%= GetTranslation("[ME_TXT-KeySize]") %></td><td><asp:DropDownList ID="lstKeySize" runat="server"><asp:ListItem Value="" Text="" /></asp:DropDownList></td></tr>
        </table>
        <asp:Button ID="btnAction" runat="server" OnClick="CreateSelector" />
        <asp:Button ID="btnCancel" runat="server" OnClientClick="self.close(); return false;" />
    </form>
</asp:Content>
