Imports System.Text.RegularExpressions

''' <summary>Postoffices, the mailbox list page, the new-mailbox wizard and the mailbox commands.</summary>
<Collection("Site")>
Public Class MailboxTests
    Private ReadOnly oSite As SiteFixture
    ''' <summary>
    ''' Success marker for these commands; 1 means failure, as the second DELETE-MBX shows. The
    ''' login tests' LOGOUT uses a different element, RETURNVALUE.
    ''' </summary>
    Private Const OK As String = "<RETURN_VALUE>0</RETURN_VALUE>"

    Public Sub New(ByVal oSite As SiteFixture)
        Me.oSite = oSite
    End Sub

    Private Function Sysadmin() As SiteClient
        Dim oClient As SiteClient = oSite.NewClient()
        oClient.Login()
        Return oClient
    End Function

    ''' <summary>Makes the postoffice (domain: name.test) if new; logs in as its ADMIN.</summary>
    Private Function AdminOf(ByVal sPostoffice As String) As SiteClient
        ' This runs on every call. For a postoffice that already exists, the answer is "Unable to
        ' create Postoffice" and is ignored, so the helper can be repeated. "Mbx-Add" gets the
        ' domain "mbx-add.test".
        Sysadmin().Command("ADD-POSTOFFICE", "PostofficeName", sPostoffice, "DomainName", sPostoffice.ToLower() & ".test", "AdminPassword", "pw")
        Dim oClient As SiteClient = oSite.NewClient()
        Assert.Contains("""AuthenticationResult"":1", oClient.Login("ADMIN@" & sPostoffice, "pw"))
        Return oClient
    End Function

    ''' <summary>SET-PO-OPTION is a SYSADMIN's, for its own postoffice: sets the option as the postoffice's SYSADMIN "root", made if new.</summary>
    Private Sub SetOption(ByVal sPostoffice As String, ByVal sName As String, ByVal sValue As String)
        ' "root" is added on every call; a repeat fails as a duplicate and the answer is ignored.
        ' root logs in with AddMailbox's fixed password "pw", since SET-PO-OPTION acts on the
        ' caller's own postoffice.
        AddMailbox(Sysadmin(), sPostoffice, "root", "Rights", "SYSADMIN")
        Dim oRoot As SiteClient = oSite.NewClient()
        oRoot.Login("root@" & sPostoffice, "pw")
        Assert.Contains(OK, oRoot.Command("SET-PO-OPTION", "Option", "WebAdmin-" & sName, "Value", sValue))
    End Sub

    ''' <summary>Posts ADD-MBX as the wizard's form does.</summary>
    Private Shared Function AddMailbox(ByVal oClient As SiteClient, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal ParamArray asFields() As String) As String
        ' Rights defaults to USER unless the caller passed a Rights field. The fields are
        ' name/value pairs appended after the token, postoffice, mailbox and fixed password.
        If Not asFields.Contains("Rights") Then asFields = asFields.Concat({"Rights", "USER"}).ToArray()
        Return oClient.Post("Mondo/Request.aspx?Cmd=ADD-MBX", {"ME_VALIDATIONTOKEN", oClient.Token, "Postoffice", sPostoffice, "Mailbox", sMailbox, "Password", "pw"}.Concat(asFields).ToArray())
    End Function

    Private Shared Function Page(ByVal oClient As SiteClient, ByVal sPage As String) As String
        ' Pages under Mondo need the session token in the query.
        Return oClient.Get("Mondo/" & sPage & "?ME_VALIDATIONTOKEN=" & oClient.Token)
    End Function


    <Fact>
    Public Sub PostofficesAreAddedListedAndRemovedBySysadminOnly()
        Dim oSys As SiteClient = Sysadmin()
        Assert.Contains(OK, oSys.Command("ADD-POSTOFFICE", "PostofficeName", "Mbx-Po", "DomainName", "mbx-po.test", "AdminPassword", "pw"))
        ' The same postoffice name is refused even with another domain.
        Assert.Contains("Unable to create Postoffice", oSys.Command("ADD-POSTOFFICE", "PostofficeName", "Mbx-Po", "DomainName", "other.test", "AdminPassword", "pw"))
        Assert.Contains("<Name>Mbx-Po</Name>", oSys.Command("LIST-POSTOFFICES"))
        Assert.Contains("""Name"":""Mbx-Po"",""Account"":""Mbx-Po"",""Status"":1", oSys.Command("LIST-POSTOFFICES", "Format", "JSON"))
        Dim oAdmin As SiteClient = AdminOf("Mbx-Po")
        ' A postoffice ADMIN gets an empty list.
        Assert.Equal("", oAdmin.Command("LIST-POSTOFFICES"))

        Assert.Contains(OK, oSys.Command("DELETE-POSTOFFICE", "Postoffice", "Mbx-Po"))
        Assert.DoesNotContain("Mbx-Po", oSys.Command("LIST-POSTOFFICES"))
        ' After the delete, the postoffice's ADMIN login fails with result 3.
        Assert.Contains("""AuthenticationResult"":3", oSite.NewClient().Login("ADMIN@Mbx-Po", "pw"))
    End Sub

    <Fact>
    Public Sub WizardAddsMailboxWithMapsRedirectionAndDirectoryEntryAndDeleteRemovesIt()
        Dim oAdmin As SiteClient = AdminOf("Mbx-Add")
        ' The wizard's script data holds the postoffice's domains and its name.
        Dim sWizard As String = Page(oAdmin, "UserWizard1.aspx")
        Assert.Contains("aDomains = [""mbx-add.test""]", sWizard)
        Assert.Contains("""Postoffice"":""Mbx-Add""", sWizard)

        Assert.Contains(OK, AddMailbox(oAdmin, "Mbx-Add", "alice", "DisplayName", "Alice Add", "RedirectStatus", "on", "RedirectAddress", "a@b.test", "AddToDirectory", "on",
                                                                     "AddressMap", "alice@mbx-add.test", "AddressMap_Status", "on", "AddressMap", "al@mbx-add.test", "AddressMap_Status", "off"))
        Assert.Contains("ELEMENT ID=""alice""", oAdmin.Command("LIST-MAILBOXES"))
        Dim sMaps As String = oAdmin.Command("LIST-ADDRESS-MAPS", "Mailbox", "alice", "Format", "JSON")
        ' The map posted with status on is stored with the target mailbox@postoffice. The map
        ' posted off is not stored at all.
        Assert.Contains("""SourceAddress"":""alice@mbx-add.test"",""TargetAddress"":""alice@Mbx-Add"",""Status"":1", sMaps)
        Assert.DoesNotContain("al@", sMaps)
        Assert.Contains("<RedirectAddress>a@b.test</RedirectAddress>", oAdmin.Command("GET-MBX-OPTIONS", "Mailbox", "alice"))
        Assert.Contains("<DisplayName>Alice Add</DisplayName>", File.ReadAllText(Path.Combine(oSite.DataFolder, "Directory.xml")))

        Assert.Contains(OK, oAdmin.Command("DELETE-MBX", "Mailbox", "alice"))
        ' Deleting again answers 1. Afterwards only ADMIN is listed, and the maps and directory
        ' entry are gone.
        Assert.Contains("<RETURN_VALUE>1</RETURN_VALUE>", oAdmin.Command("DELETE-MBX", "Mailbox", "alice"))
        Assert.Equal("ADMIN", SiteClient.Ids(oAdmin.Command("LIST-MAILBOXES")))
        Assert.DoesNotContain("alice", oAdmin.Command("LIST-ADDRESS-MAPS", "Mailbox", "alice"))
        Assert.DoesNotContain("Alice Add", File.ReadAllText(Path.Combine(oSite.DataFolder, "Directory.xml")))
    End Sub

    <Theory>
    <InlineData("ADMIN", "pw", "A mailbox of that name already exists.")>
    <InlineData("", "pw", "You must enter a valid mailbox name.")>
    <InlineData("a b", "pw", "holds characters that a name may not hold")>
    <InlineData("bob", "", "The password does not meet the server policy.")>
    Public Sub AddMailboxAnswersTheErrorText(ByVal sMailbox As String, ByVal sPassword As String, ByVal sError As String)
        Dim oAdmin As SiteClient = AdminOf("Mbx-Err")
        ' This form carries no Postoffice field, unlike AddMailbox. The rows cover a duplicate
        ' name, an empty name, a name with a space and an empty password refused by policy.
        Assert.Contains(sError, oAdmin.Post("Mondo/Request.aspx?Cmd=ADD-MBX", "ME_VALIDATIONTOKEN", oAdmin.Token, "Mailbox", sMailbox, "Password", sPassword, "Rights", "USER"))
    End Sub

    <Theory>
    <InlineData("1", "25", "<QuotaStatus>1</QuotaStatus>" & vbNewLine & "<QuotaSize>40</QuotaSize>")>
    <InlineData("0", "25", "<QuotaStatus>1</QuotaStatus>" & vbNewLine & "<QuotaSize>25</QuotaSize>")>
    <InlineData("0", "-1", "<QuotaStatus>0</QuotaStatus>")>
    Public Sub QuotaFollowsThePostofficeOptions(ByVal sCanEditSize As String, ByVal sDefaultSize As String, ByVal sOptions As String)
        Dim oAdmin As SiteClient = AdminOf("Mbx-Quota")
        SetOption("Mbx-Quota", "CanEditMailboxSize", sCanEditSize)
        SetOption("Mbx-Quota", "DefaultMailboxSize", sDefaultSize)
        ' One mailbox per row, such as "q125" or "q0-1", so rows do not collide in the shared
        ' postoffice.
        Dim sMailbox As String = "q" & sCanEditSize & sDefaultSize
        ' The requested quota is 40. It is kept when the size is editable, replaced by the default
        ' 25 when it is not, and turned off when the default is -1.
        Assert.Contains(OK, AddMailbox(oAdmin, "Mbx-Quota", sMailbox, "QuotaStatus", "1", "QuotaSize", "40"))
        Assert.Contains(sOptions, oAdmin.Command("GET-MBX-OPTIONS", "Mailbox", sMailbox))
    End Sub

    <Fact>
    Public Sub ListMailboxesFiltersSortsPagesAndOffersActionsByRights()
        Dim oAdmin As SiteClient = AdminOf("Mbx-List")
        AddMailbox(Sysadmin(), "Mbx-List", "root", "Rights", "SYSADMIN")
        For Each sMailbox As String In {"k1", "k2", "k3"}
            AddMailbox(oAdmin, "Mbx-List", sMailbox)
        Next
        SetOption("Mbx-List", "CanEditMailboxes", "1")
        ' Mbx-List holds ADMIN, root and k1 to k3, five mailboxes in all. Filter "k" with Desc
        ' gives k3,k2,k1.
        Assert.Equal("k3,k2,k1", SiteClient.Ids(oAdmin.Command("LIST-MAILBOXES", "Filter", "k", "SortOrder", "Desc")))
        ' With 2 items per page, the 5 mailboxes fill pages of 2, 2 and 1, so page 2 shows 2
        ' items.
        Assert.Contains("PAGE=""2"" TOP_INDEX=""0"" ITEMS_CURRENT_PAGE=""2"" IPP=""2"" TOTAL_ITEMS=""5""", oAdmin.Command("LIST-MAILBOXES", "IPP", "2", "Page", "2"))
        ' A SYSADMIN row may only be viewed; the rest refer to the refused licence.
        Dim sRoot As String = oAdmin.Command("LIST-MAILBOXES", "Filter", "root")
        ' While mailboxes can be edited, a SYSADMIN row offers one VIEW action and no ALERT, but a
        ' USER row such as k1 offers two ALERT actions.
        Assert.Equal(1, Regex.Matches(sRoot, "<ACTION TYPE=""VIEW"">").Count)
        Assert.DoesNotContain("ALERT", sRoot)
        Assert.Equal(2, Regex.Matches(oAdmin.Command("LIST-MAILBOXES", "Filter", "k1"), "<ACTION TYPE=""ALERT"">").Count)
        SetOption("Mbx-List", "CanEditMailboxes", "0")
        Dim sAll As String = oAdmin.Command("LIST-MAILBOXES")
        ' Once editing is off, each of the 5 rows offers a single VIEW and none offers an ALERT.
        Assert.Equal(5, Regex.Matches(sAll, "<ACTION TYPE=""VIEW"">").Count)
        Assert.DoesNotContain("ALERT", sAll)
    End Sub

    <Fact>
    Public Sub UserListShowsTheMaximumAndTheAddButtonByRights()
        Dim oAdmin As SiteClient = AdminOf("Mbx-Page")
        SetOption("Mbx-Page", "CanEditMailboxes", "1")
        SetOption("Mbx-Page", "MaxMailboxes", "5")
        ' The postoffice ADMIN's own attempt to raise the maximum answers 1, and the value root
        ' set stays at 5.
        Assert.Contains("<RETURN_VALUE>1</RETURN_VALUE>", oAdmin.Command("SET-PO-OPTION", "Option", "WebAdmin-MaxMailboxes", "Value", "50"))
        Assert.Contains("<VALUE>5</VALUE>", oAdmin.Command("GET-PO-OPTION", "Option", "WebAdmin-MaxMailboxes"))
        Dim sPage As String = Page(oAdmin, "UserList.aspx")
        Assert.Contains("You are able to configure a maximum of 5 mailboxes.", sPage)
        Assert.Contains("onclick=""alert(&#39;You are not licensed to use this feature!&#39;);""", sPage)
        Assert.Contains("Cmd=DELETE-MBX", sPage)
        SetOption("Mbx-Page", "CanEditMailboxes", "0")
        ' With editing off, the add button is disabled. The sysadmin's page shows no maximum.
        Assert.Matches("<input type=""button"" id=""[^""]*btnAdd""[^>]*disabled=""disabled""", Page(oAdmin, "UserList.aspx"))
        Assert.DoesNotContain("maximum of", Page(Sysadmin(), "UserList.aspx"))
    End Sub

    <Fact>
    Public Sub MailboxOptionsAreSetByXmlAndFormAndUnlocked()
        Dim oAdmin As SiteClient = AdminOf("Mbx-Opt")
        AddMailbox(oAdmin, "Mbx-Opt", "opt")
        Dim oXml As New StringContent("<MAILBOX><Locked>1</Locked><QuotaSize>77</QuotaSize></MAILBOX>", Text.Encoding.UTF8, "text/xml")
        ' SET-MBX-OPTIONS also accepts a raw XML body, here locking the mailbox and setting its
        ' quota size.
        Assert.Contains(">0<", oAdmin.Http.PostAsync(oAdmin.CommandUrl("SET-MBX-OPTIONS", "Mailbox", "opt"), oXml).Result.Content.ReadAsStringAsync().Result)
        Assert.Contains(OK, oAdmin.Post("Mondo/Request.aspx?Cmd=SET-MBX-OPTIONS&Mailbox=opt", "ME_VALIDATIONTOKEN", oAdmin.Token, "RedirectAddress", "r@x.test"))
        ' A form post for a mailbox that does not exist answers 1.
        Assert.Contains("<RETURN_VALUE>1</RETURN_VALUE>", oAdmin.Post("Mondo/Request.aspx?Cmd=SET-MBX-OPTIONS&Mailbox=nobody", "ME_VALIDATIONTOKEN", oAdmin.Token, "Locked", "1"))
        ' The JSON gives every option as a string in a fixed key order. RedirectStatus stays "0"
        ' because only the address was set.
        Assert.Equal("{""RedirectStatus"":""0"",""RedirectAddress"":""r@x.test"",""QuotaStatus"":""0"",""QuotaSize"":""77"",""Locked"":""1""}", oAdmin.Command("GET-MBX-OPTIONS", "Mailbox", "opt", "Format", "JSON"))
        oAdmin.Command("UnlockMailbox", "Mailbox", "opt")
        Assert.Contains("<Locked>0</Locked>", oAdmin.Command("GET-MBX-OPTIONS", "Mailbox", "opt"))
    End Sub

    <Fact>
    Public Sub ActivityListsTheLinesNamingTheMailboxOfTheDay()
        Dim oAdmin As SiteClient = AdminOf("Mbx-Act")
        Dim sFolder As String = System.IO.Directory.CreateDirectory(Path.Combine(oSite.DataFolder, "Logs", "POP3", "Activity")).FullName
        ' The file is named for the day two days back (yyMMdd), which DayIndex 2 selects. The date
        ' column inside the lines does not choose the file.
        File.WriteAllLines(Path.Combine(sFolder, Now.Date.AddDays(-2).ToString("yyMMdd") & ".log"), {"#Fields: date time c-ip cs-username cs-method",
            "2020-01-01 09:15:00 10.0.0.1 act@Mbx-Act RETR", "2020-01-01 09:16:00 10.0.0.1 other@Mbx-Act DELE"})
        ' Each listed line shows the time and the protocol taken from the folder name, followed by
        ' IP, user and method. The other mailbox's DELE line is left out.
        Dim sList As String = oAdmin.Command("LIST-MAILBOX-ACTIVITY", "Mailbox", "act", "DayIndex", "2")
        Assert.Contains("09:15:00", sList)
        Assert.Contains("POP3 10.0.0.1 act@Mbx-Act RETR", sList)
        Assert.DoesNotContain("DELE", sList)
        ' DayIndex 1 points at another day's file, which holds no such line.
        Assert.DoesNotContain("RETR", oAdmin.Command("LIST-MAILBOX-ACTIVITY", "Mailbox", "act", "DayIndex", "1"))
    End Sub
End Class
