<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.ScriptsInclude" %>
<asp:Literal ID="ltHeader" runat="server" />
