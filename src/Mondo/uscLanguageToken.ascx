<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.Mondo.uscLanguageToken" %>
