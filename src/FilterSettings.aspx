<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.FilterSettings" %>
<!DOCTYPE html>
<html>
<head>
    <title>Filters</title>
    <link rel="stylesheet" type="text/css" href="<%= Session["skin"] %>me.css" />
</head>
<body class="ListView">
    <h1>Filters</h1>
    <table class="sysListTable" id="<%= GetListId() %>"><thead></thead><tbody></tbody></table>
    <p><input type="text" id="FilterName" /> <input type="button" value="Add" onclick="FilterCommand('ADD-FILTER', {FilterName: document.getElementById('FilterName').value, FilterStatus: 'on'})" /></p>
    <script type="text/javascript">
        // The list (headings, actions, options, rows) that GetList gives; LIST-FILTERS answers its rows again after each change.
        var oFilterList = <%= GetList() %>;
        var sRequestUrl = '<%= ResolveUrl("~/Mondo/Request.aspx") %>';
        var sToken = '<%= Session["ME_VALIDATIONTOKEN"] %>';
        var sPostoffice = new URLSearchParams(location.search).get('PostOffice') || '';

        function onStatusRender(sValue) { return sValue == '1' ? 'Enabled' : 'Disabled'; }

        // The filter editor is not part of this site, so Edit is not offered.
        function GetAvailableActions(oRow, sAction, iIndex, iCount) {
            return !((sAction == 'Edit') || (sAction == 'Enable' && oRow.Status == '1') || (sAction == 'Disable' && oRow.Status != '1') ||
                (sAction == 'MoveUp' && iIndex == 0) || (sAction == 'MoveDown' && iIndex == iCount - 1));
        }

        function FilterList_Render(aRows) {
            var oTable = document.getElementById(oFilterList.id), oHead = oTable.tHead, oBody = oTable.tBodies[0];
            var fValidate = window[oFilterList.options.StateValidation];
            oHead.innerHTML = ''; oBody.innerHTML = '';
            var oHeadRow = oHead.insertRow(-1);
            oFilterList.headings.forEach(function (oHeading) { oHeadRow.appendChild(document.createElement('th')).textContent = oHeading.title; });
            aRows.forEach(function (oRow, iIndex) {
                var oTr = oBody.insertRow(-1);
                oFilterList.headings.forEach(function (oHeading) {
                    var fRender = window[oHeading.renderer];
                    oTr.insertCell(-1).textContent = fRender ? fRender(oRow[oHeading.field], oRow) : oRow[oHeading.field];
                });
                var oActions = oTr.insertCell(-1);
                oFilterList.actions.forEach(function (oAction) {
                    if (fValidate && !fValidate(oRow, oAction.id, iIndex, aRows.length)) return;
                    var oLink = oActions.appendChild(document.createElement('a'));
                    oLink.href = '#'; oLink.textContent = oAction.label;
                    oLink.onclick = function () { window[oAction.handler](oRow, iIndex); return false; };
                    oActions.appendChild(document.createTextNode(' '));
                });
            });
        }

        function FilterList_Refresh() {
            var oRequest = new XMLHttpRequest();
            oRequest.open('GET', sRequestUrl + '?Cmd=LIST-FILTERS&ME_VALIDATIONTOKEN=' + encodeURIComponent(sToken) + '&Postoffice=' + encodeURIComponent(sPostoffice) + '&ts=' + new Date().getTime());
            oRequest.onload = function () { FilterList_Render(JSON.parse(oRequest.responseText).rows); };
            oRequest.send();
        }

        // Runs a filter command for the page's postoffice, shows its error, if any, and lists the filters again.
        function FilterCommand(sCmd, oFields) {
            var sUrl = sRequestUrl + '?Cmd=' + sCmd + '&ME_VALIDATIONTOKEN=' + encodeURIComponent(sToken) + '&Postoffice=' + encodeURIComponent(sPostoffice);
            for (var sName in oFields) sUrl += '&' + sName + '=' + encodeURIComponent(oFields[sName]);
            var oRequest = new XMLHttpRequest();
            oRequest.open('GET', sUrl);
            oRequest.onload = function () {
                var oXml = oRequest.responseXML, oError = oXml && oXml.getElementsByTagName('ERROR_DESCRIPTION')[0], oValue = oXml && oXml.getElementsByTagName('RETURN_VALUE')[0];
                if (oError) alert(oError.textContent);
                else if (!oValue || oValue.textContent != '0') alert(sCmd + ' failed');
                FilterList_Refresh();
            };
            oRequest.send();
        }

        function doAction_EnableFilter(oRow) { FilterCommand('SET-STATE', {Target: 'filter', State: 1, FilterEntryId: oRow.FilterEntryID}); }
        function doAction_DisableFilter(oRow) { FilterCommand('SET-STATE', {Target: 'filter', State: 0, FilterEntryId: oRow.FilterEntryID}); }
        function doAction_MoveFilterUp(oRow, iIndex) { FilterCommand('SET-FILTER-POS', {FilterEntryID: oRow.FilterEntryID, Pos: iIndex - 1}); }
        function doAction_MoveFilterDown(oRow, iIndex) { FilterCommand('SET-FILTER-POS', {FilterEntryID: oRow.FilterEntryID, Pos: iIndex + 1}); }
        function doAction_RenameFilter(oRow) {
            var sName = prompt('Filter name', oRow.Description);
            if (sName) FilterCommand('RENAME-FILTER', {FilterEntryID: oRow.FilterEntryID, FilterName: sName});
        }
        function doAction_DeleteFilter(oRow) {
            if (confirm('Delete the filter ' + oRow.Description + '?')) FilterCommand('DELETE-FILTER', {FilterEntryID: oRow.FilterEntryID});
        }

        FilterList_Render(oFilterList.rows);
    </script>
</body>
</html>
