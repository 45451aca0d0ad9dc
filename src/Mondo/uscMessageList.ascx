<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.Mondo.uscMessageList" %>
<table class="MessageList" id="<%= ClientID %>"><thead></thead><tbody></tbody><tfoot></tfoot></table>
<script type="text/javascript">MessageList_Load('<%= ClientID %>', '<%= Attributes["Cmd"] %>', '<%= Session["ME_VALIDATIONTOKEN"] %>');</script>
