<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.Mondo.SMSDetails" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="ScriptsInclude" Src="~/_ScriptsInclude.ascx" %>
<!DOCTYPE html>
<html>
<head>
    <title>SMS</title>
    <me:StyleHeader ID="UscStyleHeader1" runat="server" />
    <me:ScriptsInclude ID="ScriptsInclude1" runat="server" />
</head>
<body class="Dialog">
    <me:LanguageToken ID="uscToken" runat="server" />
    <form id="frmUserDetails" runat="server">
        <input type="hidden" name="ME_VALIDATIONTOKEN" value="<%= Session["ME_VALIDATIONTOKEN"] %>" />
        <input type="hidden" id="ME_SourceAddr" runat="server" />
        <input type="hidden" id="ME_DestAddr" runat="server" />
        <asp:Literal ID="litMessage" runat="server" />
        <table>
            <tr><td>Address</td><td><asp:TextBox ID="txtAddress" runat="server" /> @ <asp:DropDownList ID="ddlDomains" runat="server" /> <asp:Label ID="lblPostoffice" runat="server" /></td></tr>
            <tr><td>Number</td><td><asp:TextBox ID="txtNumber" runat="server" /></td></tr>
        </table>
        <asp:Button ID="btnUpdate" runat="server" />
        <asp:Button ID="btnCancel" runat="server" />
    </form>
</body>
</html>
