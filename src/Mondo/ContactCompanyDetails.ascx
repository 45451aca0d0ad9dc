<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.Mondo.ContactCompanyDetails" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<me:LanguageToken ID="uscToken" runat="server" />
<table class="ContactDetails">
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-Company]") %></td><td><asp:TextBox ID="txtBusiness" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-JobTitle]") %></td><td><asp:TextBox ID="txtJobTitle" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-Department]") %></td><td><asp:TextBox ID="txtDepartment" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-Assistant]") %></td><td><asp:TextBox ID="txtAssistant" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-Fax]") %></td><td><asp:TextBox ID="txtPhoneF" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-HomePage]") %></td><td><asp:TextBox ID="txtHomePage" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-Street]") %></td><td><asp:TextBox ID="txtWorkStreetAddress" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-City]") %></td><td><asp:TextBox ID="txtWorkLocality" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-State]") %></td><td><asp:TextBox ID="txtWorkState" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-PostalCode]") %></td><td><asp:TextBox ID="txtWorkPostalCode" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-Country]") %></td><td><asp:TextBox ID="txtWorkCountry" runat="server" /></td></tr>
</table>
