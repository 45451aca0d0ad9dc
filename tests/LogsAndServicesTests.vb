Imports System.IO.Compression
Imports Newtonsoft.Json.Linq

''' <summary>Family I: logs, monitors, diagnostics, services, message tracking over Logs/SMTP/Activity/yyMMdd.log.</summary>
<Collection("Site")>
Public Class LogsAndServicesTests
    Private ReadOnly oSite As SiteFixture
    Private Const sHeader As String = "#Software: CylaTia SMTP" & vbLf & "#Date: 1999-01-01 00:00:00" & vbLf & "#Fields: time c-ip s-postoffice x-message-id cs-method cs-data" & vbLf
    Private Const sFamILines As String =
        "10:00:01 10.0.0.5 FamI FamI-1 MAIL <ann@fami.test>" & vbLf &
        "10:00:01 10.0.0.5 FamI FamI-1 RCPT <bob@fami.test>" & vbLf &
        "10:00:02 10.0.0.5 FamI FamI-1 DATA 512" & vbLf &
        "10:00:02 127.0.0.1 FamI FamI-1 QUEUE -" & vbLf &
        "10:00:03 127.0.0.1 FamI FamI-1 FORWARD FamI-2" & vbLf
    Private Const sOtherLines As String =
        "10:00:03 127.0.0.1 FamIOther FamI-2 MAIL <bob@fami.test>" & vbLf &
        "10:00:03 127.0.0.1 FamIOther FamI-2 RCPT <carl@other.test>" & vbLf &
        "10:00:04 127.0.0.1 FamIOther FamI-2 QUEUE -" & vbLf &
        "10:00:05 127.0.0.1 FamIOther FamI-2 RELAY mx.other.test" & vbLf &
        "11:00:00 10.0.0.9 FamIOther FamI-3 MAIL <dan@other.test>" & vbLf &
        "11:00:00 10.0.0.9 FamIOther FamI-3 RCPT <eve@other.test>" & vbLf

    Public Sub New(ByVal oSite As SiteFixture)
        Me.oSite = oSite
        Dim sFolder As String = Path.Combine(oSite.DataFolder, "Logs", "SMTP", "Activity")
        System.IO.Directory.CreateDirectory(sFolder)
        File.WriteAllText(Path.Combine(sFolder, "990101.log"), sHeader & sFamILines & sOtherLines)
    End Sub

    Private Function Sysadmin() As SiteClient
        Dim oClient As SiteClient = oSite.NewClient()
        oClient.Login()
        Return oClient
    End Function

    ''' <summary>Logs in as the ADMIN of postoffice FamI.</summary>
    Private Function PostofficeAdmin() As SiteClient
        If Not File.ReadAllText(Path.Combine(oSite.DataFolder, "Logins.xml")).Contains("<Postoffice>FamI</Postoffice>") Then
            oSite.AddLogin("FamI", "boss", "famipw", "ADMIN")
        End If
        Dim oClient As SiteClient = oSite.NewClient()
        oClient.Login("boss@FamI", "famipw")
        Return oClient
    End Function

    <Theory>
    <InlineData("", "")>
    <InlineData("FamI", "")>
    <InlineData("", "DOWNLOADZIP")>
    <InlineData("FamI", "DOWNLOADZIP")>
    Public Sub GetLogFileSendsTheFileOrThePostofficesLines(ByVal sPostoffice As String, ByVal sAction As String)
        Dim oClient As SiteClient = Sysadmin()
        Dim oResponse As HttpResponseMessage = oClient.GetResponse(oClient.CommandUrl("GET-LOG-FILE", "Service", "SMTP", "File", "990101.log", "PostOffice", sPostoffice, "Action", sAction))
        Dim sExpected As String = sHeader & sFamILines & If(sPostoffice = "", sOtherLines, "")
        Dim abBody() As Byte = oResponse.Content.ReadAsByteArrayAsync().Result
        Dim sText As String
        If sAction = "" Then
            Assert.Equal("attachment; filename=990101.log", oResponse.Content.Headers.ContentDisposition.ToString())
            sText = Text.Encoding.ASCII.GetString(abBody)
        Else
            Assert.Equal("990101.zip", oResponse.Content.Headers.ContentDisposition.FileName)
            Using oZip As New ZipArchive(New MemoryStream(abBody))
                Assert.Equal("990101.log", oZip.Entries.Single().FullName)
                sText = New StreamReader(oZip.Entries.Single().Open()).ReadToEnd()
            End Using
        End If
        Assert.Equal(sExpected, sText.Replace(vbCrLf, vbLf))
    End Sub

    <Theory>
    <InlineData("SMTP", "..\Registry.xml", "Illegal Syntax")>
    <InlineData("../..", "Registry.xml", "Illegal Syntax")>
    <InlineData("SMTP", "990102.log", "File Not Found")>
    Public Sub GetLogFileRefusesParentPathsAndMissingFiles(ByVal sService As String, ByVal sFile As String, ByVal sAnswer As String)
        Assert.Equal(sAnswer, Sysadmin().Command("GET-LOG-FILE", "Service", sService, "File", sFile))
    End Sub

    <Fact>
    Public Sub PostofficeAdminGetsOnlyItsOwnPostofficeAndNoMonitors()
        Dim oAdmin As SiteClient = PostofficeAdmin()
        Assert.Equal(sHeader & sFamILines, oAdmin.Command("GET-LOG-FILE", "Service", "SMTP", "File", "990101.log", "PostOffice", "FamI").Replace(vbCrLf, vbLf))
        Assert.Equal("", oAdmin.Command("GET-LOG-FILE", "Service", "SMTP", "File", "990101.log", "PostOffice", "FamIOther"))
        Assert.Equal("", oAdmin.Command("GET-LOG-FILE", "Service", "SMTP", "File", "990101.log"))
        Assert.Equal("Access denied. You need to be logged in as a sysadmin to monitor system performance", oAdmin.Command("GET-SYSTEM-METRICS"))
        Assert.DoesNotContain("ProcessorCount", oAdmin.Command("GET-SYSTEM-MONITORS", "Format", "JSON"))
        Assert.DoesNotContain("Diagnostic report", oAdmin.Command("GET-DIAGNOSTIC"))
    End Sub

    <Theory>
    <InlineData("GET-SYSTEM-MONITORS")>
    <InlineData("GET-SYSTEM-METRICS")>
    Public Sub SystemMonitorsShowThisMachinesFigures(ByVal sCommand As String)
        Dim oClient As SiteClient = Sysadmin()
        Dim oCounters As JObject = JObject.Parse(oClient.Command(sCommand, "Format", "JSON"))
        Assert.Equal(Environment.ProcessorCount, CInt(oCounters("ProcessorCount")))
        Assert.True(CLng(oCounters("ProcessWorkingSet")) > 1000000)
        Assert.True(CLng(oCounters("DataFolderFreeSpace")) > 0)
        Assert.Contains("<tr><td>ProcessorCount</td><td>" & Environment.ProcessorCount & "</td></tr>", oClient.Command(sCommand))
    End Sub

    <Fact>
    Public Sub ServiceActionAnswersTheCallsResultAndKeepsTheState()
        Dim oClient As SiteClient = Sysadmin()
        Dim asAnswers As New List(Of String)
        For Each sAction As String In {"START", "START", "STOP", "STOP", "RESTART"}
            asAnswers.Add(oClient.Command("SERVICE-ACTION", "Key", "FamISvc", "Action", sAction))
        Next
        Assert.Equal({1, 0, 1, 0, 1}.Select(Function(i) "<RESULT><STATUS>" & i & "</STATUS></RESULT>"), asAnswers)
        Assert.Contains("<tr><td>FamISvc</td><td>Running</td></tr>", oClient.Command("GET-DIAGNOSTIC-SERVICEUSAGE"))
        Assert.Matches("FamISvc started\n.* FamISvc stopped\n.* FamISvc started\n", oClient.Command("GET-DIAGNOSTIC-EVENTLOG"))
    End Sub

    <Theory>
    <InlineData("GET-DIAGNOSTIC-SERVICEUSAGE", "", "Service usage", "<h2>Queue status")>
    <InlineData("GET-DIAGNOSTIC-QUEUESTATUS", "", "<td>FamI-queued.msg</td><td>5</td>", "<h2>Event log")>
    <InlineData("GET-DIAGNOSTIC-EVENTLOG", "", "<h2>Event log", "<h2>Service usage")>
    <InlineData("GET-DIAGNOSTIC", "", "<h2>Queue status", "for postoffice")>
    <InlineData("GET-DIAGNOSTIC", "FamI", "<tr><td>FamI</td><td>1</td>", "<td>CylaTia</td>")>
    Public Sub DiagnosticReportShowsTheAskedSections(ByVal sCommand As String, ByVal sPostoffice As String, ByVal sShown As String, ByVal sNotShown As String)
        PostofficeAdmin()
        If Not File.ReadAllText(Path.Combine(oSite.DataFolder, "Postoffices.xml")).Contains("<Name>FamI</Name>") Then
            oSite.AddRows("Postoffices", {"Name", "Account", "Status"}, {"FamI", "FamI", "1"})
        End If
        System.IO.Directory.CreateDirectory(Path.Combine(oSite.DataFolder, "Mail", "Queue"))
        File.WriteAllText(Path.Combine(oSite.DataFolder, "Mail", "Queue", "FamI-queued.msg"), "Hello")
        Dim sReport As String = Sysadmin().Command(sCommand, "Postoffice", sPostoffice)
        Assert.StartsWith("<html><head><title>Diagnostic report</title>", sReport)
        Assert.Contains(sShown, sReport)
        Assert.DoesNotContain(sNotShown, sReport)
    End Sub

    <Theory>
    <InlineData("", "carl", "", "FamI-2")>
    <InlineData("", "carl", "1", "FamI-1")>
    <InlineData("bob", "", "", "FamI-2")>
    <InlineData("", "", "", "FamI-1 FamI-2 FamI-3")>
    <InlineData("nobody", "", "", "")>
    Public Sub TrackMessagesFindsMatchingMessagesOrTheirOrigin(ByVal sSender As String, ByVal sRecipient As String, ByVal sBacktrace As String, ByVal sIds As String)
        ' The rows as a plain serializer gives them: [{"LogTime":..,"MessageID":..,"Data":..}]
        Dim oRows As JArray = JArray.Parse(Sysadmin().Command("TRACK-MESSAGES", "Date", "990101", "Sender", sSender, "Recipient", sRecipient, "Backtrace", sBacktrace))
        Assert.Equal(sIds, String.Join(" ", oRows.Select(Function(o) CStr(o("MessageID")))))
        If sIds = "FamI-1" Then
            Assert.Equal("10:00:01", CStr(oRows(0)("LogTime")))
            Assert.Equal("From <ann@fami.test> to <bob@fami.test>", CStr(oRows(0)("Data")))
        End If
    End Sub

    <Theory>
    <InlineData("FamI-1", "10:00:01 10.0.0.5 FamI FamI-1 MAIL &lt;ann@fami.test&gt;" & vbCrLf & "10:00:01 10.0.0.5 FamI FamI-1 RCPT &lt;bob@fami.test&gt;" & vbCrLf & "10:00:02 10.0.0.5 FamI FamI-1 DATA 512")>
    <InlineData("FamI-9", "Unable to locate message details in from selected origin.")>
    Public Sub GetMessageTransactionAnswersTheTransactionLines(ByVal sMessageId As String, ByVal sAnswer As String)
        Assert.Equal(sAnswer, Sysadmin().Command("GET-MESSAGE-TRANSACTION", "Date", "990101", "MessageID", sMessageId))
    End Sub

    <Theory>
    <InlineData("FamI-2", "0", "FamI-2 QUEUE,FamI-2 RELAY")>
    <InlineData("FamI-2", "1", "FamI-1 QUEUE,FamI-1 FORWARD,FamI-2 QUEUE,FamI-2 RELAY")>
    <InlineData("FamI-1", "0", "FamI-1 QUEUE,FamI-1 FORWARD,FamI-2 QUEUE,FamI-2 RELAY")>
    <InlineData("FamI-3", "0", "Unable to trace message. Message does not seem to have been routed through CylaTia queues.")>
    Public Sub TraceMessageFollowsTheQueues(ByVal sMessageId As String, ByVal sBacktrace As String, ByVal sTrace As String)
        Dim sAnswer As String = Sysadmin().Command("TRACE-MESSAGE", "Date", "990101", "MessageID", sMessageId, "Backtrace", sBacktrace)
        If Not sAnswer.StartsWith("Unable") Then sAnswer = String.Join(",", sAnswer.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) String.Join(" ", s.Split(" "c).Skip(3).Take(2))))
        Assert.Equal(sTrace, sAnswer)
    End Sub
End Class
