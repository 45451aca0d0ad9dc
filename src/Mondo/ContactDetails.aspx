<%@ Page Language="C#" AutoEventWireup="false" Inherits="System.Web.UI.Page" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="ContactGeneralDetails" Src="~/Mondo/ContactGeneralDetails.ascx" %>
<%@ Register TagPrefix="me" TagName="ContactPersonalDetails" Src="~/Mondo/ContactPersonalDetails.ascx" %>
<%@ Register TagPrefix="me" TagName="ContactCompanyDetails" Src="~/Mondo/ContactCompanyDetails.ascx" %>
<%@ Register TagPrefix="me" TagName="ContactOtherDetails" Src="~/Mondo/ContactOtherDetails.ascx" %>
<!DOCTYPE html>
<%-- Example page of the contact controls: ContactDetails.aspx?ID=<directory entry>; sends a chosen photo to Request SET-CONTACT. --%>
<html>
<head>
    <title>WebAdmin</title>
    <me:StyleHeader ID="StyleHeader" runat="server" />
</head>
<body class="Dialog">
    <me:LanguageToken ID="uscToken" runat="server" />
    <form id="frmContact" runat="server">
        <h2><%= uscToken.GetText("[ME_TXT-General]") %></h2>
        <me:ContactGeneralDetails ID="ctlGeneral" runat="server" />
        <h2><%= uscToken.GetText("[ME_TXT-Personal]") %></h2>
        <me:ContactPersonalDetails ID="ctlPersonal" runat="server" />
        <h2><%= uscToken.GetText("[ME_TXT-Company]") %></h2>
        <me:ContactCompanyDetails ID="ctlCompany" runat="server" />
        <h2><%= uscToken.GetText("[ME_TXT-Other]") %></h2>
        <me:ContactOtherDetails ID="ctlOther" runat="server" />
    </form>
    <script type="text/javascript">
        // The photo comes from Request GET-CONTACT; a chosen file goes at once to Request SET-CONTACT.
        var sContact = 'Request.aspx?ME_VALIDATIONTOKEN=<%: Session["ME_VALIDATIONTOKEN"] %>&ID=<%: Request.QueryString["ID"] %>&Options=PHOTO&Cmd=';
        var oPhoto = document.querySelector('img.ContactPhoto'), oFile = document.querySelector('input.ContactPhoto');
        if (oPhoto) oPhoto.src = sContact + 'GET-CONTACT';
        if (oFile) oFile.onchange = function () {
            var oData = new FormData(), oRequest = new XMLHttpRequest();
            oData.append('ContactPhoto', oFile.files[0]);
            oRequest.open('POST', sContact + 'SET-CONTACT');
            oRequest.onload = function () { oPhoto.src = sContact + 'GET-CONTACT&ts=' + new Date().getTime(); };
            oRequest.send(oData);
        };
    </script>
</body>
</html>
