<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/Views/Dialog.Master" Inherits="CylaTia.Clients.WebAdmin.StoreServiceSettings" %>
<asp:Content ContentPlaceHolderID="CustomHeader" runat="server">
    <script type="text/javascript" src="<%= ResolveUrl("~/ServiceSettings.js") %>"></script>
</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3><%= GetTranslation("[ME_TXT-StoreServiceSettings]") %></h3>
    <form id="frmSettings" onsubmit="return ServiceSettings_Save(this);">
    <table>
        <tr><td><label for="storeDeletedItemsDays">Keep deleted items (days)</label></td><td><input type="text" id="storeDeletedItemsDays" name="storeDeletedItemsDays" /></td></tr>
        <tr><td><label for="storeQuarantineDays">Keep quarantine (days)</label></td><td><input type="text" id="storeQuarantineDays" name="storeQuarantineDays" /></td></tr>
        <tr><td><label for="storeMaxMessageSize">Largest message (KB, 0 = any)</label></td><td><input type="text" id="storeMaxMessageSize" name="storeMaxMessageSize" /></td></tr>
        <tr><td><label for="storeLogLevel">Log level</label></td><td><select id="storeLogLevel" name="storeLogLevel"><option>None</option><option>Normal</option><option>Debug</option></select></td></tr>
    </table>
    <input type="submit" value="<%= GetTranslation("[ME_TXT-Save]") %>" />
    </form>
    <script type="text/javascript">ServiceSettings_Load('frmSettings');</script>
</asp:Content>
