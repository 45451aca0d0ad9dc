<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.Mondo.ContactGeneralDetails" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<me:LanguageToken ID="uscToken" runat="server" />
<table class="ContactDetails">
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-Title]") %></td><td><asp:TextBox ID="txtTitle" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-FirstName]") %></td><td><asp:TextBox ID="txtFirstName" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-MiddleName]") %></td><td><asp:TextBox ID="txtMiddleName" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-LastName]") %></td><td><asp:TextBox ID="txtLastName" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-FullName]") %></td><td><asp:TextBox ID="txtFullName" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-Nickname]") %></td><td><asp:TextBox ID="txtNickname" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-Email]") %></td><td><asp:TextBox ID="txtEmail" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-MSMessenger]") %></td><td><asp:TextBox ID="txtMSMessenger" runat="server" /></td></tr>
<% if (AllowPhoto()) { %>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-Photo]") %></td><td><img class="ContactPhoto" src="<%= ImageURL %>" alt="" /><% if (bAllowPictureEdit) { %> <input type="file" class="ContactPhoto" name="ContactPhoto" accept="image/*" /><% } %></td></tr>
<% } %>
</table>
