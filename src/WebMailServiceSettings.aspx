<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/Views/Dialog.Master" Inherits="CylaTia.Clients.WebAdmin.WebMailServiceSettings" %>
<asp:Content ContentPlaceHolderID="CustomHeader" runat="server">
    <script type="text/javascript" src="<%= ResolveUrl("~/ServiceSettings.js") %>"></script>
</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3>WebMail Service Settings</h3>
    <form id="frmSettings" onsubmit="return ServiceSettings_Save(this);">
    <table>
        <tr><td><label for="webmailPort">Port</label></td><td><input type="text" id="webmailPort" name="webmailPort" /></td></tr>
        <tr><td><label for="webmailSessionTimeout">Session timeout (minutes)</label></td><td><input type="text" id="webmailSessionTimeout" name="webmailSessionTimeout" /></td></tr>
        <tr><td><label for="webmailDefaultSkin">Default skin</label></td><td><input type="text" id="webmailDefaultSkin" name="webmailDefaultSkin" /></td></tr>
        <tr><td><label for="webmailMaxAttachmentSize">Largest attachment (KB)</label></td><td><input type="text" id="webmailMaxAttachmentSize" name="webmailMaxAttachmentSize" /></td></tr>
    </table>
    <input type="submit" value="Save" />
    </form>
    <script type="text/javascript">ServiceSettings_Load('frmSettings');</script>
</asp:Content>
