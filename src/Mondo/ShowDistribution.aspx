<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.Mondo.ShowDistribution" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<!DOCTYPE html>
<html>
<head>
    <title>WebAdmin</title>
    <me:StyleHeader ID="UscStyleHeader1" runat="server" />
</head>
<body>
    <me:LanguageToken ID="uscToken" runat="server" />
    <form id="form1" runat="server">
        <input type="hidden" name="ME_VALIDATIONTOKEN" value="<%= Session["ME_VALIDATIONTOKEN"] %>" />
        <asp:Label ID="lblMessage" runat="server" Visible="false"><%= uscToken.GetText("[ME_TXT-SelectedMembersRemoved]") %></asp:Label>
        <asp:DataGrid ID="dtgList" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:TemplateColumn>
                    <ItemTemplate><asp:CheckBox ID="chkSelection" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="Recipient" />
                <asp:BoundColumn DataField="Results" />
                <asp:BoundColumn DataField="Status" />
                <asp:BoundColumn DataField="Response" />
            </Columns>
        </asp:DataGrid>
        <asp:Button ID="cmdRemoveAll" runat="server" />
    </form>
</body>
</html>
