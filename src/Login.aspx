<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.Login" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<!DOCTYPE html>
<html>
<head>
    <title>WebAdmin</title>
    <me:StyleHeader ID="StyleHeader" runat="server" />
</head>
<body>
    <form id="frmLogin" onsubmit="return Login_Submit();">
        <table>
            <tr><td class="ME_FieldLabel">Mailbox</td><td><input type="text" id="txtUsername" name="txtUsername" value="<%: RememberedUser %>" placeholder="mailbox@postoffice" /></td></tr>
            <tr><td class="ME_FieldLabel">Password</td><td><input type="password" id="txtPassword" name="txtPassword" /></td></tr>
            <tr id="rowKey" style="display:none"><td class="ME_FieldLabel">Key</td><td><input type="text" id="txtKey" name="txtKey" autocomplete="off" /><br /><img id="imgQRCode" alt="" style="display:none" /></td></tr>
            <tr><td class="ME_FieldLabel">Language</td><td><select id="ddlLanguages" name="ddlLanguages"><option value="en">English</option></select></td></tr>
            <tr><td class="ME_FieldLabel">Skin</td><td><select id="ddlSkins" name="ddlSkins"><option value="Default">Default</option></select></td></tr>
            <tr><td></td><td><label><input type="checkbox" id="chkRemember" name="chkRemember" /> Remember me</label></td></tr>
            <tr><td></td><td><input type="submit" value="Log in" /></td></tr>
        </table>
        <p id="lblFailure"></p>
    </form>
    <script type="text/javascript">
        function Login_Submit() {
            var oRequest = new XMLHttpRequest();
            oRequest.open('POST', 'Mondo/Request.aspx?Cmd=LOGIN');
            oRequest.onload = function () {
                var oAnswer = JSON.parse(oRequest.responseText);
                var oToken = /(?:^|;\s*)WebAdminToken=([^;]*)/.exec(document.cookie);
                if (oAnswer.AuthenticationResult == 1 && oToken) {
                    location.href = 'Mondo/Welcome.aspx?ME_VALIDATIONTOKEN=' + encodeURIComponent(oToken[1]);
                    return;
                }
                document.getElementById('lblFailure').textContent = oAnswer.sFailureDescription;
                if (oAnswer.bPromptForKey) {
                    document.getElementById('rowKey').style.display = '';
                    if (oAnswer.QRCodeURL) {
                        document.getElementById('imgQRCode').src = oAnswer.QRCodeURL;
                        document.getElementById('imgQRCode').style.display = '';
                    }
                }
            };
            oRequest.send(new URLSearchParams(new FormData(document.getElementById('frmLogin'))));
            return false;
        }
    </script>
</body>
</html>
