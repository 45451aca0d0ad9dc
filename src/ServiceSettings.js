// Page script of the service settings dialogs: fills the form's controls (by id) from Request FETCH-SETTINGS
// and posts its named fields with SET-SETTINGS (a checkbox as 1 or 0). A list control shows its entries.
function ServiceSettings_Url(sCmd) {
    var oToken = /[?&]ME_VALIDATIONTOKEN=([^&]*)/.exec(location.search);
    return 'Mondo/Request.aspx?Cmd=' + sCmd + '&ME_VALIDATIONTOKEN=' + (oToken ? oToken[1] : '');
}

function ServiceSettings_Load(sForm) {
    var oForm = document.getElementById(sForm), aIds = [];
    for (var i = 0; i < oForm.elements.length; i++) if (oForm.elements[i].id) aIds.push(oForm.elements[i].id);
    var oRequest = new XMLHttpRequest();
    oRequest.open('GET', ServiceSettings_Url('FETCH-SETTINGS') + '&Controls=' + encodeURIComponent(aIds.join(',')) + '&Target=' + sForm + '&ts=' + new Date().getTime());
    oRequest.onload = function () {
        var oSettings = JSON.parse(oRequest.responseText).Settings;
        for (var sId in oSettings) {
            var oControl = document.getElementById(sId), oValue = oSettings[sId];
            if (oValue instanceof Array) {
                oControl.innerHTML = '';
                for (var j = 0; j < oValue.length; j++) oControl.add(new Option(oValue[j]));
            } else if (oControl.type == 'checkbox') oControl.checked = oValue == '1';
            else oControl.value = oValue;
        }
    };
    oRequest.send();
}

function ServiceSettings_Save(oForm) {
    var aFields = [];
    for (var i = 0; i < oForm.elements.length; i++) {
        var oControl = oForm.elements[i];
        if (!oControl.name) continue;
        var sValue = oControl.type == 'checkbox' ? (oControl.checked ? '1' : '0') : oControl.value;
        aFields.push(encodeURIComponent(oControl.name) + '=' + encodeURIComponent(sValue));
    }
    var oRequest = new XMLHttpRequest();
    oRequest.open('POST', ServiceSettings_Url('SET-SETTINGS'));
    oRequest.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    oRequest.onload = function () {
        var oXml = oRequest.responseXML, oError = oXml && oXml.getElementsByTagName('ERROR_DESCRIPTION')[0];
        if (oXml && oXml.getElementsByTagName('RETURN_VALUE')[0].textContent == '0') window.close();
        else alert(oError ? oError.textContent : oRequest.responseText);
    };
    oRequest.send(aFields.join('&'));
    return false;
}
