Imports System.Text.RegularExpressions

''' <summary>Domains, DKIM, the directory and contact photos, groups and mailing lists.</summary>
<Collection("Site")>
Public Class DomainsAndDirectoryTests
    ''' <summary>
    ''' The collection fixture that xUnit shares across the "Site" collection.
    ''' </summary>
    Private ReadOnly oSite As SiteFixture
    ''' <summary>
    ''' Records the data folders already seeded, shared by all instances. Because xUnit builds an
    ''' instance per test, the seeding below would otherwise repeat.
    ''' </summary>
    Private Shared ReadOnly oSeeded As New HashSet(Of String)
    Private Const PNG As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAIAAACQd1PeAAAADElEQVR4nGP4z8AAAAMBAQDJ/pLvAAAAAElFTkSuQmCC"

    ''' <summary>Postoffice Dom (admin boss, no edit rights) and DomX (admin boss, groups and lists not shown), with their data.</summary>
    Public Sub New(ByVal oSite As SiteFixture)
        Me.oSite = oSite
        ' Other constructors wait at the lock until seeding has finished, so none of them returns
        ' while the rows are half written.
        SyncLock oSeeded
            ' Add returns False for a folder already in the set, which skips the seeding.
            If Not oSeeded.Add(oSite.DataFolder) Then Return
            Dim asGroup() As String = {"AccountName", "GroupName", "GroupStatus", "RecipientAddress"}
            Dim asList() As String = {"AccountName", "ListName", "Description", "ListStatus", "ListType", "Password", "SubScriptionMode"}
            oSite.AddLogin("Dom", "boss", "pw", "ADMIN")
            oSite.AddLogin("DomX", "boss", "pw", "ADMIN")
            ' Scope 1 with Query set to a postoffice turns an option off for that postoffice. Dom
            ' loses the edit rights for domains, directory entries and lists, and DomX loses the
            ' groups and lists features.
            oSite.AddRows("Options", {"Scope", "Query", "ValueName", "Value"}, {"1", "Dom", "WebAdmin-CanEditDomains", "0"}, {"1", "Dom", "WebAdmin-CanEditDirectoryEntries", "0"},
                          {"1", "Dom", "WebAdmin-CanEditLists", "0"}, {"1", "DomX", "WebAdmin-Feature-groups", "0"}, {"1", "DomX", "WebAdmin-Feature-lists", "0"})
            ' dom1 is dom-b and dom2 is dom-a. The list tests expect dom-a first, so the list is
            ' ordered by name, not by ID. Only dom-a has redirection, to relay.example.
            oSite.AddRows("Domains", {"DomainID", "AccountName", "DomainName", "Status", "RedirectionStatus", "RedirectionHosts"}, {"dom1", "Dom", "dom-b.example", "1", "0", ""}, {"dom2", "Dom", "dom-a.example", "0", "1", "relay.example"})
            ' dom-e1's display name is stored as an RFC 2047 encoded word. The directory list test
            ' expects it back decoded.
            oSite.AddRows("Directory", {"DirectoryEntryID", "Postoffice", "DisplayName", "ResolveAddress", "Photo"}, {"dom-e1", "Dom", "=?UTF-8?B?SsO2cmc=?=", "jorg@dom-a.example", ""}, {"dom-e2", "Dom", "Boss", "boss@dom-a.example", ""})
            ' "other" does not contain "grp", so the filter test leaves it out of both groups and
            ' lists.
            oSite.AddRows("Groups", asGroup, {"Dom", "other", "1", ""})
            oSite.AddRows("Lists", asList, {"Dom", "other", "", "1", "0", "", "0"})
            ' Adds grp1 to grp5 to both tables. ListType alternates with i Mod 2: 1, 0, 1, 0, 1.
            For i As Integer = 1 To 5
                oSite.AddRows("Groups", asGroup, {"Dom", "grp" & i, "1", ""})
                oSite.AddRows("Lists", asList, {"Dom", "grp" & i, "", "1", CStr(i Mod 2), "", "0"})
            Next
            ' Only dom-a gets a DKIM file: an Options block with SIGN=1 and active selector
            ' "mail", then a selector named "taken". The "already exists" case depends on "taken".
            File.WriteAllText(Path.Combine(oSite.DataFolder, "Config", "DKIM-dom-a.example.SYS"), "TYPE=Options" & vbLf & "SIGN=1" & vbLf & "ACTIVESELECTOR=mail" & vbLf & vbLf & "TYPE=Selector" & vbLf & "SELECTORNAME=taken" & vbLf)
        End SyncLock
    End Sub

    Private Function Client(ByVal sUser As String) As SiteClient
        Dim oClient As SiteClient = oSite.NewClient()
        ' SYSADMIN logs in with Login's own defaults. Any other name is a mailbox@postoffice that
        ' AddLogin created with password "pw".
        If sUser = "SYSADMIN" Then oClient.Login() Else oClient.Login(sUser, "pw")
        Return oClient
    End Function

    ''' <summary>
    ''' Loads Registry.xml into a table, sets Value on each row whose Name matches, and writes it
    ''' back with its schema so the next read finds the same columns. A name with no row changes
    ''' nothing.
    ''' </summary>
    Private Sub SetRegistry(ByVal sName As String, ByVal sValue As String)
        Dim oTable As New DataTable("Registry")
        oTable.ReadXml(Path.Combine(oSite.DataFolder, "Registry.xml"))
        For Each oRow As DataRow In oTable.Rows
            If oRow("Name") = sName Then oRow("Value") = sValue
        Next
        oTable.WriteXml(Path.Combine(oSite.DataFolder, "Registry.xml"), XmlWriteMode.WriteSchema)
    End Sub


    ''' <summary>The page's Add button and its list's actions follow the right to edit (SYSADMIN always has it, boss@Dom not).</summary>
    <Theory>
    <InlineData("DomainList", "LIST-DOMAINS", "SYSADMIN", "dom-a.example,dom-b.example")>
    <InlineData("DomainList", "LIST-DOMAINS", "boss@Dom", "dom-a.example,dom-b.example")>
    <InlineData("DirectoryList", "LIST-DIRECTORIES", "SYSADMIN", "dom-e1,dom-e2")>
    <InlineData("DirectoryList", "LIST-DIRECTORIES", "boss@Dom", "dom-e1,dom-e2")>
    Public Sub ListPagesFollowTheEditRight(ByVal sPage As String, ByVal sCmd As String, ByVal sUser As String, ByVal sIds As String)
        ' Only SYSADMIN may edit, because Dom's options take the edit rights away from boss@Dom.
        Dim oClient As SiteClient = Client(sUser), bEdit As Boolean = sUser = "SYSADMIN"
        ' Finds the Add button by an id ending in btnAdd. With the right it opens a window through
        ' ShowWindow; without it the button is disabled.
        Dim sButton As String = Regex.Match(oClient.Get("Mondo/" & sPage & ".aspx?ME_VALIDATIONTOKEN=" & oClient.Token), "<input type=""button"" id=""[^""]*btnAdd""[^>]*>").Value
        Assert.Equal(bEdit, sButton.Contains("ShowWindow("))
        Assert.Equal(Not bEdit, sButton.Contains("disabled"))
        Dim sXml As String = oClient.Command(sCmd, "Postoffice", "Dom")
        Assert.Equal(sIds, SiteClient.Ids(sXml))
        ' The right also sets each item's action in the XML: EDIT for SYSADMIN, VIEW for boss@Dom.
        Assert.Contains("<ACTION TYPE=""" & If(bEdit, "EDIT", "VIEW") & """>", sXml)
        ' The domain case checks dom-a's redirection fields; the directory case checks the decoded
        ' display name.
        Assert.Contains(If(sCmd = "LIST-DOMAINS", "<REDIRECTION_STATUS>1</REDIRECTION_STATUS>" & vbNewLine & "<REDIRECTION_HOSTS><![CDATA[relay.example]]>", "<DISPLAY_NAME><![CDATA[Jörg]]>"), sXml)
    End Sub

    <Fact>
    Public Sub ContactPhotoIsUploadedAndAnswered()
        Dim oClient As SiteClient = Client("boss@Dom")
        ' Before any upload, PHOTO answers with the skin's default JPEG, compared byte for byte.
        Dim oDefault As HttpResponseMessage = oClient.GetResponse(oClient.CommandUrl("GET-CONTACT", "Options", "PHOTO", "ID", "dom-e1"))
        Assert.Equal("image/jpeg", oDefault.Content.Headers.ContentType.MediaType)
        Assert.Equal(oClient.GetResponse("Skins/Default/contacts_default_img.jpg").Content.ReadAsByteArrayAsync().Result, oDefault.Content.ReadAsByteArrayAsync().Result)

        ' After the upload, the same request answers with the uploaded PNG and its content type.
        Assert.Contains("<RETURN_VALUE>0</RETURN_VALUE>", UploadPhoto(oClient, "dom-e1"))
        Dim oPhoto As HttpResponseMessage = oClient.GetResponse(oClient.CommandUrl("GET-CONTACT", "Options", "PHOTO", "ID", "dom-e1"))
        Assert.Equal("image/png", oPhoto.Content.Headers.ContentType.MediaType)
        Assert.Equal(Convert.FromBase64String(PNG), oPhoto.Content.ReadAsByteArrayAsync().Result)
    End Sub

    ''' <summary>An ID that is no directory entry is taken as a mailbox, whose own entry gets the photo.</summary>
    <Theory>
    <InlineData("boss", True, "0")>
    <InlineData("nobody", True, "1")>
    <InlineData("dom-e2", False, "1")>
    Public Sub SetContactNeedsAnEntryAndAFile(ByVal sId As String, ByVal bFile As Boolean, ByVal sResult As String)
        Dim oClient As SiteClient = Client("boss@Dom")
        ' The case without a file posts with no multipart body at all.
        Dim sAnswer As String = If(bFile, UploadPhoto(oClient, sId), oClient.Post(oClient.CommandUrl("SET-CONTACT", "Options", "PHOTO", "ID", sId)))
        Assert.Contains("<RETURN_VALUE>" & sResult & "</RETURN_VALUE>", sAnswer)
    End Sub

    Private Function UploadPhoto(ByVal oClient As SiteClient, ByVal sId As String) As String
        Dim oForm As New MultipartFormDataContent(), oFile As New ByteArrayContent(Convert.FromBase64String(PNG))
        ' The page is sent the file under the form field ContactPhoto.
        oForm.Add(oFile, "ContactPhoto", "photo.png")
        Return oClient.Http.PostAsync(oClient.CommandUrl("SET-CONTACT", "Options", "PHOTO", "ID", sId), oForm).Result.Content.ReadAsStringAsync().Result
    End Function

    <Theory>
    <InlineData("10", True)>
    <InlineData("9", False)>
    Public Sub ContactDetailsOfferAPhotoFromVersion10(ByVal sVersion As String, ByVal bPhoto As Boolean)
        Dim oClient As SiteClient = Client("boss@Dom")
        Try
            ' Registry.xml is shared by all tests, so the Finally block puts the version back to
            ' 10 even when an assertion fails.
            SetRegistry("Product Version", sVersion)
            Dim sPage As String = oClient.Get("Mondo/ContactDetails.aspx?ID=dom-e1")
            Assert.Contains("ctlGeneral$txtFirstName", sPage)
            ' ContactDetails still renders its fields at version 9; only the file input depends on
            ' the version.
            Assert.Equal(bPhoto, sPage.Contains("<input type=""file"""))
        Finally
            SetRegistry("Product Version", "10")
        End Try
    End Sub

    <Theory>
    <InlineData("0", True)>
    <InlineData("1", False)>
    Public Sub DKIMPageWarnsWhileSigningIsOff(ByVal sStatus As String, ByVal bWarning As Boolean)
        Dim oClient As SiteClient = Client("SYSADMIN")
        Try
            ' A status of 0 shows lblWarning and 1 hides it. Finally restores 0 for the other
            ' tests.
            SetRegistry("Domain Keys Status", sStatus)
            Dim sPage As String = oClient.Get("Mondo/DKIM.aspx?ME_VALIDATIONTOKEN=" & oClient.Token)
            Assert.Equal(bWarning, sPage.Contains("lblWarning"))
            Assert.Contains("'LIST-DKIM-DOMAINS'", sPage)
            ' The page script opens DKIMNew.aspx for the domain when a row's action is CREATE.
            Assert.Contains("if (sType == 'CREATE') ShowWindow('DKIMNew.aspx?Domain='", sPage)
        Finally
            SetRegistry("Domain Keys Status", "0")
        End Try
    End Sub

    <Fact>
    Public Sub DKIMListShowsEachDomainsSigningAndSelector()
        Dim sXml As String = Client("SYSADMIN").Command("LIST-DKIM-DOMAINS", "Postoffice", "Dom")
        ' dom-a's values come from the seeded DKIM file; dom-b has no file, so both of its fields
        ' are empty.
        Assert.Contains("<ELEMENT ID=""dom-a.example"">" & vbNewLine & "<STATUS>1</STATUS>" & vbNewLine & "<ACTIVE_SELECTOR><![CDATA[mail]]>", sXml)
        Assert.Contains("<ELEMENT ID=""dom-b.example"">" & vbNewLine & "<STATUS></STATUS>" & vbNewLine & "<ACTIVE_SELECTOR><![CDATA[]]>", sXml)
        Assert.Contains("<ACTION TYPE=""CREATE"">", sXml)
    End Sub

    ''' <summary>Posts DKIMNew's form back as a browser does, with the page's view state.</summary>
    Private Function CreateSelector(ByVal sDomain As String, ByVal sName As String, ByVal sSize As String) As String
        Dim oClient As SiteClient = Client("SYSADMIN")
        Dim sUrl As String = "Mondo/DKIMNew.aspx?Domain=" & sDomain & "&ME_VALIDATIONTOKEN=" & oClient.Token
        Dim sPage As String = oClient.Get(sUrl)
        ' The key size list must offer 1024 and then 2048 before the form is posted.
        Assert.Matches("<option value=""1024"">1024</option>\s*<option value=""2048"">2048</option>", sPage)
        Dim asFields As New List(Of String)
        For Each sField As String In {"__VIEWSTATE", "__EVENTVALIDATION"}
            ' Copies __VIEWSTATE and __EVENTVALIDATION by their ids, as a browser would send them
            ' back. This lets the posted selector name, size and button go through the page's
            ' postback handling.
            asFields.AddRange({sField, Regex.Match(sPage, "id=""" & sField & """ value=""([^""]*)""").Groups(1).Value})
        Next
        ' The field names carry the master page's ctl00$MainContent$ prefix.
        asFields.AddRange({"ctl00$MainContent$txtSelectorName", sName, "ctl00$MainContent$lstKeySize", sSize, "ctl00$MainContent$btnAction", "Create"})
        Return oClient.Post(sUrl, asFields.ToArray())
    End Function

    <Fact>
    Public Sub DKIMNewMakesTheKeyAndTheSelectorRow()
        ' A successful create answers with a script that closes the dialog.
        Assert.Contains("<script>self.close()</script>", CreateSelector("dom-a.example", "s2048", "2048"))
        Dim sConfig As String = Path.Combine(oSite.DataFolder, "Config")
        ' The private key is written to Config as "<selector>-<domain>.key".
        Assert.Contains("PRIVATE KEY-----", File.ReadAllText(Path.Combine(sConfig, "s2048-dom-a.example.key")))
        ' The new selector's name line must be followed directly by a TYPE=Selector line.
        Assert.Contains("SELECTORNAME=s2048" & vbLf & "TYPE=Selector", File.ReadAllText(Path.Combine(sConfig, "DKIM-dom-a.example.SYS")))
    End Sub

    <Theory>
    <InlineData("dom-a.example", "", "1024", "Please enter a name for the selector")>
    <InlineData("dom-a.example", "a/b", "1024", "The selector name must be a valid filename.")>
    <InlineData("dom-a.example", "a;b", "1024", "The selector name can't contain "";"".")>
    <InlineData("dom-a.example", "taken", "1024", "That selector already exists")>
    <InlineData("dom-a.example", "nosize", "", "Please choose a key size")>
    <InlineData("unknown.example", "s1", "1024", Nothing)>
    Public Sub DKIMNewRefusesBadSelectors(ByVal sDomain As String, ByVal sName As String, ByVal sSize As String, ByVal sAlert As String)
        Dim sPage As String = CreateSelector(sDomain, sName, sSize)
        ' Every refused selector answers with an alert. An unknown domain answers with no script
        ' at all.
        If sAlert Is Nothing Then Assert.DoesNotContain("<script>", sPage) Else Assert.Contains("<script>alert(""" & sAlert, sPage)
        ' No refusal may leave a key file, including the "a/b" name.
        Assert.False(File.Exists(Path.Combine(oSite.DataFolder, "Config", sName & "-" & sDomain & ".key")))
    End Sub

    ''' <summary>Filter "grp", descending, one item a page: page 3 answers its neighbours too (grp4, grp3, grp2).</summary>
    <Theory>
    <InlineData("LIST-GROUPS", "SYSADMIN", "EDIT")>
    <InlineData("LIST-GROUPS", "boss@DomX", Nothing)>
    <InlineData("LIST-LISTS", "SYSADMIN", "EDIT")>
    <InlineData("LIST-LISTS", "boss@Dom", "VIEW")>
    <InlineData("LIST-LISTS", "boss@DomX", Nothing)>
    Public Sub GroupsAndListsFilterSortAndPage(ByVal sCmd As String, ByVal sUser As String, ByVal sAction As String)
        ' "grp" matches grp1 to grp5, so five items and not "other". Sorted descending with one
        ' item a page, page 3 is grp3, and the answer also carries grp4 and grp2.
        Dim sXml As String = Client(sUser).Command(sCmd, "Postoffice", "Dom", "Filter", "grp", "SortOrder", "Desc", "IPP", "1", "Page", "3")
        If sAction Is Nothing Then
            ' With DomX's groups and lists features off, the answer has no list element at all.
            Assert.DoesNotContain("BASEELEMENT", sXml)
            Return
        End If
        Assert.Contains("PAGE=""3"" ITEMS_CURRENT_PAGE=""1"" TOP_INDEX=""1"" IPP=""1"" TOTAL_ITEMS=""5""", sXml)
        Assert.Equal("grp4,grp3,grp2", SiteClient.Ids(sXml))
        Assert.Contains("<ACTION TYPE=""" & sAction & """>", sXml)
        ' The REMOVE action is offered only where the user may edit, never with VIEW.
        Assert.Equal(sAction <> "VIEW", sXml.Contains("<ACTION TYPE=""REMOVE"">"))
    End Sub
End Class
