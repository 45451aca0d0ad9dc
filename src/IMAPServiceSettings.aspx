<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/Views/Dialog.Master" Inherits="CylaTia.Clients.WebAdmin.IMAPServiceSettings" %>
<asp:Content ContentPlaceHolderID="CustomHeader" runat="server">
    <script type="text/javascript" src="<%= ResolveUrl("~/ServiceSettings.js") %>"></script>
</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3><%= GetTranslation("[ME_TXT-IMAPServiceSettings]") %></h3>
    <form id="frmSettings" onsubmit="return ServiceSettings_Save(this);">
    <table>
        <tr><td><label for="imapPort">Port</label></td><td><input type="text" id="imapPort" name="imapPort" /></td></tr>
        <tr><td><label for="imapSSLPort">SSL port</label></td><td><input type="text" id="imapSSLPort" name="imapSSLPort" /></td></tr>
        <tr><td><label for="imapMaxConnections">Maximum connections</label></td><td><input type="text" id="imapMaxConnections" name="imapMaxConnections" /></td></tr>
        <tr><td><label for="imapIdleTimeout">Idle timeout (minutes)</label></td><td><input type="text" id="imapIdleTimeout" name="imapIdleTimeout" /></td></tr>
    </table>
    <input type="submit" value="<%= GetTranslation("[ME_TXT-Save]") %>" />
    </form>
    <script type="text/javascript">ServiceSettings_Load('frmSettings');</script>
</asp:Content>
