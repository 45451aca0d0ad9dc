<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/Views/Dialog.Master" Inherits="CylaTia.Clients.WebAdmin.IndexingServiceSettings" %>
<asp:Content ContentPlaceHolderID="CustomHeader" runat="server">
    <script type="text/javascript" src="<%= ResolveUrl("~/ServiceSettings.js") %>"></script>
</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3><%= GetTranslation("[ME_TXT-IndexingServiceSettings]") %></h3>
    <form id="frmSettings" onsubmit="return ServiceSettings_Save(this);">
    <table>
        <tr><td><label for="indexEnabled">Indexing on</label></td><td><input type="checkbox" id="indexEnabled" name="indexEnabled" /></td></tr>
        <tr><td><label for="indexInterval">Interval (minutes)</label></td><td><input type="text" id="indexInterval" name="indexInterval" /></td></tr>
        <tr><td><label for="indexAttachments">Index attachments</label></td><td><input type="checkbox" id="indexAttachments" name="indexAttachments" /></td></tr>
        <tr><td><label for="indexMaxFileSize">Largest file (KB)</label></td><td><input type="text" id="indexMaxFileSize" name="indexMaxFileSize" /></td></tr>
    </table>
    <input type="submit" value="<%= GetTranslation("[ME_TXT-Save]") %>" />
    </form>
    <script type="text/javascript">ServiceSettings_Load('frmSettings');</script>
</asp:Content>
