<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.Mondo.ContactPersonalDetails" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<me:LanguageToken ID="uscToken" runat="server" />
<asp:Table ID="tblPersonal" runat="server" CssClass="ContactDetails">
    <asp:TableRow><asp:TableCell CssClass="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-HomePhone]") %></asp:TableCell><asp:TableCell><asp:TextBox ID="txtPhoneH" runat="server" /></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell CssClass="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-MobilePhone]") %></asp:TableCell><asp:TableCell><asp:TextBox ID="txtPhoneM" runat="server" /></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell CssClass="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-WorkPhone]") %></asp:TableCell><asp:TableCell><asp:TextBox ID="txtPhoneW" runat="server" /></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell CssClass="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-Pager]") %></asp:TableCell><asp:TableCell><asp:TextBox ID="txtPhoneP" runat="server" /></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell CssClass="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-Street]") %></asp:TableCell><asp:TableCell><asp:TextBox ID="txtHomeStreetAddress" runat="server" /></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell CssClass="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-City]") %></asp:TableCell><asp:TableCell><asp:TextBox ID="txtHomeLocality" runat="server" /></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell CssClass="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-State]") %></asp:TableCell><asp:TableCell><asp:TextBox ID="txtHomeState" runat="server" /></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell CssClass="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-PostalCode]") %></asp:TableCell><asp:TableCell><asp:TextBox ID="txtHomePostalCode" runat="server" /></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell CssClass="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-Country]") %></asp:TableCell><asp:TableCell><asp:TextBox ID="txtHomeCountry" runat="server" /></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell CssClass="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-Birthday]") %></asp:TableCell><asp:TableCell ID="birthdayPickerLocation"><asp:TextBox ID="txtTempBirthday" runat="server" /></asp:TableCell></asp:TableRow>
</asp:Table>
