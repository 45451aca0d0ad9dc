' Replacement of the server's message filters: filters, their actions (tasks), criteria (rules) and scripts.
' A postoffice's (or mailbox's) filters are rows of the table Filters, in Position order; each filter
' has one action list (ActionId) whose tasks are rows of FilterTasks, and one criteria (CriteriaId)
' whose rules are rows of FilterRules, or, when Scripted is 1, the script file that GetScriptPath names
' (Config Directory\Filters\<postoffice>\<CriteriaId>.txt). A task's or rule's fields are the posted
' form's own fields, kept URL-encoded in Details. All IDs are new GUIDs.
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions

Namespace CylaTia.Administration
    Public Class Filter
        Friend Shared Function LoadFilters() As DataTable
            Return DataStore.LoadTable("Filters", "FilterEntryID", "Postoffice", "Mailbox", "Name", "Status", "Position", "ActionId", "CriteriaId", "Scripted")
        End Function

        ''' <summary>The filter whose sColumn is sId, in the postoffice and (unless sMailbox is Nothing) the mailbox.</summary>
        Friend Shared Function FindFilter(ByVal oTable As DataTable, ByVal sColumn As String, ByVal sId As String, ByVal sPostoffice As String, ByVal sMailbox As String) As DataRow
            For Each oRow As DataRow In oTable.Rows
                If oRow(sColumn) = sId & "" And LCase(oRow("Postoffice")) = LCase(sPostoffice & "") And (sMailbox Is Nothing OrElse LCase(oRow("Mailbox")) = LCase(sMailbox)) Then Return oRow
            Next
            Return Nothing
        End Function

        ''' <summary>The row of a task or rule table whose sListColumn is sListId and sItemColumn is sItemId.</summary>
        Friend Shared Function FindItem(ByVal oTable As DataTable, ByVal sListColumn As String, ByVal sListId As String, ByVal sItemColumn As String, ByVal sItemId As String) As DataRow
            Return oTable.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) r(sListColumn) = sListId And r(sItemColumn) = sItemId)
        End Function

        ''' <summary>The rows that oMatch picks, in Position order.</summary>
        Friend Shared Function Ordered(ByVal oTable As DataTable, ByVal oMatch As Func(Of DataRow, Boolean)) As List(Of DataRow)
            Return oTable.Rows.Cast(Of DataRow)().Where(oMatch).OrderBy(Function(r) CInt(r("Position"))).ToList()
        End Function

        Friend Shared Function NextPosition(ByVal oRows As List(Of DataRow)) As String
            Return CStr(oRows.Select(Function(r) CInt(r("Position")) + 1).DefaultIfEmpty(0).Max())
        End Function

        ''' <summary>Puts oRow at index iPos of its list (kept inside the list) and numbers the list again.</summary>
        Friend Shared Sub MoveTo(ByVal oRows As List(Of DataRow), ByVal oRow As DataRow, ByVal iPos As Integer)
            oRows.Remove(oRow)
            oRows.Insert(Math.Max(0, Math.Min(iPos, oRows.Count)), oRow)
            For i As Integer = 0 To oRows.Count - 1
                oRows(i)("Position") = CStr(i)
            Next
        End Sub

        Friend Shared Function Siblings(ByVal oTable As DataTable, ByVal oFilter As DataRow) As List(Of DataRow)
            Return Ordered(oTable, Function(r) LCase(r("Postoffice")) = LCase(oFilter("Postoffice")) And LCase(r("Mailbox")) = LCase(oFilter("Mailbox")))
        End Function

        ''' <summary>The posted form's own fields (not the command's), URL-encoded; "" when there are none.</summary>
        Friend Shared Function FormDetails(ByVal oForm As NameValueCollection) As String
            Dim asCommandFields() As String = {"cmd", "me_validationtoken", "actionid", "taskid", "criteriaid", "ruleid", "postoffice", "mailbox"}
            Dim sDetails As String = ""
            For Each sKey As String In oForm.AllKeys
                If sKey IsNot Nothing AndAlso Not asCommandFields.Contains(LCase(sKey)) Then
                    sDetails &= IIf(sDetails = "", "", "&") & HttpUtility.UrlEncode(sKey) & "=" & HttpUtility.UrlEncode(oForm(sKey))
                End If
            Next
            Return sDetails
        End Function

        Public Shared Function CreateFilter(ByVal sName As String, ByVal iStatus As Integer, ByVal sType As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sReserved1 As String, ByVal sReserved2 As String, ByVal oReserved As Object) As Long
            If String.IsNullOrEmpty(sName) Or String.IsNullOrEmpty(sPostoffice) Then Return 0
            Dim oTable As DataTable = LoadFilters()
            Dim sPosition As String = NextPosition(Ordered(oTable, Function(r) LCase(r("Postoffice")) = LCase(sPostoffice) And LCase(r("Mailbox")) = LCase(sMailbox & "")))
            oTable.Rows.Add(Guid.NewGuid().ToString("N"), sPostoffice, sMailbox & "", sName, IIf(iStatus <> 0, "1", "0"), sPosition, Guid.NewGuid().ToString("N"), Guid.NewGuid().ToString("N"), "0")
            DataStore.SaveTable(oTable)
            Return 1
        End Function

        ''' <summary>Sets one column of the filter; 1 when the filter exists.</summary>
        Private Shared Function SetFilterValue(ByVal sColumn As String, ByVal sIdColumn As String, ByVal sId As String, ByVal sValue As String, ByVal sPostoffice As String, ByVal sMailbox As String) As Long
            Dim oTable As DataTable = LoadFilters()
            Dim oFilter As DataRow = FindFilter(oTable, sIdColumn, sId, sPostoffice, sMailbox)
            If oFilter Is Nothing Then Return 0
            oFilter(sColumn) = sValue
            DataStore.SaveTable(oTable)
            Return 1
        End Function

        Public Shared Function SetFilterName(ByVal sFilterId As String, ByVal sName As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Long
            Return SetFilterValue("Name", "FilterEntryID", sFilterId, sName, sPostoffice, sMailbox & "")
        End Function

        Public Shared Function SetFilterState(ByVal sFilterId As String, ByVal iState As Integer, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Long
            Return SetFilterValue("Status", "FilterEntryID", sFilterId, IIf(iState <> 0, "1", "0"), sPostoffice, sMailbox & "")
        End Function

        ''' <summary>Removes the filter with its tasks, rules and script.</summary>
        Public Shared Function RemoveFilter(ByVal sFilterId As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Long
            Dim oTable As DataTable = LoadFilters()
            Dim oFilter As DataRow = FindFilter(oTable, "FilterEntryID", sFilterId, sPostoffice, sMailbox & "")
            If oFilter Is Nothing Then Return 0
            Dim sScriptFile As String = GetScriptPath(oFilter("CriteriaId"), sPostoffice, False)
            If File.Exists(sScriptFile) Then File.Delete(sScriptFile)
            ' The first column of each item table is the filter column that names its list (ActionId, CriteriaId).
            For Each oItems As DataTable In New DataTable() {Task.LoadTasks(), Criteria.LoadRules()}
                Dim sListColumn As String = oItems.Columns(0).ColumnName
                For Each oRow As DataRow In oItems.Select().Where(Function(r) r(sListColumn) = oFilter(sListColumn))
                    oItems.Rows.Remove(oRow)
                Next
                DataStore.SaveTable(oItems)
            Next
            oTable.Rows.Remove(oFilter)
            DataStore.SaveTable(oTable)
            Return 1
        End Function

        ''' <summary>Puts the filter at index sPos (0 = first) of its postoffice's (or mailbox's) list.</summary>
        Public Shared Function ChangeFilterOrder(ByVal sFilterId As String, ByVal sPos As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Boolean
            Dim iPos As Integer
            Dim oTable As DataTable = LoadFilters()
            Dim oFilter As DataRow = FindFilter(oTable, "FilterEntryID", sFilterId, sPostoffice, sMailbox & "")
            If oFilter Is Nothing Or Not Integer.TryParse(sPos, iPos) Then Return False
            MoveTo(Siblings(oTable, oFilter), oFilter, iPos)
            DataStore.SaveTable(oTable)
            Return True
        End Function

        Public Shared Function DeleteTask(ByVal sActionId As String, ByVal sTaskId As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Long
            If FindFilter(LoadFilters(), "ActionId", sActionId, sPostoffice, sMailbox & "") Is Nothing Then Return 0
            Dim oTasks As DataTable = Task.LoadTasks()
            Dim oTask As DataRow = FindItem(oTasks, "ActionId", sActionId, "TaskId", sTaskId)
            If oTask Is Nothing Then Return 0
            oTasks.Rows.Remove(oTask)
            DataStore.SaveTable(oTasks)
            Return 1
        End Function

        ''' <summary>The criteria's script file; "" when no filter of the postoffice has that criteria.</summary>
        Public Shared Function GetScriptPath(ByVal sCriteriaId As String, ByVal sPostoffice As String, ByVal bFlag As Boolean) As String
            Dim oFilter As DataRow = FindFilter(LoadFilters(), "CriteriaId", sCriteriaId, sPostoffice, Nothing)
            If oFilter Is Nothing Then Return ""
            Return Path.Combine(modConfig.GetMailConfigDirectory(""), "Filters", oFilter("Postoffice"), oFilter("CriteriaId") & ".txt")
        End Function

        Public Shared Sub SaveScriptContents(ByVal sScriptFile As String, ByVal sContents As String)
            If String.IsNullOrEmpty(sScriptFile) Then Return
            System.IO.Directory.CreateDirectory(Path.GetDirectoryName(sScriptFile))
            File.WriteAllText(sScriptFile, sContents & "")
        End Sub

        ''' <summary>The criteria uses its script (FilterType Scripted); 1 when the criteria exists.</summary>
        Public Shared Function ActivateScript(ByVal sCriteriaId As String, ByVal bFlag As Boolean, ByVal sPostoffice As String) As Long
            Return SetFilterValue("Scripted", "CriteriaId", sCriteriaId, "1", sPostoffice, Nothing)
        End Function

        ''' <summary>The criteria uses its rules (FilterType Standard); 1 when the criteria exists.</summary>
        Public Shared Function DeActivateScript(ByVal sCriteriaId As String, ByVal bFlag As Boolean, ByVal sPostoffice As String) As Long
            Return SetFilterValue("Scripted", "CriteriaId", sCriteriaId, "0", sPostoffice, Nothing)
        End Function

        ''' <summary>
        ''' The plain syntax check of a criteria script: 1 when it passes, 2 with sError when not.
        ''' Blank lines and lines starting with # are skipped; there must be at least one statement.
        ''' Each line starts with a keyword, in any case: IF or ELSEIF and a condition, ELSE or ENDIF
        ''' alone, or RETURN and an optional value. ELSEIF, ELSE and ENDIF need an open IF, and every
        ''' IF its ENDIF. On each line double quotes pair up, and parentheses outside quotes balance.
        ''' </summary>
        Public Shared Function CheckScriptSyntax(ByVal sContents As String, ByRef sError As String) As Integer
            Dim iOpenIfs As Integer = 0
            Dim iStatements As Integer = 0
            Dim asLines() As String = Split(Replace(sContents & "", vbCr, ""), vbLf)
            For i As Integer = 0 To asLines.Length - 1
                Dim sLine As String = Trim(asLines(i))
                If sLine = "" OrElse sLine.StartsWith("#") Then Continue For
                iStatements += 1
                Dim sKeyword As String = UCase(Regex.Match(sLine, "^[A-Za-z]*").Value)
                Dim sRest As String = Trim(sLine.Substring(sKeyword.Length))
                Dim sProblem As String = ""
                Select Case sKeyword
                    Case "IF", "ELSEIF"
                        If sRest = "" Then sProblem = sKeyword & " needs a condition"
                    Case "ELSE", "ENDIF"
                        If sRest <> "" Then sProblem = sKeyword & " takes nothing after it"
                    Case "RETURN"
                    Case Else
                        sProblem = "unknown keyword '" & Split(sLine, " ")(0) & "'"
                End Select
                If sProblem = "" And sKeyword <> "IF" And sKeyword <> "RETURN" And iOpenIfs = 0 Then sProblem = sKeyword & " without IF"
                If sProblem = "" Then sProblem = CheckBalance(sRest)
                If sProblem <> "" Then
                    sError = "Line " & (i + 1) & ": " & sProblem & ". "
                    Return 2
                End If
                If sKeyword = "IF" Then iOpenIfs += 1
                If sKeyword = "ENDIF" Then iOpenIfs -= 1
            Next
            If iStatements = 0 Then sError = "The script is empty. "
            If iOpenIfs > 0 Then sError = "IF without ENDIF. "
            If iStatements = 0 Or iOpenIfs > 0 Then Return 2
            sError = ""
            Return 1
        End Function

        Private Shared Function CheckBalance(ByVal sText As String) As String
            Dim bInQuotes As Boolean = False
            Dim iDepth As Integer = 0
            For Each sChar As Char In sText
                If sChar = """"c Then bInQuotes = Not bInQuotes
                If Not bInQuotes And sChar = "("c Then iDepth += 1
                If Not bInQuotes And sChar = ")"c Then iDepth -= 1
                If iDepth < 0 Then Return "')' without '('"
            Next
            If bInQuotes Then Return "unbalanced quotes"
            If iDepth > 0 Then Return "'(' without ')'"
            Return ""
        End Function
    End Class

    Public Class Task
        Friend Shared Function LoadTasks() As DataTable
            Return DataStore.LoadTable("FilterTasks", "ActionId", "TaskId", "Position", "Details")
        End Function

        ''' <summary>Adds a task with the posted form's fields at the end of the action list; 1 when added.</summary>
        Public Shared Function AddFilterAction(ByVal oForm As NameValueCollection, ByVal sActionId As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Long
            Dim sDetails As String = Filter.FormDetails(oForm)
            If sDetails = "" Or Filter.FindFilter(Filter.LoadFilters(), "ActionId", sActionId, sPostoffice, sMailbox & "") Is Nothing Then Return 0
            Dim oTasks As DataTable = LoadTasks()
            oTasks.Rows.Add(sActionId, Guid.NewGuid().ToString("N"), Filter.NextPosition(Filter.Ordered(oTasks, Function(r) r("ActionId") = sActionId)), sDetails)
            DataStore.SaveTable(oTasks)
            Return 1
        End Function

        ''' <summary>Replaces the task's fields with the posted form's; 1 when edited.</summary>
        Public Shared Function EditFilterAction(ByVal oForm As NameValueCollection, ByVal sActionId As String, ByVal sTaskId As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Integer
            Dim sDetails As String = Filter.FormDetails(oForm)
            If sDetails = "" Or Filter.FindFilter(Filter.LoadFilters(), "ActionId", sActionId, sPostoffice, sMailbox & "") Is Nothing Then Return 0
            Dim oTasks As DataTable = LoadTasks()
            Dim oTask As DataRow = Filter.FindItem(oTasks, "ActionId", sActionId, "TaskId", sTaskId)
            If oTask Is Nothing Then Return 0
            oTask("Details") = sDetails
            DataStore.SaveTable(oTasks)
            Return 1
        End Function

        ''' <summary>Puts the task at index iPos (0 = first) of its list, or moves it by iPos places when bRelative.</summary>
        Public Shared Function SetTaskPosition(ByVal sActionId As String, ByVal sTaskId As String, ByVal iPos As Integer, ByVal bRelative As Boolean, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Long
            If Filter.FindFilter(Filter.LoadFilters(), "ActionId", sActionId, sPostoffice, sMailbox & "") Is Nothing Then Return 0
            Dim oTasks As DataTable = LoadTasks()
            Dim oTask As DataRow = Filter.FindItem(oTasks, "ActionId", sActionId, "TaskId", sTaskId)
            If oTask Is Nothing Then Return 0
            Dim oList As List(Of DataRow) = Filter.Ordered(oTasks, Function(r) r("ActionId") = sActionId)
            If bRelative Then iPos += oList.IndexOf(oTask)
            Filter.MoveTo(oList, oTask, iPos)
            DataStore.SaveTable(oTasks)
            Return 1
        End Function
    End Class

    Public Class Criteria
        Friend Shared Function LoadRules() As DataTable
            Return DataStore.LoadTable("FilterRules", "CriteriaId", "RuleId", "Position", "Details")
        End Function

        ''' <summary>Sets the rule's fields from the posted form; a blank sRuleId adds a rule. 1 when done.</summary>
        Public Shared Function EditFilterCriteria(ByVal oForm As NameValueCollection, ByVal sCriteriaId As String, ByVal sRuleId As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Long
            Dim sDetails As String = Filter.FormDetails(oForm)
            If sDetails = "" Or Filter.FindFilter(Filter.LoadFilters(), "CriteriaId", sCriteriaId, sPostoffice, sMailbox & "") Is Nothing Then Return 0
            Dim oRules As DataTable = LoadRules()
            If String.IsNullOrEmpty(sRuleId) Then
                oRules.Rows.Add(sCriteriaId, Guid.NewGuid().ToString("N"), Filter.NextPosition(Filter.Ordered(oRules, Function(r) r("CriteriaId") = sCriteriaId)), sDetails)
            Else
                Dim oRule As DataRow = Filter.FindItem(oRules, "CriteriaId", sCriteriaId, "RuleId", sRuleId)
                If oRule Is Nothing Then Return 0
                oRule("Details") = sDetails
            End If
            DataStore.SaveTable(oRules)
            Return 1
        End Function
    End Class
End Namespace
