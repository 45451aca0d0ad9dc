Imports System.Text.RegularExpressions

''' <summary>Campaign statistics (Distributions, ShowChart, ShowDistribution), ad campaigns and banners.</summary>
<Collection("Site")>
Public Class CampaignTests
    ''' <summary>
    ''' The fixture that xUnit shares across the "Site" collection. xUnit builds a new instance of
    ''' this class for each test, so the constructor runs once per test.
    ''' </summary>
    Private ReadOnly oSite As SiteFixture
    ''' <summary>
    ''' One client, logged in by the constructor. PageUrl takes its validation token from this
    ''' client.
    ''' </summary>
    Private ReadOnly oClient As SiteClient
    ''' <summary>
    ''' The folder the statistics pages read campaigns from, under the fixture's data folder. It is
    ''' created in the constructor because the tests write files there before they call any page.
    ''' </summary>
    Private ReadOnly sCampaigns As String
    ''' <summary>
    ''' Column names for AddRows on the Lists table. The value arrays passed with it must follow
    ''' this order, so the last value is SubScriptionMode.
    ''' </summary>
    Private Shared ReadOnly asLists() As String = {"AccountName", "ListName", "Description", "ListStatus", "ListType", "Password", "SubScriptionMode"}
    ''' <summary>
    ''' Column names for ListMembers rows, in the order their value arrays must follow. The last
    ''' column, Status, is given as 1 for members expected to show as Subscribed.
    ''' </summary>
    Private Shared ReadOnly asMembers() As String = {"AccountName", "ListName", "Address", "ListMemberType", "Status"}

    Public Sub New(ByVal oSite As SiteFixture)
        Me.oSite = oSite
        oClient = oSite.NewClient()
        oClient.Login()
        sCampaigns = Path.Combine(oSite.DataFolder, "Mail", "CylaTia", "STATSROOT", "Campaigns")
        ' CreateDirectory does nothing when the folder already exists, so every test instance can
        ' call it.
        System.IO.Directory.CreateDirectory(sCampaigns)
    End Sub

    ''' <summary>Writes a statistics file: one "address:code" pair a line, as the server writes them.</summary>
    Private Sub WriteCampaign(ByVal sFile As String, ByVal ParamArray asResults() As String)
        Dim sText As String = ""
        For Each sResult As String In asResults
            sText &= "1" & vbTab & "2" & vbTab & sResult.Replace(":", vbTab) & vbCrLf
        Next
        ' WriteAllText replaces any earlier file of that name, so a test sees only the results it
        ' passes here.
        File.WriteAllText(sFile, sText)
    End Sub

    Private Function PageUrl(ByVal sPage As String) As String
        ' The token is joined with "&" when the page already has a query. For example,
        ' "ShowChart.aspx?Campaign=X" becomes
        ' "Mondo/ShowChart.aspx?Campaign=X&ME_VALIDATIONTOKEN=<token>".
        Return "Mondo/" & sPage & If(sPage.Contains("?"), "&", "?") & "ME_VALIDATIONTOKEN=" & oClient.Token
    End Function

    ''' <summary>Loads the page and posts its form back with its hidden fields and the given ones.</summary>
    Private Function PostBack(ByVal sUrl As String, ByVal ParamArray asPairs() As String) As HttpResponseMessage
        ' The page is fetched first so the post carries the hidden fields it was served with, such
        ' as its view state, as a browser's post would.
        Dim sPage As String = oClient.Get(sUrl)
        Dim oFields As New List(Of KeyValuePair(Of String, String))
        ' Only hidden inputs written with the name first, an optional id and then the value are
        ' picked up. Values are taken as they appear in the HTML, without decoding entities.
        For Each oMatch As Match In Regex.Matches(sPage, "<input type=""hidden"" name=""([^""]+)""(?: id=""[^""]*"")? value=""([^""]*)""")
            oFields.Add(New KeyValuePair(Of String, String)(oMatch.Groups(1).Value, oMatch.Groups(2).Value))
        Next
        ' The pairs are read as name, then value. With four items, i takes 0 and 2; an odd last
        ' item is never read.
        For i As Integer = 0 To asPairs.Length - 2 Step 2
            oFields.Add(New KeyValuePair(Of String, String)(asPairs(i), asPairs(i + 1)))
        Next
        Return oClient.Http.PostAsync(sUrl, New FormUrlEncodedContent(oFields)).Result
    End Function

    ''' <summary>
    ''' A Request command reports success as RETURN_VALUE 0.
    ''' </summary>
    Private Shared Sub Ok(ByVal sAnswer As String)
        Assert.Contains("<RETURN_VALUE>0</RETURN_VALUE>", sAnswer)
    End Sub

    Private Shared Function Text(ByVal oResponse As HttpResponseMessage) As String
        Return oResponse.Content.ReadAsStringAsync().Result
    End Function

    <Fact>
    Public Sub DistributionsListsDownloadsAndClearsCampaigns()
        ' The folder is emptied because other tests in this class leave campaigns there. The last
        ' step expects no campaign at all once Spring and Autumn are cleared.
        For Each sFile As String In System.IO.Directory.GetFiles(sCampaigns)
            File.Delete(sFile)
        Next
        WriteCampaign(Path.Combine(sCampaigns, "Camp-Spring.txt"), "a@f.test:1")
        WriteCampaign(Path.Combine(sCampaigns, "Camp-Autumn.txt"), "b@f.test:5")
        Dim sUrl As String = PageUrl("Distributions.aspx")
        Dim sPage As String = oClient.Get(sUrl)
        Assert.Contains("Select a campaign to see its delivery results", sPage)
        ' The selected attribute is removed so the check holds whichever option the page marks as
        ' selected.
        Assert.Contains("<option value=""Camp-Spring"">Camp-Spring</option>", sPage.Replace(" selected=""selected""", ""))
        Assert.Contains("<option value=""Camp-Autumn"">Camp-Autumn</option>", sPage.Replace(" selected=""selected""", ""))

        ' Posting the dropdown value together with the button's name and caption makes the page
        ' run that button's handler for that campaign.
        Dim oDownload As HttpResponseMessage = PostBack(sUrl, "ddlCampaigns", "Camp-Autumn", "cmdDownloadCampaign", "Download campaign")
        Assert.Equal("attachment; filename=""Camp-Autumn.txt""", String.Join("", oDownload.Content.Headers.GetValues("Content-Disposition")))
        Assert.Equal(File.ReadAllText(Path.Combine(sCampaigns, "Camp-Autumn.txt")), Text(oDownload))
        ' No process of this machine keeps the downloaded file open.
        Dim oHandles As Process = Process.Start(New ProcessStartInfo("bash", "-c ""find /proc/[0-9]*/fd -lname '*/Camp-Autumn.txt' 2>/dev/null | wc -l""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.Equal("0", oHandles.StandardOutput.ReadToEnd().Trim())

        ' Spring is still there, so after Autumn is cleared the results panel must still render.
        sPage = Text(PostBack(sUrl, "ddlCampaigns", "Camp-Autumn", "cmdClearCampaign", "Clear campaign"))
        Assert.False(File.Exists(Path.Combine(sCampaigns, "Camp-Autumn.txt")))
        Assert.DoesNotContain(">Camp-Autumn<", sPage)
        Assert.Contains("id=""pnlResultsPanel""", sPage)

        ' Clearing the last campaign removes the results panel and disables the download button.
        sPage = Text(PostBack(sUrl, "ddlCampaigns", "Camp-Spring", "cmdClearCampaign", "Clear campaign"))
        Assert.False(File.Exists(Path.Combine(sCampaigns, "Camp-Spring.txt")))
        Assert.DoesNotContain("id=""pnlResultsPanel""", sPage)
        Assert.Matches("name=""cmdDownloadCampaign""[^>]*disabled=""disabled""", sPage)
    End Sub

    <Fact>
    Public Sub ShowChartCountsTheLatestResultOfEachAddress()
        ' a has 1 and then 5, and only its later 5 counts. So codes 1 (b, c) and 5 (a, d) each
        ' have two addresses. Of the single 10 (e) and 7 (f), only one is shown, under DNS failed.
        ' Server not contactable stays empty.
        WriteCampaign(Path.Combine(sCampaigns, "Camp-Chart.txt"), "a@f.test:1", "b@f.test:1", "c@f.test:1", "a@f.test:5", "d@f.test:5", "e@f.test:10", "f@f.test:7")
        Dim sPage As String = oClient.Get(PageUrl("ShowChart.aspx?Campaign=Camp-Chart"))
        ' Group 1 is the number drawn in a column, or empty where the column holds only &nbsp;.
        ' The array therefore keeps one item per column.
        Dim oValues = Regex.Matches(sPage, "class=""GraphColumn""[^>]*>(?:<CENTER><DIV[^>]*>(\d+)</DIV></CENTER>|&nbsp;)</TD>").Cast(Of Match).Select(Function(o) o.Groups(1).Value)
        Dim oLabels = Regex.Matches(sPage, "class=""DataLabel""[^>]*><CENTER>([^<]*)</CENTER>").Cast(Of Match).Select(Function(o) o.Groups(1).Value)
        Assert.Equal({"2", "2", "1", ""}, oValues.ToArray())
        Assert.Equal({"Success", "Recipient failed", "DNS failed", "Server not contactable"}, oLabels.ToArray())
    End Sub

    <Fact>
    Public Sub ShowChartDrawsNothingOutsideTheCampaignFolder()
        ' The file is written one level above Campaigns. The query names it as "..\Camp-Outside",
        ' with %5C being the backslash, and no GraphColumn means the page drew nothing for that
        ' path.
        WriteCampaign(Path.Combine(sCampaigns, "..", "Camp-Outside.txt"), "a@f.test:1")
        Dim sPage As String = oClient.Get(PageUrl("ShowChart.aspx?Campaign=..%5CCamp-Outside"))
        Assert.DoesNotContain("GraphColumn", sPage)
    End Sub

    <Theory>
    <InlineData(0, "a@f.test b@f.test c@f.test d@f.test")>
    <InlineData(1, "b@f.test")>
    <InlineData(2, "a@f.test")>
    <InlineData(4, "")>
    <InlineData(5, "d@f.test")>
    Public Sub ShowDistributionShowsTheLatestResultsOfTheTable(ByVal iTable As Integer, ByVal sAddresses As String)
        ' The latest results are a 5, b 1, c 10 and d 99. Table 0 lists all four, 1 lists b, 2
        ' lists a, 5 lists d, and 4 lists none; c shows only in table 0.
        WriteCampaign(Path.Combine(sCampaigns, "Camp-Table.txt"), "a@f.test:1", "b@f.test:1", "a@f.test:5", "c@f.test:10", "d@f.test:99")
        Dim sPage As String = oClient.Get(PageUrl("ShowDistribution.aspx?Campaign=Camp-Table&Table=" & iTable))
        ' The addresses are sorted so the check does not depend on the page's row order. [^<@]
        ' keeps the match inside a single cell.
        Dim oFound = Regex.Matches(sPage, "<td>([^<@]+@f\.test)</td>").Cast(Of Match).Select(Function(o) o.Groups(1).Value).OrderBy(Function(s) s)
        Assert.Equal(sAddresses, String.Join(" ", oFound))
        ' An empty table shows the grid's empty text instead of rows.
        If sAddresses = "" Then Assert.Contains("No items to display", sPage)
    End Sub

    <Fact>
    Public Sub ShowDistributionRemovesTheSelectedMembers()
        ' c has a result but no ListMembers row. The page is expected to show it as Unsubscribed.
        WriteCampaign(Path.Combine(sCampaigns, "Camp-News.txt"), "a@f.test:1", "b@f.test:5", "c@f.test:1")
        oSite.AddRows("Lists", asLists, {"CylaTia", "Camp-News", "", "1", "0", "", "0"})
        oSite.AddRows("ListMembers", asMembers, {"CylaTia", "Camp-News", "a@f.test", "0", "1"}, {"CylaTia", "Camp-News", "b@f.test", "0", "1"})
        Dim sUrl As String = PageUrl("ShowDistribution.aspx?Campaign=Camp-News&Table=0")
        Dim sPage As String = oClient.Get(sUrl)
        Assert.Contains("<td>a@f.test</td><td>Success</td><td>Subscribed</td>", sPage)
        Assert.Contains("<td>c@f.test</td><td>Success</td><td>Unsubscribed</td>", sPage)
        Assert.DoesNotContain("id=""lblMessage""", sPage)
        ' Takes the checkbox name from b's row, because the page generates the names.
        Dim sBox As String = Regex.Match(sPage, "name=""([^""]+)"" /></td><td>b@f\.test<").Groups(1).Value

        ' "on" is what a browser posts for a ticked checkbox that has no value attribute.
        sPage = Text(PostBack(sUrl, sBox, "on", "cmdRemoveAll", "Remove selected"))
        Assert.Contains("<span id=""lblMessage"">The selected members were removed from the list.</span>", sPage)
        ' b keeps its row because the result comes from the campaign file. Only its list state
        ' changes, and a is untouched.
        sPage = oClient.Get(sUrl)
        Assert.Contains("<td>b@f.test</td><td>Recipient failed</td><td>Unsubscribed</td>", sPage)
        Assert.Contains("<td>a@f.test</td><td>Success</td><td>Subscribed</td>", sPage)
    End Sub

    <Fact>
    Public Sub ShowDistributionOfAListInSubscriptionMode4ShowsNoStateAndNoRemove()
        WriteCampaign(Path.Combine(sCampaigns, "Camp-Db.txt"), "a@f.test:1")
        ' The last value sets SubScriptionMode to 4. For such a list the state column shows "-"
        ' and Remove is disabled.
        oSite.AddRows("Lists", asLists, {"CylaTia", "Camp-Db", "", "1", "0", "", "4"})
        oSite.AddRows("ListMembers", asMembers, {"CylaTia", "Camp-Db", "a@f.test", "0", "1"})
        Dim sPage As String = oClient.Get(PageUrl("ShowDistribution.aspx?Campaign=Camp-Db&Table=0"))
        Assert.Contains("<td>a@f.test</td><td>Success</td><td>-</td>", sPage)
        Assert.Matches("name=""cmdRemoveAll""[^>]*disabled=""disabled""", sPage)
    End Sub

    <Fact>
    Public Sub CampaignsAreAddedRenamedAndDeleted()
        Ok(oClient.Command("ADD-CAMPAIGN", "Name", "Camp-Ads"))
        ' The duplicate is refused in lower case, so campaign names are compared without regard to
        ' case.
        Assert.Contains("<ERROR_DESCRIPTION>A campaign of this name already exists.</ERROR_DESCRIPTION>", oClient.Command("ADD-CAMPAIGN", "Name", "camp-ads"))
        Ok(oClient.Command("EDIT-CAMPAIGN", "Name", "Camp-Ads", "NewName", "Camp-Promo"))
        Dim sList As String = oClient.Command("LIST-CAMPAIGNS")
        Assert.Contains("<ELEMENT ID=""Camp-Promo"">", sList)
        Assert.DoesNotContain("Camp-Ads", sList)
        Ok(oClient.Command("DELETE-CAMPAIGN", "Name", "Camp-Promo"))
        Assert.DoesNotContain("Camp-Promo", oClient.Command("LIST-CAMPAIGNS"))
        ' Deleting the same name a second time gives the not-exists error instead of success.
        Assert.Contains("<ERROR_DESCRIPTION>The campaign does not exist.</ERROR_DESCRIPTION>", oClient.Command("DELETE-CAMPAIGN", "Name", "Camp-Promo"))
    End Sub

    <Fact>
    Public Sub BannersKeepTheirOrderAndDetails()
        oClient.Command("ADD-CAMPAIGN", "Name", "Camp-Banners")
        For Each sBanner As String In {"One", "Two", "Three"}
            Ok(oClient.Command("ADD-BANNER", "Campaign", "Camp-Banners", "Name", sBanner))
        Next
        ' The order is One, Two, Three. Promoting Three moves it up one place, giving One, Three,
        ' Two.
        Ok(oClient.Command("PROMOTE-BANNER", "Campaign", "Camp-Banners", "Name", "Three"))
        ' Two is already last, so demoting it returns 1.
        Assert.Contains("<RETURN_VALUE>1</RETURN_VALUE>", oClient.Command("DEMOTE-BANNER", "Campaign", "Camp-Banners", "Name", "Two"))
        ' Demoting One gives Three, One, Two. Deleting Three later leaves One, Deux, as the list
        ' check expects.
        Ok(oClient.Command("DEMOTE-BANNER", "Campaign", "Camp-Banners", "Name", "One"))
        ' EDIT-BANNER finds the banner by its Banner argument and renames it through NewName.
        Ok(oClient.Command("EDIT-BANNER", "Campaign", "Camp-Banners", "Banner", "Two", "NewName", "Deux", "Image", "/ads/2.png", "Link", "http://f.test/", "Target", "_blank", "Duration", "30"))
        ' Only Duration is sent here. The GET-BANNER check shows the image, link and target set
        ' above are kept.
        Ok(oClient.Command("EDIT-BANNER", "Campaign", "Camp-Banners", "Banner", "Deux", "Duration", "45"))
        Assert.Contains("<NAME>Deux</NAME>" & vbCrLf & "<IMG>/ads/2.png</IMG>" & vbCrLf & "<HREF>http://f.test/</HREF>" & vbCrLf & "<TARGET>_blank</TARGET>" & vbCrLf & "<DURATION>45</DURATION>", oClient.Command("GET-BANNER", "Campaign", "Camp-Banners", "Banner", "Deux"))
        Ok(oClient.Command("DELETE-BANNER", "Campaign", "Camp-Banners", "Name", "Three"))
        Dim sList As String = oClient.Command("LIST-BANNERS", "Campaign", "Camp-Banners")
        Assert.Equal({"One", "Deux"}, Regex.Matches(sList, "<ELEMENT ID=""([^""]+)""").Cast(Of Match).Select(Function(o) o.Groups(1).Value).ToArray())
        ' A deleted banner gives the not-exists error from GET-BANNER.
        Assert.Contains("<ERROR_DESCRIPTION>The banner does not exist.</ERROR_DESCRIPTION>", oClient.Command("GET-BANNER", "Campaign", "Camp-Banners", "Banner", "Three"))
    End Sub
End Class
