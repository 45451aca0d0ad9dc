<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.Mondo.ContactOtherDetails" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<me:LanguageToken ID="uscToken" runat="server" />
<table class="ContactDetails">
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-Street]") %></td><td><asp:TextBox ID="txtOtherStreetAddress" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-City]") %></td><td><asp:TextBox ID="txtOtherLocality" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-State]") %></td><td><asp:TextBox ID="txtOtherState" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-PostalCode]") %></td><td><asp:TextBox ID="txtOtherPostalCode" runat="server" /></td></tr>
    <tr><td class="ME_FieldLabel"><%= uscToken.GetText("[ME_TXT-Country]") %></td><td><asp:TextBox ID="txtOtherCountry" runat="server" /></td></tr>
</table>
