<%@ Control Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebAdmin.Mondo.uscSearch" %>
<span class="Search">
    <input type="text" id="<%= ClientID %>_Filter" onkeydown="if (event.keyCode == 13) { MessageList_Search(this.value); return false; }" />
    <input type="button" id="<%= ClientID %>_Go" value="Search" onclick="MessageList_Search(document.getElementById('<%= ClientID %>_Filter').value);" />
</span>
