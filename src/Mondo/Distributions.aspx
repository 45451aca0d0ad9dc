<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.Mondo.Distributions" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="ScriptsInclude" Src="~/_ScriptsInclude.ascx" %>
<!DOCTYPE html>
<html>
<head>
    <title>WebAdmin</title>
    <me:StyleHeader ID="UscStyleHeader1" runat="server" />
    <me:ScriptsInclude ID="ScriptsInclude1" runat="server" />
</head>
<body>
    <me:LanguageToken ID="uscToken" runat="server" />
    <form id="form1" runat="server">
        <input type="hidden" name="ME_VALIDATIONTOKEN" value="<%= Session["ME_VALIDATIONTOKEN"] %>" />
        <p><asp:Literal ID="litInstructions" runat="server" /></p>
        <p>
            <asp:DropDownList ID="ddlCampaigns" runat="server" onchange="ShowResults()" />
            <asp:Button ID="cmdClearCampaign" runat="server" />
            <asp:Button ID="cmdDownloadCampaign" runat="server" />
        </p>
        <asp:Panel ID="pnlResultsPanel" runat="server">
            <asp:ListBox ID="lstDataSelection" runat="server" Rows="6" onchange="ShowResults()" />
            <iframe id="ifrResults" width="600" height="400" frameborder="0"></iframe>
            <asp:DataGrid ID="dgRecipients" runat="server" />
        </asp:Panel>
    </form>
    <script type="text/javascript">
        function ShowResults() {
            var oCampaigns = document.getElementById("<%= ddlCampaigns.ClientID %>");
            var oSelection = document.getElementById("<%= lstDataSelection.ClientID %>");
            if (!oSelection || oCampaigns.selectedIndex < 0) return;
            if (oSelection.selectedIndex < 0) oSelection.selectedIndex = 0;
            var sQuery = "?Campaign=" + encodeURIComponent(oCampaigns.value);
            if (oSelection.selectedIndex > 0) sQuery += "&Table=" + (oSelection.selectedIndex - 1);
            sQuery += "&ME_VALIDATIONTOKEN=" + encodeURIComponent("<%= Session["ME_VALIDATIONTOKEN"] %>");
            document.getElementById("ifrResults").src = (oSelection.selectedIndex > 0 ? "ShowDistribution.aspx" : "ShowChart.aspx") + sQuery;
        }
        ShowResults();
    </script>
</body>
</html>
