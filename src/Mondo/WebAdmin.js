// Page script of the WebAdmin views: dialogs, and the lists that uscMessageList places and
// uscSearch searches, filled from Request.aspx.
function ShowWindow(sUrl, sName, sFeatures) {
    var oWidth = /dialogWidth:(\d+)/.exec(sFeatures || ''), oHeight = /dialogHeight:(\d+)/.exec(sFeatures || '');
    return window.open(sUrl, sName, 'resizable=yes,scrollbars=yes,width=' + (oWidth ? oWidth[1] : 500) + ',height=' + (oHeight ? oHeight[1] : 500));
}

var MessageLists = {};

// sCmd is the Request.aspx list command; a page may set MessageLists[sId].extra ("&Name=value").
function MessageList_Load(sId, sCmd, sToken) {
    MessageLists[sId] = { cmd: sCmd, token: sToken, filter: '', page: 1, extra: '' };
    MessageList_Refresh(sId);
}

function MessageList_Refresh(sId) {
    var oList = MessageLists[sId];
    var oRequest = new XMLHttpRequest();
    oRequest.open('GET', 'Request.aspx?Cmd=' + encodeURIComponent(oList.cmd) + '&ME_VALIDATIONTOKEN=' + encodeURIComponent(oList.token) +
        '&Filter=' + encodeURIComponent(oList.filter) + '&Page=' + oList.page + oList.extra + '&ts=' + new Date().getTime());
    oRequest.onload = function () { MessageList_Render(sId, oRequest.responseXML); };
    oRequest.send();
}

function MessageList_Render(sId, oXml) {
    var oTable = document.getElementById(sId);
    var oHead = oTable.tHead, oBody = oTable.tBodies[0], oFoot = oTable.tFoot;
    oHead.innerHTML = ''; oBody.innerHTML = ''; oFoot.innerHTML = '';
    if (!oXml || !oXml.documentElement) return;
    var oBase = oXml.documentElement, aElements = oXml.getElementsByTagName('ELEMENT'), iPage = parseInt(oBase.getAttribute('PAGE')) || 1;
    // Request writes the pages around the asked one too (from TOP_INDEX): show the asked page's items only.
    var iFirst = 0, iEnd = aElements.length;
    if (oBase.hasAttribute('ITEMS_CURRENT_PAGE')) {
        iFirst = Math.max(0, (iPage - 1) * (parseInt(oBase.getAttribute('IPP')) || 10) - (parseInt(oBase.getAttribute('TOP_INDEX')) || 0));
        iEnd = Math.min(iEnd, iFirst + (parseInt(oBase.getAttribute('ITEMS_CURRENT_PAGE')) || 0));
    }
    for (var i = iFirst; i < iEnd; i++) {
        var oElement = aElements[i], oRow = oBody.insertRow(-1), oActions = null;
        oRow.setAttribute('data-id', oElement.getAttribute('ID'));
        if (i == iFirst) { var oIdHeading = document.createElement('th'); oIdHeading.textContent = 'ID'; oHead.appendChild(oIdHeading); }
        oRow.insertCell(-1).textContent = oElement.getAttribute('ID');
        for (var oChild = oElement.firstElementChild; oChild; oChild = oChild.nextElementSibling) {
            if (oChild.tagName == 'ACTION') {
                if (!oActions) oActions = oRow.insertCell(-1);
                var oLink = document.createElement('a'), sAlert = oChild.getElementsByTagName('ALERT')[0];
                oLink.href = '#';
                oLink.className = 'Action Action_' + oChild.getAttribute('TYPE');
                oLink.textContent = oChild.getElementsByTagName('LABEL')[0].textContent;
                oLink.onclick = MessageList_ActionHandler(oChild.getAttribute('TYPE'), oChild.getElementsByTagName('ID')[0].textContent, sAlert ? sAlert.textContent : '');
                oActions.appendChild(oLink);
                oActions.appendChild(document.createTextNode(' '));
            } else {
                if (i == iFirst) { var oHeading = document.createElement('th'); oHeading.textContent = oChild.tagName; oHead.appendChild(oHeading); }
                oRow.insertCell(-1).textContent = oChild.textContent;
            }
        }
    }
    var iPages = Math.ceil((parseInt(oBase.getAttribute('TOTAL_ITEMS')) || 0) / (parseInt(oBase.getAttribute('IPP')) || 10));
    var oCell = oFoot.insertRow(-1).insertCell(-1);
    oCell.textContent = (parseInt(oBase.getAttribute('TOTAL_ITEMS')) || 0) + ' ';
    if (iPage > 1) MessageList_PageLink(oCell, sId, iPage - 1, '<');
    if (iPage < iPages) MessageList_PageLink(oCell, sId, iPage + 1, '>');
}

function MessageList_PageLink(oCell, sId, iPage, sText) {
    var oLink = document.createElement('a');
    oLink.href = '#';
    oLink.textContent = sText;
    oLink.onclick = function () { MessageLists[sId].page = iPage; MessageList_Refresh(sId); return false; };
    oCell.appendChild(oLink);
}

// ALERT actions show their text; the others go to the page's onListAction(type, id), if any.
function MessageList_ActionHandler(sType, sItemId, sAlert) {
    return function () {
        if (sType == 'ALERT') alert(sAlert);
        else if (window.onListAction) window.onListAction(sType, sItemId);
        return false;
    };
}

function MessageList_Search(sFilter) {
    for (var sId in MessageLists) {
        MessageLists[sId].filter = sFilter;
        MessageLists[sId].page = 1;
        MessageList_Refresh(sId);
    }
}
