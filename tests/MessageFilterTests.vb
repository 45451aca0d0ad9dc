Imports Newtonsoft.Json.Linq

''' <summary>The filter list page and the filter, action, rule and script commands.</summary>
<Collection("Site")>
Public Class MessageFilterTests
    ''' <summary>
    ''' Shared fixture of the "Site" collection. The tests use it for its DataFolder, where they
    ''' read the stored filter tables and script files directly to check what a command really
    ''' saved.
    ''' </summary>
    Private ReadOnly oSite As SiteFixture
    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own client, logged in by
    ''' the constructor before the test body runs.
    ''' </summary>
    Private ReadOnly oClient As SiteClient

    Public Sub New(ByVal oSite As SiteFixture)
        Me.oSite = oSite
        oClient = oSite.NewClient()
        ' Login() with no arguments is the session every command here runs under.
        ' AdminWhoIsNotSysadminChangesNoScriptOrRule relies on it to set up the state that a
        ' weaker admin must then fail to change.
        oClient.Login()
    End Sub

    Private Function Rows(ByVal sPostoffice As String) As JArray
        ' Parses the LIST-FILTERS JSON answer and returns its "rows" array in list order. Callers
        ' index it by position, such as Last() or (0), so the server's ordering of the rows
        ' matters.
        Return JObject.Parse(oClient.Command("LIST-FILTERS", "Postoffice", sPostoffice))("rows")
    End Function

    Private Function Names(ByVal sPostoffice As String) As String
        ' Joins the rows as "Description/Status" pairs separated by commas. For example, three
        ' filters where the second is off give "Renamed/1,Second/0,Third/1", which lets one
        ' assertion check both the order and the states.
        Return String.Join(",", Rows(sPostoffice).Select(Function(r) r("Description").ToString() & "/" & r("Status").ToString()))
    End Function

    ''' <summary>Adds a filter to a new postoffice of this test; answers its LIST-FILTERS row.</summary>
    Private Function AddFilter(ByVal sPostoffice As String, ByVal sName As String) As JObject
        ' A return value of "0" is success. The new filter is taken to be the last row, so this
        ' relies on ADD-FILTER appending to the end of the postoffice's list; the row carries the
        ' FilterEntryID, ActionId and CriteriaId that later commands need.
        Assert.Equal("0", SiteClient.ReturnValue(oClient.Command("ADD-FILTER", "Postoffice", sPostoffice, "FilterName", sName, "FilterStatus", "on")))
        Return Rows(sPostoffice).Last()
    End Function


    ''' <summary>The Details of the rows of a filter table whose sColumn is sId, in their order.</summary>
    Private Function Details(ByVal sTable As String, ByVal sColumn As String, ByVal sId As String) As String
        Dim oTable As New DataTable()
        ' Reads the table's XML file from the site's data folder rather than asking the server, so
        ' the result shows what was actually persisted.
        oTable.ReadXml(Path.Combine(oSite.DataFolder, sTable & ".xml"))
        ' Keeps only the rows whose sColumn matches sId, sorted by Position, and joins their
        ' Details. For example, three tasks give
        ' "TaskType=B,TaskType=C,TaskType=MOVE&Folder=Junk".
        Return String.Join(",", oTable.Select(sColumn & "='" & sId & "'", "Position").Select(Function(r) r("Details").ToString()))
    End Function

    Private Function PostCommand(ByVal sCommand As String, ByVal asQuery() As String, ByVal ParamArray asForm() As String) As String
        ' The asQuery pairs go into the command URL, while the asForm pairs are posted as the
        ' body. Only the answer's return value is kept.
        Return SiteClient.ReturnValue(oClient.Post(oClient.CommandUrl(sCommand, asQuery), asForm))
    End Function

    <Fact>
    Public Sub FilterSettingsListsThePostofficesFilters()
        ' The name contains "</script>" to check how the page embeds filter data inside its
        ' script.
        AddFilter("Filter-Page", "Junk </script>")
        Dim sPage As String = oClient.Get("FilterSettings.aspx?PostOffice=Filter-Page&Mailbox=&ME_VALIDATIONTOKEN=" & oClient.Token)
        Assert.Contains("""Description"":""Junk \u003c/script\u003e""", sPage)
        Assert.Contains("""handler"":""doAction_MoveFilterUp""", sPage)
        Assert.Contains("""StateValidation"":""GetAvailableActions""", sPage)
    End Sub

    <Fact>
    Public Sub ListFiltersInAnotherFormatFails()
        ' Any Format other than the default is refused with return value "1".
        Assert.Equal("1", SiteClient.ReturnValue(oClient.Command("LIST-FILTERS", "Postoffice", "CylaTia", "Format", "XML")))
    End Sub

    <Fact>
    Public Sub AddFilterWithABlankNameIsRefused()
        Dim sAnswer As String = oClient.Command("ADD-FILTER", "Postoffice", "Filter-Blank", "FilterName", "")
        ' A blank name is refused, and the empty row list shows that no filter was created.
        Assert.Contains("Filter name cannot be blank", sAnswer)
        Assert.Empty(Rows("Filter-Blank"))
    End Sub

    <Fact>
    Public Sub FilterChangesShowInTheNextList()
        Dim sPo As String = "Filter-List"
        Dim sFirst As String = AddFilter(sPo, "First")("FilterEntryID")
        Dim sSecond As String = AddFilter(sPo, "Second")("FilterEntryID")
        AddFilter(sPo, "Third")
        ' The next two commands run without checking their return values. The following Names
        ' assertion checks their combined effect: First is renamed and Second is switched off.
        oClient.Command("RENAME-FILTER", "Postoffice", sPo, "FilterEntryID", sFirst, "FilterName", "Renamed")
        oClient.Command("SET-STATE", "Postoffice", sPo, "Target", "filter", "State", "0", "FilterEntryId", sSecond)
        Assert.Equal("Renamed/1,Second/0,Third/1", Names(sPo))
        ' Pos is zero-based. Moving the first of three filters to Pos 2 puts it last, so
        ' "Renamed/1,Second/0,Third/1" becomes "Second/0,Third/1,Renamed/1".
        Assert.Equal("0", SiteClient.ReturnValue(oClient.Command("SET-FILTER-POS", "Postoffice", sPo, "FilterEntryID", sFirst, "Pos", "2")))
        Assert.Equal("Second/0,Third/1,Renamed/1", Names(sPo))
        ' After the delete, the remaining two filters keep their relative order.
        oClient.Command("DELETE-FILTER", "Postoffice", sPo, "FilterEntryID", sSecond)
        Assert.Equal("Third/1,Renamed/1", Names(sPo))
    End Sub

    <Theory>
    <InlineData("RENAME-FILTER")>
    <InlineData("DELETE-FILTER")>
    <InlineData("SET-FILTER-POS")>
    Public Sub UnknownFilterFails(ByVal sCommand As String)
        AddFilter("Filter-Unknown", "Kept")
        ' Every case passes all three parameters; each command reads only the ones it needs. The
        ' unknown FilterEntryID must make each command answer "1".
        Assert.Equal("1", SiteClient.ReturnValue(oClient.Command(sCommand, "Postoffice", "Filter-Unknown", "FilterEntryID", "nosuchfilter", "FilterName", "X", "Pos", "0")))
        ' The theory cases share this postoffice, so each case adds another "Kept" filter. The
        ' last row must still read "Kept", showing that the failed command neither renamed nor
        ' removed it.
        Assert.Equal("Kept", Rows("Filter-Unknown").Last()("Description").ToString())
    End Sub

    <Fact>
    Public Sub FilterActionsAreAddedEditedMovedAndDeleted()
        Dim sPo As String = "Filter-Tasks"
        Dim sActionId As String = AddFilter(sPo, "Tasks")("ActionId")
        ' The query names the action, and each task's own fields are posted as the form. The
        ' server stores those fields in the task's Details as "name=value&...".
        Dim asQuery() As String = {"Postoffice", sPo, "ActionId", sActionId}
        For Each sTask As String In New String() {"A", "B", "C"}
            Assert.Equal("0", PostCommand("ADD-FILTER-ACTION", asQuery, "TaskType", sTask))
        Next
        ' An unknown ActionId is refused, and no task is added for it.
        Assert.Equal("1", PostCommand("ADD-FILTER-ACTION", {"Postoffice", sPo, "ActionId", "nosuchaction"}, "TaskType", "X"))
        Dim oTable As New DataTable()
        oTable.ReadXml(Path.Combine(oSite.DataFolder, "FilterTasks.xml"))
        ' Task IDs are not answered by the command, so the ID of task A is found in
        ' FilterTasks.xml by its stored Details.
        Dim sTaskA As String = oTable.Select("ActionId='" & sActionId & "' AND Details='TaskType=A'")(0)("TaskId")
        ' Editing replaces the task's Details entirely, from "TaskType=A" to
        ' "TaskType=MOVE&Folder=Junk", while the task keeps its TaskId.
        Assert.Equal("0", PostCommand("EDIT-FILTER-ACTION", asQuery.Concat({"TaskId", sTaskA}).ToArray(), "TaskType", "MOVE", "Folder", "Junk"))
        Assert.Equal("1", PostCommand("EDIT-FILTER-ACTION", asQuery.Concat({"TaskId", "nosuchtask"}).ToArray(), "TaskType", "X"))
        ' Pos is zero-based: Pos 2 moves task A from first to third place among the three tasks.
        Assert.Equal("0", SiteClient.ReturnValue(oClient.Command("SET-TASK-POS", asQuery.Concat({"TaskId", sTaskA, "Pos", "2"}).ToArray())))
        Assert.Equal("TaskType=B,TaskType=C,TaskType=MOVE&Folder=Junk", Details("FilterTasks", "ActionId", sActionId))
        ' RelPos moves the task relative to where it is now: -1 takes it from third to second
        ' place.
        oClient.Command("SET-TASK-POS", asQuery.Concat({"TaskId", sTaskA, "RelPos", "-1"}).ToArray())
        Assert.Equal("TaskType=B,TaskType=MOVE&Folder=Junk,TaskType=C", Details("FilterTasks", "ActionId", sActionId))
        ' The deleted task drops out, and the other two keep their order.
        oClient.Command("DELETE-FILTER-ACTION", asQuery.Concat({"TaskId", sTaskA}).ToArray())
        Assert.Equal("TaskType=B,TaskType=C", Details("FilterTasks", "ActionId", sActionId))
    End Sub

    <Fact>
    Public Sub FilterRulesAreAddedAndEdited()
        Dim sPo As String = "Filter-Rules"
        Dim sCriteriaId As String = AddFilter(sPo, "Rules")("CriteriaId")
        ' An empty RuleId makes EDIT-FILTER-RULE add a new rule under the criteria.
        Assert.Equal("0", PostCommand("EDIT-FILTER-RULE", {"Postoffice", sPo, "CriteriaId", sCriteriaId, "RuleId", ""}, "Field", "Subject", "Value", "sale"))
        Dim oTable As New DataTable()
        oTable.ReadXml(Path.Combine(oSite.DataFolder, "FilterRules.xml"))
        Dim sRuleId As String = oTable.Select("CriteriaId='" & sCriteriaId & "'")(0)("RuleId")
        ' A known RuleId edits that rule in place. The single Details entry checked below shows
        ' that no second rule was added.
        Assert.Equal("0", PostCommand("EDIT-FILTER-RULE", {"Postoffice", sPo, "CriteriaId", sCriteriaId, "RuleId", sRuleId}, "Field", "From", "Value", "a@b"))
        ' An unknown RuleId is refused and leaves the stored rule as it was.
        Assert.Equal("1", PostCommand("EDIT-FILTER-RULE", {"Postoffice", sPo, "CriteriaId", sCriteriaId, "RuleId", "nosuchrule"}, "Field", "To"))
        ' Form values are stored URL-encoded, so "a@b" is saved as "a%40b".
        Assert.Equal("Field=From&Value=a%40b", Details("FilterRules", "CriteriaId", sCriteriaId))
    End Sub

    <Fact>
    Public Sub FilterScriptIsStoredAndSwitchedOn()
        Dim sPo As String = "Filter-Script"
        Dim sCriteriaId As String = AddFilter(sPo, "Scripted")("CriteriaId")
        ' The script text goes to Config/Filters/<postoffice>/<CriteriaId>.txt under the data
        ' folder, which the next line reads back.
        PostCommand("SAVE-FILTER-SCRIPT", {"Postoffice", sPo, "CriteriaId", sCriteriaId}, "filterCriteriaScript", "return true")
        Assert.Equal("return true", File.ReadAllText(Path.Combine(oSite.DataFolder, "Config", "Filters", sPo, sCriteriaId & ".txt")))
        ' These two commands switch the filter's FilterType between "Scripted" and "Standard". Row
        ' 0 is the only filter this test adds to the postoffice.
        oClient.Command("SAVE-FILTER-SCRIPTED", "Postoffice", sPo, "CriteriaId", sCriteriaId)
        Assert.Equal("Scripted", Rows(sPo)(0)("FilterType").ToString())
        oClient.Command("SAVE-FILTER-STANDARD", "Postoffice", sPo, "CriteriaId", sCriteriaId)
        Assert.Equal("Standard", Rows(sPo)(0)("FilterType").ToString())
    End Sub

    <Fact>
    Public Sub AdminWhoIsNotSysadminChangesNoScriptOrRule()
        Dim sPo As String = "Filter-Admin"
        Dim sCriteriaId As String = AddFilter(sPo, "Guarded")("CriteriaId")
        ' The logged-in client first stores a rule with Details "Field=Subject". The checks at the
        ' end use it to show that the ADMIN login changed nothing.
        Assert.Equal("0", PostCommand("EDIT-FILTER-RULE", {"Postoffice", sPo, "CriteriaId", sCriteriaId, "RuleId", ""}, "Field", "Subject"))
        ' The new login has the ADMIN role in CylaTia. Each of its three commands below must
        ' answer "1".
        oSite.AddLogin("CylaTia", "gadmin", "gpass", "ADMIN")
        Dim oAdmin As SiteClient = oSite.NewClient()
        oAdmin.Login("gadmin@CylaTia", "gpass")
        Dim asQuery() As String = {"Postoffice", sPo, "CriteriaId", sCriteriaId, "RuleId", ""}
        Assert.Equal("1", SiteClient.ReturnValue(oAdmin.Post(oAdmin.CommandUrl("SAVE-FILTER-SCRIPT", asQuery), "filterCriteriaScript", "return true")))
        Assert.Equal("1", SiteClient.ReturnValue(oAdmin.Command("SAVE-FILTER-SCRIPTED", asQuery)))
        Assert.Equal("1", SiteClient.ReturnValue(oAdmin.Post(oAdmin.CommandUrl("EDIT-FILTER-RULE", asQuery), "Field", "From")))
        ' No script file was written, the type is still Standard, and the rule still has its first
        ' Details.
        Assert.False(File.Exists(Path.Combine(oSite.DataFolder, "Config", "Filters", sPo, sCriteriaId & ".txt")))
        Assert.Equal("Standard", Rows(sPo)(0)("FilterType").ToString())
        Assert.Equal("Field=Subject", Details("FilterRules", "CriteriaId", sCriteriaId))
    End Sub

    ''' <summary>
    ''' Errors in a script carry its 1-based line number, except "IF without ENDIF", which is only
    ''' found at the end of the script. A script with nothing but a comment counts as empty.
    ''' </summary>
    <Theory>
    <InlineData("if (header(""Subject"") contains "":)"")\n  return true\nelse\n  return false\nendif", "Script Enumeration Successful")>
    <InlineData("# comment only", "The script is empty")>
    <InlineData("if (a\nendif", "Line 1: '(' without ')'")>
    <InlineData("return a)", "Line 1: ')' without '('")>
    <InlineData("if ""a\nendif", "Line 1: unbalanced quotes")>
    <InlineData("goto x", "Line 1: unknown keyword 'goto'")>
    <InlineData("return true\nendif", "Line 2: ENDIF without IF")>
    <InlineData("if\nendif", "Line 1: IF needs a condition")>
    <InlineData("if a\nelse b\nendif", "Line 2: ELSE takes nothing after it")>
    <InlineData("if a\nreturn true", "IF without ENDIF")>
    Public Sub CheckFilterScript(ByVal sScript As String, ByVal sDescription As String)
        ' InlineData strings hold a literal backslash-n, because VB has no escape sequences, so it
        ' is turned into a real line feed before posting.
        Dim sAnswer As String = oClient.Post(oClient.CommandUrl("CHECK-FILTER-SCRIPT"), "filterCriteriaScript", sScript.Replace("\n", vbLf))
        Assert.Contains(sDescription, XElement.Parse(sAnswer).Element("ERROR_DESCRIPTION").Value)
        ' Only the success text begins with "Script", so "0" is expected for that case and "1" for
        ' every error. "The script is empty" begins with "The" and so expects "1".
        Assert.Equal(IIf(sDescription.StartsWith("Script"), "0", "1"), SiteClient.ReturnValue(sAnswer))
    End Sub
End Class
