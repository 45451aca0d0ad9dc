<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/Views/Dialog.Master" Inherits="CylaTia.Clients.WebAdmin.Mondo.UserWizard1" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <me:LanguageToken ID="uscToken" runat="server" />
    <h1><%= GetTranslation("[ME_TXT-NewMailbox]") %></h1>
    <form id="frmMailbox" onsubmit="return UserWizard_Submit(this);">
        <input type="hidden" name="ME_VALIDATIONTOKEN" value="<%= Session["ME_VALIDATIONTOKEN"] %>" />
        <input type="hidden" name="Postoffice" />
        <table>
            <tr><td><%= GetTranslation("[ME_TXT-Mailbox]") %></td><td><input type="text" name="Mailbox" onkeyup="UserWizard_Maps(this.form)" /></td></tr>
            <tr><td><%= GetTranslation("[ME_TXT-Password]") %></td><td><input type="password" name="Password" /></td></tr>
            <tr><td><%= GetTranslation("[ME_TXT-DisplayName]") %></td><td><input type="text" name="DisplayName" /></td></tr>
            <tr><td><%= GetTranslation("[ME_TXT-Rights]") %></td><td><select name="Rights">
                <option value="USER"><%= GetTranslation("[ME_TXT-User]") %></option>
                <option value="ADMIN"><%= GetTranslation("[ME_TXT-Administrator]") %></option>
                <option value="SYSADMIN"><%= GetTranslation("[ME_TXT-SystemAdministrator]") %></option></select></td></tr>
            <tr><td><%= GetTranslation("[ME_TXT-Status]") %></td><td><select name="Enabled">
                <option value="on"><%= GetTranslation("[ME_TXT-Enabled]") %></option>
                <option value="off"><%= GetTranslation("[ME_TXT-Disabled]") %></option></select></td></tr>
            <tr><td><label><input type="checkbox" name="RedirectStatus" /> <%= GetTranslation("[ME_TXT-RedirectTo]") %></label></td><td><input type="text" name="RedirectAddress" /></td></tr>
            <tr><td><%= GetTranslation("[ME_TXT-Quota]") %></td><td><select name="QuotaStatus">
                <option value="1"><%= GetTranslation("[ME_TXT-Limited]") %></option>
                <option value="0"><%= GetTranslation("[ME_TXT-Unlimited]") %></option></select>
                <input type="text" name="QuotaSize" size="6" value="<%= GetDefaultMailboxQuotaSize() %>" /> MB</td></tr>
            <tr id="rowDirectory"><td></td><td><label><input type="checkbox" name="AddToDirectory" /> <%= GetTranslation("[ME_TXT-AddToDirectory]") %></label></td></tr>
            <tr><th colspan="2"><%= GetTranslation("[ME_TXT-AddressMaps]") %></th></tr>
            <tbody id="tblMaps"></tbody>
        </table>
        <input type="submit" value="<%= GetTranslation("[ME_TXT-Create]") %>" />
        <input type="button" value="<%= GetTranslation("[ME_TXT-Close]") %>" onclick="self.close();" />
    </form>
    <div id="divResult"></div>
    <script type="text/javascript">
        var oOptions = <%= JSONGetFormOptions() %>, aDomains = <%= GetJSDomainArray() %>, iDirectoryMode = <%= GetDirectoryProvisioningMode() %>;
        var oForm = document.getElementById('frmMailbox');
        oForm.Postoffice.value = oOptions.Postoffice;
        if (oOptions.IsSYSADMIN != '1') oForm.Rights.remove(2);
        if (oOptions.CanEditMailboxSize != '1' && oOptions.CanOverideUserSettings != '1') oForm.QuotaStatus.disabled = oForm.QuotaSize.disabled = true;
        // Directory provisioning: 1 adds the entry unless unticked, 2 never adds one.
        oForm.AddToDirectory.checked = iDirectoryMode == 1;
        if (iDirectoryMode == 2) document.getElementById('rowDirectory').style.display = 'none';
        // One row per domain of the postoffice: map mailbox@domain to the new mailbox (Yes/No).
        for (var i = 0; i < aDomains.length; i++) {
            document.getElementById('tblMaps').insertRow(-1).innerHTML = '<td><select name="AddressMap_Status"><option value="on"><%= GetTranslation("[ME_TXT-Yes]") %></option><option value="off"><%= GetTranslation("[ME_TXT-No]") %></option></select></td>' +
                '<td><input type="text" name="AddressMap" readonly="readonly" data-domain="' + aDomains[i] + '" /></td>';
        }
        function UserWizard_Maps(oForm) {
            var aMaps = oForm.querySelectorAll('input[name=AddressMap]');
            for (var i = 0; i < aMaps.length; i++) aMaps[i].value = oForm.Mailbox.value + '@' + aMaps[i].getAttribute('data-domain');
        }
        function UserWizard_Submit(oForm) {
            var iMax = parseInt(oOptions.MaxMailboxSize) || 0;
            if (iMax > 0 && oOptions.CanOverideUserSettings != '1' && !oForm.QuotaSize.disabled && (oForm.QuotaStatus.value == '0' || (parseInt(oForm.QuotaSize.value) || 0) > iMax)) {
                alert('<%= GetTranslation("[ME_TXT-TheQuotaMayNotBeAbove]") %> ' + iMax + ' MB');
                return false;
            }
            var oRequest = new XMLHttpRequest();
            oRequest.open('POST', 'Request.aspx?Cmd=ADD-MBX');
            oRequest.onload = function () {
                var oXml = oRequest.responseXML, oValue = oXml && oXml.getElementsByTagName('RETURN_VALUE')[0], oError = oXml && oXml.getElementsByTagName('ERROR_DESCRIPTION')[0];
                var bDone = oValue && oValue.textContent == '0';
                document.getElementById('divResult').innerHTML = bDone ? '<%= GetTranslation("[ME_TXT-Success]") %>' : (oError ? oError.textContent : oRequest.responseText);
                if (bDone && window.opener && window.opener.MessageLists) for (var s in window.opener.MessageLists) window.opener.MessageList_Refresh(s);
            };
            oRequest.send(new FormData(oForm));
            return false;
        }
    </script>
</asp:Content>
