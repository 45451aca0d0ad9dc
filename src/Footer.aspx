<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.Footer" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="me" TagName="PageBorderEnd" Src="~/Mondo/uscPageBorder_End.ascx" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Footer</title>
    <me:StyleHeader ID="UscStyleHeader1" runat="server" />
</head>
<body class="Dialog">
    <me:LanguageToken ID="uscToken" runat="server" />
    <form id="frmFooters" runat="server">
        <input type="hidden" name="ME_VALIDATIONTOKEN" value="<%= Session["ME_VALIDATIONTOKEN"] %>" />
        <asp:Literal ID="litInstructions" runat="server" />
        <me:PageBorderEnd ID="ListTrackingFrameFooter" runat="server" />
        <p><asp:CheckBox ID="chkFooter" runat="server" Text="Footers on" /></p>
        <p>HTML<br /><asp:TextBox ID="txtFooterHTML" runat="server" TextMode="MultiLine" Rows="6" Columns="60" /></p>
        <p>Text<br /><asp:TextBox ID="txtFooterText" runat="server" TextMode="MultiLine" Rows="6" Columns="60" /></p>
        <asp:Button ID="btnUpdate" runat="server" />
    </form>
</body>
</html>
