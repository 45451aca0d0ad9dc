<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/Views/Dialog.Master" Inherits="CylaTia.Clients.WebAdmin.LDAPServiceSettings" %>
<asp:Content ContentPlaceHolderID="CustomHeader" runat="server">
    <script type="text/javascript" src="<%= ResolveUrl("~/ServiceSettings.js") %>"></script>
</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3><%= GetTranslation("[ME_TXT-LDAPServiceSettings]") %></h3>
    <form id="frmSettings" onsubmit="return ServiceSettings_Save(this);">
    <table>
        <tr><td><label for="ldapPort">Port</label></td><td><input type="text" id="ldapPort" name="ldapPort" /></td></tr>
        <tr><td><label for="ldapSSLPort">SSL port</label></td><td><input type="text" id="ldapSSLPort" name="ldapSSLPort" /></td></tr>
        <tr><td><label for="ldapMaxResults">Maximum results</label></td><td><input type="text" id="ldapMaxResults" name="ldapMaxResults" /></td></tr>
        <tr><td><label for="ldapAnonymous">Anonymous access</label></td><td><input type="checkbox" id="ldapAnonymous" name="ldapAnonymous" /></td></tr>
    </table>
    <input type="submit" value="<%= GetTranslation("[ME_TXT-Save]") %>" />
    </form>
    <script type="text/javascript">ServiceSettings_Load('frmSettings');</script>
</asp:Content>
