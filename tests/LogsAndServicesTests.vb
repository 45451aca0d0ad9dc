Imports System.IO.Compression
Imports Newtonsoft.Json.Linq

''' <summary>Logs, monitors, diagnostics, services, message tracking over Logs/SMTP/Activity/yyMMdd.log.</summary>
<Collection("Site")>
Public Class LogsAndServicesTests
    ''' <summary>
    ''' The shared "Site" fixture; its data folder stays the same across every test in the
    ''' collection.
    ''' </summary>
    Private ReadOnly oSite As SiteFixture
    ''' <summary>
    ''' A W3C extended-log header: "#" lines, then Fields naming the six space-separated columns of
    ''' each entry line. Every filtered answer must repeat this header unchanged.
    ''' </summary>
    Private Const sHeader As String = "#Software: CylaTia SMTP" & vbLf & "#Date: 1999-01-01 00:00:00" & vbLf & "#Fields: time c-ip s-postoffice x-message-id cs-method cs-data" & vbLf
    ''' <summary>
    ''' Entries for postoffice Diag (third column), where the fourth column is the message id.
    ''' Diag-1 is received and queued, then forwarded, and the FORWARD data names Diag-2, which
    ''' links the two messages for tracking and tracing.
    ''' </summary>
    Private Const sDiagLines As String =
        "10:00:01 10.0.0.5 Diag Diag-1 MAIL <ann@diag.test>" & vbLf &
        "10:00:01 10.0.0.5 Diag Diag-1 RCPT <bob@diag.test>" & vbLf &
        "10:00:02 10.0.0.5 Diag Diag-1 DATA 512" & vbLf &
        "10:00:02 127.0.0.1 Diag Diag-1 QUEUE -" & vbLf &
        "10:00:03 127.0.0.1 Diag Diag-1 FORWARD Diag-2" & vbLf
    ''' <summary>
    ''' Entries for DiagOther. Diag-2 is queued and relayed out. Diag-3 never reaches QUEUE, so it
    ''' has no queue trail to trace.
    ''' </summary>
    Private Const sOtherLines As String =
        "10:00:03 127.0.0.1 DiagOther Diag-2 MAIL <bob@diag.test>" & vbLf &
        "10:00:03 127.0.0.1 DiagOther Diag-2 RCPT <carl@other.test>" & vbLf &
        "10:00:04 127.0.0.1 DiagOther Diag-2 QUEUE -" & vbLf &
        "10:00:05 127.0.0.1 DiagOther Diag-2 RELAY mx.other.test" & vbLf &
        "11:00:00 10.0.0.9 DiagOther Diag-3 MAIL <dan@other.test>" & vbLf &
        "11:00:00 10.0.0.9 DiagOther Diag-3 RCPT <eve@other.test>" & vbLf

    ''' <summary>
    ''' xUnit builds a new instance for each test. Each test therefore rewrites the same log, and
    ''' every test starts from identical content.
    ''' </summary>
    Public Sub New(ByVal oSite As SiteFixture)
        Me.oSite = oSite
        Dim sFolder As String = Path.Combine(oSite.DataFolder, "Logs", "SMTP", "Activity")
        System.IO.Directory.CreateDirectory(sFolder)
        ' The file name matches the File and Date arguments the tests send.
        File.WriteAllText(Path.Combine(sFolder, "990101.log"), sHeader & sDiagLines & sOtherLines)
    End Sub

    ''' <summary>
    ''' Each call opens a new session with its own token.
    ''' </summary>
    Private Function Sysadmin() As SiteClient
        Dim oClient As SiteClient = oSite.NewClient()
        oClient.Login()
        Return oClient
    End Function

    ''' <summary>Logs in as the ADMIN of postoffice Diag.</summary>
    Private Function PostofficeAdmin() As SiteClient
        ' The Diag ADMIN login is added only if Logins.xml lacks the postoffice. The data folder
        ' is shared and this helper runs in many tests, so adding it each time would repeat it.
        If Not File.ReadAllText(Path.Combine(oSite.DataFolder, "Logins.xml")).Contains("<Postoffice>Diag</Postoffice>") Then
            oSite.AddLogin("Diag", "boss", "diagpw", "ADMIN")
        End If
        Dim oClient As SiteClient = oSite.NewClient()
        oClient.Login("boss@Diag", "diagpw")
        Return oClient
    End Function

    <Theory>
    <InlineData("", "")>
    <InlineData("Diag", "")>
    <InlineData("", "DOWNLOADZIP")>
    <InlineData("Diag", "DOWNLOADZIP")>
    Public Sub GetLogFileSendsTheFileOrThePostofficesLines(ByVal sPostoffice As String, ByVal sAction As String)
        Dim oClient As SiteClient = Sysadmin()
        Dim oResponse As HttpResponseMessage = oClient.GetResponse(oClient.CommandUrl("GET-LOG-FILE", "Service", "SMTP", "File", "990101.log", "PostOffice", sPostoffice, "Action", sAction))
        ' Expected text: the header plus Diag's lines, plus DiagOther's lines only when no
        ' postoffice is named. With "Diag", DiagOther's entries must be dropped.
        Dim sExpected As String = sHeader & sDiagLines & If(sPostoffice = "", sOtherLines, "")
        Dim abBody() As Byte = oResponse.Content.ReadAsByteArrayAsync().Result
        Dim sText As String
        If sAction = "" Then
            Assert.Equal("attachment; filename=990101.log", oResponse.Content.Headers.ContentDisposition.ToString())
            ' A plain download is an attachment named after the log, and its bytes are read as
            ' ASCII.
            sText = Text.Encoding.ASCII.GetString(abBody)
        Else
            ' DOWNLOADZIP answers a .zip holding exactly one entry, the log under its own name.
            Assert.Equal("990101.zip", oResponse.Content.Headers.ContentDisposition.FileName)
            Using oZip As New ZipArchive(New MemoryStream(abBody))
                Assert.Equal("990101.log", oZip.Entries.Single().FullName)
                sText = New StreamReader(oZip.Entries.Single().Open()).ReadToEnd()
            End Using
        End If
        ' The comparison ignores whether the server wrote CRLF or LF line ends.
        Assert.Equal(sExpected, sText.Replace(vbCrLf, vbLf))
    End Sub

    <Theory>
    <InlineData("SMTP", "..\Registry.xml", "Illegal Syntax")>
    <InlineData("../..", "Registry.xml", "Illegal Syntax")>
    <InlineData("SMTP", "990102.log", "File Not Found")>
    Public Sub GetLogFileRefusesParentPathsAndMissingFiles(ByVal sService As String, ByVal sFile As String, ByVal sAnswer As String)
        ' A parent-path part in either Service or File gives "Illegal Syntax". A file that does
        ' not exist gives "File Not Found". The whole answer is compared exactly.
        Assert.Equal(sAnswer, Sysadmin().Command("GET-LOG-FILE", "Service", sService, "File", sFile))
    End Sub

    <Fact>
    Public Sub PostofficeAdminGetsOnlyItsOwnPostofficeAndNoMonitors()
        Dim oAdmin As SiteClient = PostofficeAdmin()
        ' A postoffice ADMIN gets only its own postoffice's lines. Naming another postoffice, or
        ' none, gives an empty body rather than an error.
        Assert.Equal(sHeader & sDiagLines, oAdmin.Command("GET-LOG-FILE", "Service", "SMTP", "File", "990101.log", "PostOffice", "Diag").Replace(vbCrLf, vbLf))
        Assert.Equal("", oAdmin.Command("GET-LOG-FILE", "Service", "SMTP", "File", "990101.log", "PostOffice", "DiagOther"))
        Assert.Equal("", oAdmin.Command("GET-LOG-FILE", "Service", "SMTP", "File", "990101.log"))
        ' Metrics are refused with this text. The monitor and diagnostic answers leave out the
        ' sysadmin content.
        Assert.Equal("Access denied. You need to be logged in as a sysadmin to monitor system performance", oAdmin.Command("GET-SYSTEM-METRICS"))
        Assert.DoesNotContain("ProcessorCount", oAdmin.Command("GET-SYSTEM-MONITORS", "Format", "JSON"))
        Assert.DoesNotContain("Diagnostic report", oAdmin.Command("GET-DIAGNOSTIC"))
    End Sub

    <Theory>
    <InlineData("GET-SYSTEM-MONITORS")>
    <InlineData("GET-SYSTEM-METRICS")>
    Public Sub SystemMonitorsShowThisMachinesFigures(ByVal sCommand As String)
        Dim oClient As SiteClient = Sysadmin()
        ' Both commands answer the same counters, here as JSON. ProcessorCount must equal this
        ' process's because the site runs on the same machine.
        Dim oCounters As JObject = JObject.Parse(oClient.Command(sCommand, "Format", "JSON"))
        Assert.Equal(Environment.ProcessorCount, CInt(oCounters("ProcessorCount")))
        ' The working set must exceed 1,000,000 bytes and free space must exceed 0. These are
        ' loose bounds because the real figures vary from run to run.
        Assert.True(CLng(oCounters("ProcessWorkingSet")) > 1000000)
        Assert.True(CLng(oCounters("DataFolderFreeSpace")) > 0)
        ' Without Format, the same counter is answered as an HTML table row.
        Assert.Contains("<tr><td>ProcessorCount</td><td>" & Environment.ProcessorCount & "</td></tr>", oClient.Command(sCommand))
    End Sub

    <Fact>
    Public Sub ServiceActionAnswersTheCallsResultAndKeepsTheState()
        Dim oClient As SiteClient = Sysadmin()
        Dim asAnswers As New List(Of String)
        ' A repeated START or STOP answers 0, because the service is already in that state; each
        ' first call and RESTART answer 1. The service ends up running.
        For Each sAction As String In {"START", "START", "STOP", "STOP", "RESTART"}
            asAnswers.Add(oClient.Command("SERVICE-ACTION", "Key", "DiagSvc", "Action", sAction))
        Next
        Assert.Equal({1, 0, 1, 0, 1}.Select(Function(i) "<RESULT><STATUS>" & i & "</STATUS></RESULT>"), asAnswers)
        Assert.Contains("<tr><td>DiagSvc</td><td>Running</td></tr>", oClient.Command("GET-DIAGNOSTIC-SERVICEUSAGE"))
        ' The pattern needs three consecutive event lines, because "." in a .NET regex does not
        ' cross a line break.
        Assert.Matches("DiagSvc started\n.* DiagSvc stopped\n.* DiagSvc started\n", oClient.Command("GET-DIAGNOSTIC-EVENTLOG"))
    End Sub

    <Theory>
    <InlineData("GET-DIAGNOSTIC-SERVICEUSAGE", "", "Service usage", "<h2>Queue status")>
    <InlineData("GET-DIAGNOSTIC-QUEUESTATUS", "", "<td>Diag-queued.msg</td><td>5</td>", "<h2>Event log")>
    <InlineData("GET-DIAGNOSTIC-EVENTLOG", "", "<h2>Event log", "<h2>Service usage")>
    <InlineData("GET-DIAGNOSTIC", "", "<h2>Queue status", "for postoffice")>
    <InlineData("GET-DIAGNOSTIC", "Diag", "<tr><td>Diag</td><td>1</td>", "<td>CylaTia</td>")>
    Public Sub DiagnosticReportShowsTheAskedSections(ByVal sCommand As String, ByVal sPostoffice As String, ByVal sShown As String, ByVal sNotShown As String)
        ' Called only for its side effect of making the Diag login. The Diag postoffice row is
        ' then added once and a 5-byte queued file is written, which queue status must list with
        ' size 5.
        PostofficeAdmin()
        If Not File.ReadAllText(Path.Combine(oSite.DataFolder, "Postoffices.xml")).Contains("<Name>Diag</Name>") Then
            oSite.AddRows("Postoffices", {"Name", "Account", "Status"}, {"Diag", "Diag", "1"})
        End If
        System.IO.Directory.CreateDirectory(Path.Combine(oSite.DataFolder, "Mail", "Queue"))
        File.WriteAllText(Path.Combine(oSite.DataFolder, "Mail", "Queue", "Diag-queued.msg"), "Hello")
        ' The report always starts with the same HTML head. Each section command shows its own
        ' section and not the others. With Diag named, the per-postoffice part lists Diag and not
        ' the default postoffice.
        Dim sReport As String = Sysadmin().Command(sCommand, "Postoffice", sPostoffice)
        Assert.StartsWith("<html><head><title>Diagnostic report</title>", sReport)
        Assert.Contains(sShown, sReport)
        Assert.DoesNotContain(sNotShown, sReport)
    End Sub

    <Theory>
    <InlineData("", "carl", "", "Diag-2")>
    <InlineData("", "carl", "1", "Diag-1")>
    <InlineData("bob", "", "", "Diag-2")>
    <InlineData("", "", "", "Diag-1 Diag-2 Diag-3")>
    <InlineData("nobody", "", "", "")>
    Public Sub TrackMessagesFindsMatchingMessagesOrTheirOrigin(ByVal sSender As String, ByVal sRecipient As String, ByVal sBacktrace As String, ByVal sIds As String)
        ' The rows as a plain serializer gives them: [{"LogTime":..,"MessageID":..,"Data":..}]
        Dim oRows As JArray = JArray.Parse(Sysadmin().Command("TRACK-MESSAGES", "Date", "990101", "Sender", sSender, "Recipient", sRecipient, "Backtrace", sBacktrace))
        ' The ids are joined in row order, and no rows give "". Recipient carl finds Diag-2, but
        ' with Backtrace 1 the origin Diag-1 is reported through the FORWARD link. Sender bob
        ' matches Diag-2 only: in Diag-1 bob is a recipient.
        Assert.Equal(sIds, String.Join(" ", oRows.Select(Function(o) CStr(o("MessageID")))))
        If sIds = "Diag-1" Then
            ' A Diag-1 row carries its first line's time and a From/To summary built from its MAIL
            ' and RCPT lines.
            Assert.Equal("10:00:01", CStr(oRows(0)("LogTime")))
            Assert.Equal("From <ann@diag.test> to <bob@diag.test>", CStr(oRows(0)("Data")))
        End If
    End Sub

    <Theory>
    <InlineData("Diag-1", "10:00:01 10.0.0.5 Diag Diag-1 MAIL &lt;ann@diag.test&gt;" & vbCrLf & "10:00:01 10.0.0.5 Diag Diag-1 RCPT &lt;bob@diag.test&gt;" & vbCrLf & "10:00:02 10.0.0.5 Diag Diag-1 DATA 512")>
    <InlineData("Diag-9", "Unable to locate message details in from selected origin.")>
    Public Sub GetMessageTransactionAnswersTheTransactionLines(ByVal sMessageId As String, ByVal sAnswer As String)
        ' The answer is the message's entry lines joined by CRLF with angle brackets HTML-escaped.
        ' Diag-1's QUEUE and FORWARD lines are not part of it. An unknown id gets the fixed text,
        ' compared verbatim.
        Assert.Equal(sAnswer, Sysadmin().Command("GET-MESSAGE-TRANSACTION", "Date", "990101", "MessageID", sMessageId))
    End Sub

    <Theory>
    <InlineData("Diag-2", "0", "Diag-2 QUEUE,Diag-2 RELAY")>
    <InlineData("Diag-2", "1", "Diag-1 QUEUE,Diag-1 FORWARD,Diag-2 QUEUE,Diag-2 RELAY")>
    <InlineData("Diag-1", "0", "Diag-1 QUEUE,Diag-1 FORWARD,Diag-2 QUEUE,Diag-2 RELAY")>
    <InlineData("Diag-3", "0", "Unable to trace message. Message does not seem to have been routed through CylaTia queues.")>
    Public Sub TraceMessageFollowsTheQueues(ByVal sMessageId As String, ByVal sBacktrace As String, ByVal sTrace As String)
        Dim sAnswer As String = Sysadmin().Command("TRACE-MESSAGE", "Date", "990101", "MessageID", sMessageId, "Backtrace", sBacktrace)
        If Not sAnswer.StartsWith("Unable") Then sAnswer = String.Join(",", sAnswer.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) String.Join(" ", s.Split(" "c).Skip(3).Take(2))))
        Assert.Equal(sTrace, sAnswer)
    End Sub
End Class
