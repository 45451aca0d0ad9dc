<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/Views/Dialog.Master" Inherits="CylaTia.Clients.WebAdmin.WebAdminServiceSettings" %>
<asp:Content ContentPlaceHolderID="CustomHeader" runat="server">
    <script type="text/javascript" src="<%= ResolveUrl("~/ServiceSettings.js") %>"></script>
</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3><%= GetTranslation("[ME_TXT-WebAdminServiceSettings]") %></h3>
    <form id="frmSettings" onsubmit="return ServiceSettings_Save(this);">
    <table>
        <tr><td><label for="webadminPort">Port</label></td><td><input type="text" id="webadminPort" name="webadminPort" /></td></tr>
        <tr><td><label for="webadminSessionTimeout">Session timeout (minutes)</label></td><td><input type="text" id="webadminSessionTimeout" name="webadminSessionTimeout" /></td></tr>
        <tr><td><label for="webadminLogLevel">Log level</label></td><td><select id="webadminLogLevel" name="webadminLogLevel"><option>None</option><option>Normal</option><option>Debug</option></select></td></tr>
    </table>
    <input type="submit" value="<%= GetTranslation("[ME_TXT-Save]") %>" />
    </form>
    <script type="text/javascript">ServiceSettings_Load('frmSettings');</script>
</asp:Content>
