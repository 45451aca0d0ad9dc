<%@ Application Language="C#" Inherits="CylaTia.Clients.WebAdmin.Global_asax" %>
