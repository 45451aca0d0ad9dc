<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/Views/Dialog.Master" Inherits="CylaTia.Clients.WebAdmin.SMTPServiceSettings" %>
<asp:Content ContentPlaceHolderID="CustomHeader" runat="server">
    <script type="text/javascript" src="<%= ResolveUrl("~/ServiceSettings.js") %>"></script>
</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3>SMTP Service Settings</h3>
    <form id="frmSettings" onsubmit="return ServiceSettings_Save(this);">
    <table>
        <tr><td><label for="smtpPort">Port</label></td><td><input type="text" id="smtpPort" name="smtpPort" /></td></tr>
        <tr><td><label for="smtpMaxMessageSize">Largest message (KB, 0 = any)</label></td><td><input type="text" id="smtpMaxMessageSize" name="smtpMaxMessageSize" /></td></tr>
        <tr><td><label for="smtpMaxRecipients">Maximum recipients</label></td><td><input type="text" id="smtpMaxRecipients" name="smtpMaxRecipients" /></td></tr>
        <tr><td><label for="smtpGreylisting">Greylisting</label></td><td><input type="checkbox" id="smtpGreylisting" name="smtpGreylisting" /></td></tr>
        <tr><td><label for="smtpBanner">Banner</label></td><td><input type="text" id="smtpBanner" name="smtpBanner" /></td></tr>
        <tr><td><label for="smtpRelayAccess">Relay by default</label></td><td><select id="smtpRelayAccess" name="smtpRelayAccess"><option value="1">Allow</option><option value="0">Deny</option></select></td></tr>
        <tr><td><label for="smtpRelayAccessAddresses">Relay IP list</label></td><td><select id="smtpRelayAccessAddresses" size="4"></select></td></tr>
        <tr><td><label for="smtpIPAccess">SMTP connections by default</label></td><td><select id="smtpIPAccess" name="smtpIPAccess"><option value="1">Allow</option><option value="0">Deny</option></select></td></tr>
        <tr><td><label for="smtpIPAccessAddresses">SMTP IP list</label></td><td><select id="smtpIPAccessAddresses" size="4"></select></td></tr>
        <tr><td><label for="popIPAccess">POP connections by default</label></td><td><select id="popIPAccess" name="popIPAccess"><option value="1">Allow</option><option value="0">Deny</option></select></td></tr>
        <tr><td><label for="popIPAccessAddresses">POP IP list</label></td><td><select id="popIPAccessAddresses" size="4"></select></td></tr>
        <tr><td><label for="smtpGreylistExceptions">Greylist exceptions</label></td><td><select id="smtpGreylistExceptions" size="4"></select></td></tr>
        <tr><td><label for="smtpBlockedAddresses">Blocked addresses</label></td><td><select id="smtpBlockedAddresses" size="4"></select></td></tr>
        <tr><td><label for="smtpIPBlockList">Blocked IP addresses</label></td><td><select id="smtpIPBlockList" size="4"></select></td></tr>
    </table>
    <input type="submit" value="Save" />
    </form>
    <script type="text/javascript">ServiceSettings_Load('frmSettings');</script>
</asp:Content>
