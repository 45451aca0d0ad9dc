Imports System.Text.RegularExpressions

''' <summary>The SMS list page, Request LIST-SMS and the SMS details dialog, in the postoffices Sms and SmsView.</summary>
<Collection("Site")>
Public Class SMSTests
    ''' <summary>
    ''' Shared fixture of the "Site" collection. Rows and logins added through it stay in place for
    ''' later tests and later instances.
    ''' </summary>
    Private ReadOnly oSite As SiteFixture
    ''' <summary>
    ''' xUnit builds one instance per test, so these Shared flags make the seeding in the
    ''' constructor and the paging rows run once per test run instead of once per test.
    ''' </summary>
    Private Shared bSeeded, bPagesAdded As Boolean

    ''' <summary>
    ''' Columns of an SMSAddresses row. In the seeded rows, Address is the full address and Number
    ''' the phone number.
    ''' </summary>
    Private Shared ReadOnly asMapColumns() As String = {"Postoffice", "Address", "Number", "Source", "Destination"}

    Public Sub New(ByVal oSite As SiteFixture)
        Me.oSite = oSite
        ' Later instances skip the seeding; the rows added the first time stay in the fixture.
        If bSeeded Then Return
        bSeeded = True
        oSite.AddLogin("Sms", "ADMINE", "e-secret", "ADMIN")
        oSite.AddLogin("SmsView", "ADMINE", "e-secret", "ADMIN")
        ' Sets WebAdmin-CanEditMailboxes to "0" for SmsView. ListRowsOfferAlertsOrViewByRights
        ' expects that postoffice's rows to offer only VIEW.
        oSite.AddRows("Options", {"Scope", "Query", "ValueName", "Value"}, {"1", "SmsView", "WebAdmin-CanEditMailboxes", "0"})
        ' Sms owns two domains and SmsView one. AddMapsTheAddressAndRefusesItTwice checks that the
        ' Add form offers only the logged-in postoffice's domains.
        oSite.AddRows("Domains", {"DomainID", "AccountName", "DomainName", "Status", "RedirectionStatus", "RedirectionHosts"},
                      {"E1", "Sms", "sms-one.test", "1", "0", ""}, {"E2", "Sms", "sms-two.test", "1", "0", ""}, {"E3", "SmsView", "sms-view.test", "1", "0", ""})
    End Sub

    Private Function NewSession(Optional ByVal sPostoffice As String = "Sms") As SiteClient
        Dim oClient As SiteClient = oSite.NewClient()
        ' Fails the test at once if the login answer does not report AuthenticationResult 1, so
        ' later failures cannot come from an unauthenticated session.
        Assert.Contains("""AuthenticationResult"":1", oClient.Login("ADMINE@" & sPostoffice, "e-secret"))
        Return oClient
    End Function

    Private Function DetailsUrl(ByVal oClient As SiteClient, ByVal sQuery As String) As String
        ' The validation token comes first, and sQuery is appended as is, so callers URL-encode
        ' IDs themselves.
        Return "Mondo/SMSDetails.aspx?ME_VALIDATIONTOKEN=" & oClient.Token & "&" & sQuery
    End Function

    ''' <summary>Opens the dialog and presses its update button with the given fields, as a browser posts the form.</summary>
    Private Function Submit(ByVal oClient As SiteClient, ByVal sQuery As String, ByVal sAddress As String, ByVal sDomain As String, ByVal sNumber As String) As String
        ' The dialog is fetched first, because its hidden fields must be posted back with the
        ' form.
        Dim sPage As String = oClient.Get(DetailsUrl(oClient, sQuery))
        Dim asFields As New List(Of String) From {"ME_VALIDATIONTOKEN", oClient.Token, "txtAddress", sAddress, "ddlDomains", sDomain, "txtNumber", sNumber, "btnUpdate", "x"}
        ' Picks every hidden field whose name starts with "__" and whose attributes appear in the
        ' order name, id, value, and copies its value into the post.
        For Each oMatch As Match In Regex.Matches(sPage, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            asFields.AddRange({oMatch.Groups(1).Value, oMatch.Groups(2).Value})
        Next
        Return oClient.Post(DetailsUrl(oClient, sQuery), asFields.ToArray())
    End Function

    Private Function ListIds(ByVal oClient As SiteClient, ByVal ParamArray asPairs() As String) As String()
        ' LIST-SMS answers XML with one ELEMENT per mapping. Its ID has the form
        ' "address@domain:number", such as "added@sms-two.test:5550001".
        Dim sList As String = oClient.Command("LIST-SMS", asPairs)
        Return Regex.Matches(sList, "<ELEMENT ID=""([^""]*)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>
    ''' Script the dialog writes when a change succeeds. Its presence tells success apart from the
    ''' form being shown again with error messages.
    ''' </summary>
    Private Const CLOSES As String = "window.opener.location.reload(); } self.close();"

    <Fact>
    Public Sub ListPageShowsInstructionsTheUnlicensedAddAndTheList()
        Dim oClient As SiteClient = NewSession()
        Dim sPage As String = oClient.Get("Mondo/SMS.aspx?ME_VALIDATIONTOKEN=" & oClient.Token)
        Assert.Contains("define SMS phone number mappings to SMTP addresses.<BR><BR>Email messages sent to a mapped address will be transmitted as SMS messages to its phone number.<BR><BR>To search this list", sPage)
        ' Adding is not licensed here, so the Add button only raises an alert. The apostrophes
        ' appear HTML-encoded as &#39;.
        Assert.Matches("id=""btnAdd"" value=""Add new"" [^>]*onclick=""alert\(&#39;You are not licensed to use this feature!&#39;\);""", sPage)
        Assert.Contains("MessageList_Load('tblDirectories', 'LIST-SMS', '" & oClient.Token & "')", sPage)
        Assert.Contains("SMSDetails.aspx?ME_VALIDATIONTOKEN=" & oClient.Token & "&ID=", sPage)
    End Sub

    <Fact>
    Public Sub AddMapsTheAddressAndRefusesItTwice()
        Dim oClient As SiteClient = NewSession()
        Dim sForm As String = oClient.Get(DetailsUrl(oClient, "DialogCmd=Add"))
        ' The Add form lists only the domains of the logged-in postoffice; SmsView's domain must
        ' be absent.
        Assert.Contains("<option value=""sms-one.test"">sms-one.test</option>", sForm)
        Assert.DoesNotContain("sms-view.test", sForm)
        Assert.Contains(CLOSES, Submit(oClient, "DialogCmd=Add", "added", "sms-two.test", "5550001"))
        Assert.Contains("added@sms-two.test:5550001", ListIds(oClient, "Filter", "added"))
        ' The same address in a different case is refused, so the address check ignores case. The
        ' list still holds only the first mapping.
        Dim sAgain As String = Submit(oClient, "DialogCmd=Add", "ADDED", "sms-two.test", "5550002")
        Assert.Contains("<B>This address already exists</B>", sAgain)
        Assert.Equal({"added@sms-two.test:5550001"}, ListIds(oClient, "Filter", "added"))
    End Sub

    <Fact>
    Public Sub EditLoadsTheMappingAndSavesTheNewNumber()
        oSite.AddRows("SMSAddresses", asMapColumns, {"Sms", "edited@sms-one.test", "111", "edited@sms-one.test", "111"})
        Dim oClient As SiteClient = NewSession()
        ' The ID is the URL-encoded form of "edited@sms-one.test:111".
        Dim sForm As String = oClient.Get(DetailsUrl(oClient, "DialogCmd=Edit&ID=edited%40sms-one.test%3A111"))
        ' The form splits the stored address into its local part in txtAddress and its domain,
        ' which is selected in ddlDomains.
        Assert.Contains("value=""edited"" name=""txtAddress""", sForm)
        Assert.Contains("<option selected=""selected"" value=""sms-one.test"">", sForm)
        Assert.Contains("value=""111"" name=""txtNumber""", sForm)
        Assert.Contains(CLOSES, Submit(oClient, "DialogCmd=Edit&ID=edited%40sms-one.test%3A111", "edited", "sms-one.test", "222"))
        ' Saving a new number replaces the mapping rather than adding one, so its ID changes from
        ' :111 to :222.
        Assert.Equal({"edited@sms-one.test:222"}, ListIds(oClient, "Filter", "edited"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheMapping()
        oSite.AddRows("SMSAddresses", asMapColumns, {"Sms", "deleted@sms-two.test", "333", "deleted@sms-two.test", "333"})
        Dim oClient As SiteClient = NewSession()
        ' Delete goes through the same update button, and the address fields are posted along with
        ' it.
        Assert.Contains(CLOSES, Submit(oClient, "DialogCmd=Delete&ID=deleted%40sms-two.test%3A333", "deleted", "sms-two.test", "333"))
        Assert.Empty(ListIds(oClient, "Filter", "deleted"))
    End Sub

    <Fact>
    Public Sub ViewShowsTheMappingWithCloseOnly()
        oSite.AddRows("SMSAddresses", asMapColumns, {"Sms", "viewed@sms-two.test", "444", "viewed@sms-two.test", "444"})
        Dim oClient As SiteClient = NewSession()
        Dim sForm As String = oClient.Get(DetailsUrl(oClient, "DialogCmd=View&ID=viewed%40sms-two.test%3A444"))
        Assert.Contains("value=""viewed"" name=""txtAddress""", sForm)
        Assert.Contains("value=""444"" name=""txtNumber""", sForm)
        Assert.Contains("value=""Close""", sForm)
        ' A view-only dialog offers just Close and has no update button to post.
        Assert.DoesNotContain("btnUpdate", sForm)
    End Sub

    <Theory>
    <InlineData("", "123", True, False)>
    <InlineData("bad name", "123", True, False)>
    <InlineData("bad#name", "123", True, False)>
    <InlineData("good", "", False, True)>
    <InlineData("good", "12:3", False, True)>
    <InlineData("good", "12a", False, True)>
    <InlineData("", "x", True, True)>
    Public Sub BadInputAnswersItsMessages(ByVal sAddress As String, ByVal sNumber As String, ByVal bBadAddress As Boolean, ByVal bBadNumber As Boolean)
        Dim oClient As SiteClient = NewSession()
        Dim sAnswer As String = Submit(oClient, "DialogCmd=Add", sAddress, "sms-one.test", sNumber)
        Assert.Equal(bBadAddress, sAnswer.Contains("<B>You must enter a valid address</B><BR>"))
        Assert.Equal(bBadNumber, sAnswer.Contains("<B>You must enter a valid number</B><BR>"))
        Assert.DoesNotContain(CLOSES, sAnswer)
    End Sub

    ''' <summary>The IDs of the asked page, as the list script picks them from the pages Request writes around it.</summary>
    Private Shared Function PageIds(ByVal sList As String) As String()
        ' The answer can hold more IDs than the page asked for, so the page's slice is worked out
        ' from the answer's paging attributes.
        Dim asIds() As String = Regex.Matches(sList, "<ELEMENT ID=""([^""]*)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
        Dim oBase As Match = Regex.Match(sList, "PAGE=""(\d+)"" TOP_INDEX=""(-?\d+)"" ITEMS_CURRENT_PAGE=""(-?\d+)"" IPP=""(\d+)""")
        ' Skip (PAGE-1)*IPP-TOP_INDEX IDs, then take ITEMS_CURRENT_PAGE. For example, with PAGE 2,
        ' IPP 10, TOP_INDEX 5 and 2 items, 10-5=5 IDs are skipped and the next 2 are kept.
        Return asIds.Skip((CInt(oBase.Groups(1).Value) - 1) * CInt(oBase.Groups(4).Value) - CInt(oBase.Groups(2).Value)).Take(CInt(oBase.Groups(3).Value)).ToArray()
    End Function

    <Theory>
    <InlineData("Filter|page|Page|1", "12", "page00:7000,page09:7009")>
    <InlineData("Filter|page|Page|2", "12", "page10:7010,page11:7011")>
    <InlineData("Filter|page|Page|1|SortField|NUMBER|SortOrder|Desc", "12", "page11:7011,page02:7002")>
    <InlineData("Filter|7011|Page|1", "1", "page11:7011,page11:7011")>
    <InlineData("Filter|page|Scope|Number|Page|1", "0", "")>
    <InlineData("Filter|7011|Scope|Address|Page|1", "0", "")>
    Public Sub ListFiltersScopesSortsAndPages(ByVal sPairs As String, ByVal sTotal As String, ByVal sFirstAndLast As String)
        If Not bPagesAdded Then
            For i As Integer = 0 To 11
                ' Source and Destination are left empty in these rows; only Address and Number are
                ' searched here.
                oSite.AddRows("SMSAddresses", asMapColumns, {"Sms", "page" & i.ToString("00") & "@sms-one.test", CStr(7000 + i), "", ""})
            Next
            ' Set after the loop, so the theory cases that follow reuse the twelve rows instead of
            ' adding duplicates that would change TOTAL_ITEMS.
            bPagesAdded = True
        End If
        ' Splitting on "|" turns, for example, "Filter|page|Page|1" into the name/value array
        ' {"Filter","page","Page","1"}.
        Dim sList As String = NewSession().Command("LIST-SMS", sPairs.Split("|"c))
        Assert.Contains("TOTAL_ITEMS=""" & sTotal & """", sList)
        ' The domain is stripped so that IDs compare as, for example, "page00:7000".
        Dim asIds() As String = PageIds(sList.Replace("@sms-one.test", ""))
        ' An empty page compares as "", and a single item shows up as both first and last.
        Assert.Equal(sFirstAndLast, If(asIds.Length = 0, "", asIds.First() & "," & asIds.Last()))
        ' A page never holds more than ten IDs.
        Assert.True(asIds.Length <= 10)
    End Sub

    <Theory>
    <InlineData("Sms", "ALERT")>
    <InlineData("SmsView", "VIEW")>
    Public Sub ListRowsOfferAlertsOrViewByRights(ByVal sPostoffice As String, ByVal sAction As String)
        oSite.AddRows("SMSAddresses", asMapColumns, {sPostoffice, "rights@" & sPostoffice & ".test", "888", "", ""})
        Dim sList As String = NewSession(sPostoffice).Command("LIST-SMS", "Filter", "rights")
        Assert.Contains("<ELEMENT ID=""rights@" & sPostoffice & ".test:888"">", sList)
        ' Sms rows offer two ALERT actions. SmsView, where mailbox editing is off, offers one
        ' VIEW.
        Assert.Equal(If(sAction = "VIEW", 1, 2), Regex.Matches(sList, "<ACTION TYPE=""" & sAction & """>").Count)
        ' Counting every ACTION tag as well shows that the row offers no other action type.
        Assert.Equal(If(sAction = "VIEW", 1, 2), Regex.Matches(sList, "<ACTION ").Count)
    End Sub
End Class
