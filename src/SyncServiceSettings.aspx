<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/Views/Dialog.Master" Inherits="CylaTia.Clients.WebAdmin.SyncServiceSettings" %>
<asp:Content ContentPlaceHolderID="CustomHeader" runat="server">
    <script type="text/javascript" src="<%= ResolveUrl("~/ServiceSettings.js") %>"></script>
</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3><%= GetTranslation("[ME_TXT-SyncServiceSettings]") %></h3>
    <form id="frmSettings" onsubmit="return ServiceSettings_Save(this);">
    <table>
        <tr><td><label for="syncEnabled">Sync on</label></td><td><input type="checkbox" id="syncEnabled" name="syncEnabled" /></td></tr>
        <tr><td><label for="syncHeartbeat">Heartbeat (seconds)</label></td><td><input type="text" id="syncHeartbeat" name="syncHeartbeat" /></td></tr>
        <tr><td><label for="syncMaxItems">Items per sync</label></td><td><input type="text" id="syncMaxItems" name="syncMaxItems" /></td></tr>
    </table>
    <input type="submit" value="<%= GetTranslation("[ME_TXT-Save]") %>" />
    </form>
    <script type="text/javascript">ServiceSettings_Load('frmSettings');</script>
</asp:Content>
