Imports System.Text.RegularExpressions

''' <summary>The service settings dialogs, the SMTP and POP access lists, the web server's site headers and the postoffice footers.</summary>
<Collection("Site")>
Public Class ServiceSettingsTests
    ''' <summary>
    ''' Shared fixture of the "Site" collection. Its data folder holds the XML tables that
    ''' SiteHeader reads.
    ''' </summary>
    Private ReadOnly oSite As SiteFixture

    Public Sub New(ByVal oSite As SiteFixture)
        Me.oSite = oSite
    End Sub

    Private Function SysadminClient() As SiteClient
        ' A fresh client logged in with Login()'s default account, which these tests treat as the
        ' sysadmin. The function's own name serves as its return variable.
        SysadminClient = oSite.NewClient()
        SysadminClient.Login()
    End Function

    ''' <summary>Runs a command with "name=value&amp;..." pairs.</summary>
    Private Shared Function Run(ByVal oClient As SiteClient, ByVal sCommand As String, ByVal sPairs As String) As String
        Return oClient.Command(sCommand, sPairs.Split("&"c, "="c).Where(Function(s) s <> "").ToArray)
    End Function

    ''' <summary>The JSON value (a quoted string or an array) of one control as FETCH-SETTINGS answers it.</summary>
    Private Shared Function Fetch(ByVal oClient As SiteClient, ByVal sControl As String) As String
        ' Only the one control is asked for, within the frmSettings target.
        Dim sJson As String = oClient.Command("FETCH-SETTINGS", "Controls", sControl, "Target", "frmSettings")
        Return Regex.Match(sJson, """" & sControl & """:(""[^""]*""|\[[^\]]*\])").Groups(1).Value
    End Function


    Private Shared Function ErrorDescription(ByVal sAnswer As String) As String
        ' Joins every ERROR_DESCRIPTION element under the root, so an answer without one gives "".
        Return String.Concat(XDocument.Parse(sAnswer).Root.Elements("ERROR_DESCRIPTION").Select(Function(o) o.Value))
    End Function

    Private Function ReadTable(ByVal sTable As String) As DataTable
        Dim oTable As New DataTable
        ' Reads the table straight from the data folder, so the result shows stored state and not
        ' what a command answered.
        oTable.ReadXml(Path.Combine(oSite.DataFolder, sTable & ".xml"))
        Return oTable
    End Function

    <Theory>
    <InlineData("IMAPServiceSettings", "imapIdleTimeout", "45")>
    <InlineData("IndexingServiceSettings", "indexAttachments", "1")>
    <InlineData("LDAPServiceSettings", "ldapSSLPort", "1636")>
    <InlineData("SMTPServiceSettings", "smtpBanner", "H mail")>
    <InlineData("StoreServiceSettings", "storeLogLevel", "Debug")>
    <InlineData("SyncServiceSettings", "syncHeartbeat", "600")>
    <InlineData("WebAdminServiceSettings", "webadminSessionTimeout", "35")>
    <InlineData("WebMailServiceSettings", "webmailDefaultSkin", "Blue")>
    Public Sub DialogLoadsAndSavesItsSettings(ByVal sPage As String, ByVal sControl As String, ByVal sValue As String)
        Dim oClient As SiteClient = SysadminClient()
        ' The dialog page must render the control with matching id and name.
        Assert.Contains("id=""" & sControl & """ name=""" & sControl & """", oClient.Get(sPage & ".aspx?ME_VALIDATIONTOKEN=" & oClient.Token))
        ' The control's name is posted as the form field, and "0" means the value was accepted.
        Assert.Equal("0", SiteClient.ReturnValue(oClient.Post(oClient.CommandUrl("SET-SETTINGS"), sControl, sValue)))
        ' Reading back through FETCH-SETTINGS shows the value was stored, not only acknowledged.
        Assert.Equal("""" & sValue & """", Fetch(oClient, sControl))
    End Sub

    <Theory>
    <InlineData("smtpPort", "0", "Control: smtpPort(port) - Not a port number (1-65535): 0")>
    <InlineData("indexEnabled", "yes", "Control: indexEnabled(bool) - Must be 0 or 1: yes")>
    <InlineData("storeLogLevel", "Loud", "Control: storeLogLevel(choice) - Must be one of None/Normal/Debug: Loud")>
    <InlineData("webmailSessionTimeout", "-5", "Control: webmailSessionTimeout(number) - Not a whole number: -5")>
    Public Sub RefusedValueFailsAndIsNotStored(ByVal sControl As String, ByVal sValue As String, ByVal sError As String)
        Dim oClient As SiteClient = SysadminClient()
        ' The value before the refused post, to show afterwards that nothing was written.
        Dim sBefore As String = Fetch(oClient, sControl)
        Dim sAnswer As String = oClient.Post(oClient.CommandUrl("SET-SETTINGS"), sControl, sValue)
        Assert.Equal("1", SiteClient.ReturnValue(sAnswer))
        ' Trimmed because the description may carry surrounding whitespace.
        Assert.Equal(sError, ErrorDescription(sAnswer).Trim)
        Assert.Equal(sBefore, Fetch(oClient, sControl))
    End Sub

    <Fact>
    Public Sub AdminWhoIsNotSysadminGetsNothing()
        ' ADMIN in CylaTia without the sysadmin role.
        oSite.AddLogin("CylaTia", "hadmin", "hpass", "ADMIN")
        Dim oAdmin As SiteClient = oSite.NewClient()
        oAdmin.Login("hadmin@CylaTia", "hpass")
        ' Both settings commands answer an empty body rather than an error document.
        Assert.Equal("", oAdmin.Command("FETCH-SETTINGS", "Controls", "ldapMaxResults"))
        Assert.Equal("", oAdmin.Post(oAdmin.CommandUrl("SET-SETTINGS"), "ldapMaxResults", "7"))
        ' The access-list commands answer with a "SYSADMIN Required" description instead.
        Assert.Equal("SYSADMIN Required", ErrorDescription(Run(oAdmin, "IPLIST-ADD", "Items=10.9.9.9&smtpRelayAccess=1")))
        ' The row is seeded straight into the table so that the refused remove has something it
        ' could have taken away.
        oSite.AddRows("AccessLists", {"List", "Item", "Permission"}, {"IPBLOCK", "10.9.9.8", "0"})
        Assert.Equal("1", SiteClient.ReturnValue(Run(oAdmin, "IPBLOCK-REMOVE", "Items=10.9.9.8")))
        Dim oClient As SiteClient = SysadminClient()
        Assert.Equal("""100""", Fetch(oClient, "ldapMaxResults"))
        Assert.DoesNotContain("10.9.9.9", Fetch(oClient, "smtpRelayAccessAddresses"))
        Assert.Contains("""10.9.9.8""", Fetch(oClient, "smtpIPBlockList"))
    End Sub

    <Theory>
    <InlineData("GREYLIST-ADD", "Items=10.8.0.1", "GREYLIST-REMOVE", "Items=10.8.0.1", "smtpGreylistExceptions", "10.8.0.1", "", "")>
    <InlineData("BLOCKEDADDRESS-ADD", "Items=spam@h.test,@h-spam.test", "BLOCKEDADDRESS-REMOVE", "Items=spam@h.test,@h-spam.test", "smtpBlockedAddresses", "@h-spam.test", "", "")>
    <InlineData("IPLIST-ADD", "Items=10.8.0.2&smtpRelayAccess=1", "IPLIST-REMOVE", "Items=10.8.0.2&smtpRelayAccess=0", "smtpRelayAccessAddresses", "10.8.0.2", "smtpRelayAccess", "1")>
    <InlineData("IPLIST-ADD", "Items=10.8.0.3,10.8.1.0/24&smtpIPAccess=0", "IPLIST-REMOVE", "smtpIPAccessAddresses=10.8.0.3,10.8.1.0/24&smtpIPAccess=1", "smtpIPAccessAddresses", "10.8.1.0/24", "smtpIPAccess", "0")>
    <InlineData("IPLIST-ADD", "Items=10.8.0.4&popIPAccess=0", "IPLIST-REMOVE", "popIPAccessAddresses=10.8.0.4&popIPAccess=1", "popIPAccessAddresses", "10.8.0.4", "popIPAccess", "0")>
    Public Sub AccessListChangesReadBack(ByVal sAdd As String, ByVal sAddPairs As String, ByVal sRemove As String, ByVal sRemovePairs As String, ByVal sList As String, ByVal sItem As String, ByVal sDefault As String, ByVal sDefaultValue As String)
        Dim oClient As SiteClient = SysadminClient()
        Assert.Equal("0", SiteClient.ReturnValue(Run(oClient, sAdd, sAddPairs)))
        Assert.Contains("""" & sItem & """", Fetch(oClient, sList))
        ' An empty sDefault means the list has no default-access control to check.
        If sDefault <> "" Then Assert.Equal("""" & sDefaultValue & """", Fetch(oClient, sDefault))
        Assert.Equal("0", SiteClient.ReturnValue(Run(oClient, sRemove, sRemovePairs)))
        Assert.DoesNotContain("""" & sItem & """", Fetch(oClient, sList))
        If sDefault <> "" Then Assert.NotEqual("""" & sDefaultValue & """", Fetch(oClient, sDefault))
    End Sub

    <Theory>
    <InlineData("IPLIST-ADD", "smtpRelayAccess=1", "0", "No IP Addresses were specified")>
    <InlineData("IPLIST-ADD", "Items=10.8.0.5&smtpRelayAccess=5", "1", "Unable to set the default access")>
    <InlineData("IPLIST-REMOVE", "smtpIPAccess=1", "0", "Param Error")>
    <InlineData("BLOCKEDADDRESS-ADD", "Items=not an address", "1", "Not a valid address to block: not an address")>
    Public Sub AccessListErrors(ByVal sCommand As String, ByVal sPairs As String, ByVal sResult As String, ByVal sError As String)
        Dim sAnswer As String = Run(SysadminClient(), sCommand, sPairs)
        Assert.Equal(sResult, SiteClient.ReturnValue(sAnswer))
        Assert.Equal(sError, ErrorDescription(sAnswer))
    End Sub

    <Fact>
    Public Sub IPBlockRemoveTakesAnAddressOffTheBlockList()
        ' A blocked address is seeded directly, because no add command for this list is used here.
        oSite.AddRows("AccessLists", {"List", "Item", "Permission"}, {"IPBLOCK", "10.8.0.6", "0"})
        Dim oClient As SiteClient = SysadminClient()
        Assert.Contains("""10.8.0.6""", Fetch(oClient, "smtpIPBlockList"))
        Assert.Equal("0", SiteClient.ReturnValue(Run(oClient, "IPBLOCK-REMOVE", "Items=10.8.0.6")))
        Assert.DoesNotContain("10.8.0.6", Fetch(oClient, "smtpIPBlockList"))
        ' Removing an address that is no longer listed answers "1".
        Assert.Equal("1", SiteClient.ReturnValue(Run(oClient, "IPBLOCK-REMOVE", "Items=10.8.0.6")))
    End Sub

    ''' <summary>The binding of sHost as "Application IPAddress Port", and its site's "Postoffice Skin Base Language".</summary>
    Private Function SiteHeader(Optional ByVal sHost As String = "h.example.test") As String
        ' Returns "" when no binding exists for the host, which is how deletion is checked.
        Dim oRow As DataRow = ReadTable("WebBindings").Select("HostName = '" & sHost & "'").FirstOrDefault
        If oRow Is Nothing Then Return ""
        ' Expects a WebSites row whose Header is ":host:" to exist whenever a binding does;
        ' indexing (0) throws otherwise.
        Dim oSiteRow As DataRow = ReadTable("WebSites").Select("Header = ':" & sHost & ":'")(0)
        ' Leaves out binding column 1 and the site's first column. For example, with an empty
        ' IPAddress this gives "WebAdmin  8181 / CylaTia Default / en"; the double space is the
        ' blank address.
        Return String.Join(" ", oRow.ItemArray.Where(Function(o, i) i <> 1)) & " / " & String.Join(" ", oSiteRow.ItemArray.Skip(1))
    End Function

    <Fact>
    Public Sub SiteHeadersAreAddedUpdatedAndDeleted()
        Dim oClient As SiteClient = SysadminClient()
        Dim sSite As String = "AppSite=WebAdmin&hostheaderHostName=h.example.test&hostheaderDefaultPostoffice=CylaTia&hostheaderSkin=Default&hostheaderBase=/&hostheaderLanguage=en"
        ' A port that is not a number is refused.
        Assert.Equal("1", SiteClient.ReturnValue(Run(oClient, "ADD-SITEHEADER", sSite & "&hostheaderPort=abc")))
        Assert.Equal("0", SiteClient.ReturnValue(Run(oClient, "ADD-SITEHEADER", sSite & "&hostheaderPort=8181&hostheaderIPAddress=300.1.2.3")))
        Assert.Equal("WebAdmin  8181 / CylaTia Default / en", SiteHeader())
        ' The key_ fields select the existing binding, which has no address yet. The plain fields
        ' give its new values, so the port, address, postoffice, skin, base and language all
        ' change together.
        Assert.Equal("0", SiteClient.ReturnValue(Run(oClient, "UPDATE-SITEHEADER", "AppSite=WebAdmin&key_hostheaderPort=8181&key_hostheaderHostName=h.example.test&hostheaderPort=8282&hostheaderIPAddress=10.8.0.7&hostheaderHostName=h.example.test&hostheaderDefaultPostoffice=HPost&hostheaderSkin=Blue&hostheaderBase=/h&hostheaderLanguage=de")))
        Assert.Equal("WebAdmin 10.8.0.7 8282 / HPost Blue /h de", SiteHeader())
        ' A new host name takes the site's settings with it.
        Assert.Equal("0", SiteClient.ReturnValue(Run(oClient, "UPDATE-SITEHEADER", "AppSite=WebAdmin&key_hostheaderPort=8282&key_hostheaderIPAddress=10.8.0.7&key_hostheaderHostName=h.example.test&hostheaderPort=8282&hostheaderIPAddress=10.8.0.7&hostheaderHostName=h2.example.test&hostheaderDefaultPostoffice=HPost&hostheaderSkin=Blue&hostheaderBase=/h&hostheaderLanguage=fr")))
        Assert.Equal("WebAdmin 10.8.0.7 8282 / HPost Blue /h fr", SiteHeader("h2.example.test"))
        ' A key that does not match the binding, here port 8181, is refused.
        Assert.Equal("1", SiteClient.ReturnValue(Run(oClient, "DELETE-SITEHEADER", "AppSite=WebAdmin&hostheaderPort=8181&hostheaderHostName=h2.example.test")))
        ' The full key, including the address, deletes the binding.
        Assert.Equal("0", SiteClient.ReturnValue(Run(oClient, "DELETE-SITEHEADER", "AppSite=WebAdmin&hostheaderPort=8282&hostheaderIPAddress=10.8.0.7&hostheaderHostName=h2.example.test")))
        Assert.Equal("", SiteHeader("h2.example.test"))
    End Sub

    ''' <summary>Posts the footer form back (with its view state) through btnUpdate.</summary>
    Private Function PostFooter(ByVal oClient As SiteClient, ByVal bWithToken As Boolean, ByVal bOn As Boolean, ByVal sHtml As String, ByVal sText As String) As String
        Dim sUrl As String = "Footer.aspx?ME_VALIDATIONTOKEN=" & oClient.Token
        Dim sPage As String = oClient.Get(sUrl)
        Dim oFields As New List(Of String)
        ' Hidden ASP.NET form fields are copied when present, so the page accepts the post as its
        ' own form.
        For Each sField As String In {"__VIEWSTATE", "__EVENTVALIDATION", "__VIEWSTATEGENERATOR"}
            Dim oMatch As Match = Regex.Match(sPage, "id=""" & sField & """ value=""([^""]*)""")
            If oMatch.Success Then oFields.AddRange({sField, oMatch.Groups(1).Value})
        Next
        ' Leaving the token out models a post from outside the page, which
        ' FooterUpdateSavesAndNeedsTheFormToken expects to be ignored.
        If bWithToken Then oFields.AddRange({"ME_VALIDATIONTOKEN", oClient.Token})
        ' Browsers send a checkbox only when it is ticked, so "off" is sent by leaving chkFooter
        ' out.
        If bOn Then oFields.AddRange({"chkFooter", "on"})
        oFields.AddRange({"txtFooterHTML", sHtml, "txtFooterText", sText, "btnUpdate", "Update"})
        oClient.Post(sUrl, oFields.ToArray)
        ' The page is fetched again so the caller sees the stored state rather than the post's
        ' answer.
        Return oClient.Get(sUrl)
    End Function

    <Fact>
    Public Sub FooterUpdateSavesAndNeedsTheFormToken()
        Dim oClient As SiteClient = SysadminClient()
        Dim sPage As String = PostFooter(oClient, True, True, "<b>H footer</b>", "H footer text")
        ' The HTML is shown HTML-encoded inside the textarea.
        Assert.Contains("&lt;b&gt;H footer&lt;/b&gt;</textarea>", sPage)
        Assert.Contains("H footer text</textarea>", sPage)
        Assert.Contains("checked=""checked""", sPage)

        ' Without the token, neither the text nor the switch-off takes effect: "forged" is absent
        ' and the box stays checked.
        sPage = PostFooter(oClient, False, False, "forged", "forged")
        Assert.DoesNotContain("forged", sPage)
        Assert.Contains("checked=""checked""", sPage)

        sPage = PostFooter(oClient, True, False, "H off", "H off text")
        Assert.Contains("H off text</textarea>", sPage)
        Assert.DoesNotContain("checked=""checked""", sPage)
        ' The footer is stored as _FOOTER.TXT in the postoffice's mail folder under the data
        ' folder.
        Assert.True(File.Exists(Path.Combine(oSite.DataFolder, "Mail", "CylaTia", "_FOOTER.TXT")))
    End Sub
End Class
