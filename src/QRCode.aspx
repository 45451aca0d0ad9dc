<%@ Page Language="C#" AutoEventWireup="false" ContentType="image/jpeg" Inherits="CylaTia.Clients.WebAdmin.QRCode" %>
