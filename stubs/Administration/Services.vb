' Stand-in for the mail services (each service's state kept in the data folder's Services table, its
' starts and stops written to the event log <Logging Directory>\EventLog.log), the system monitor
' (real figures of this machine and process) and message tracking over the SMTP activity logs.
'
' The SMTP activity log of a day is <Logging Directory>\SMTP\Activity\yyMMdd.log in W3C form:
' "#" header lines, then one line per event with the fields
'     time c-ip s-postoffice x-message-id cs-method cs-data
' separated by single spaces (cs-data takes the rest of the line; "-" for an empty field).
' cs-method is MAIL (cs-data the sender), RCPT (a recipient) or DATA for the SMTP transaction, and
' QUEUE, DELIVER (the mailbox), RELAY (the remote host) or FORWARD (cs-data the message ID of the
' new message that carries it on) for the message's way through the queues.
Namespace CylaTia.Administration
    Public Class Service
        Public ShortName As String = ""

        ''' <summary>1 when started; 0 when the service already runs.</summary>
        Public Function StartService() As Integer
            Return SetState("Running", "started")
        End Function

        ''' <summary>1 when stopped; 0 when the service does not run.</summary>
        Public Function StopService() As Integer
            Return SetState("Stopped", "stopped")
        End Function

        Friend Shared Function LoadServices() As DataTable
            Return DataStore.LoadTable("Services", "ShortName", "Status")
        End Function

        Private Function SetState(ByVal sState As String, ByVal sEvent As String) As Integer
            If (New Features().GetServiceStatus(ShortName, "") = 1) = (sState = "Running") Then Return 0
            Dim oTable As DataTable = LoadServices()
            Dim oFound As DataRow = Nothing
            For Each oRow As DataRow In oTable.Rows
                If String.Equals(oRow("ShortName"), ShortName, StringComparison.OrdinalIgnoreCase) Then oFound = oRow
            Next
            If oFound Is Nothing Then oFound = oTable.Rows.Add(ShortName, sState)
            oFound("Status") = sState
            DataStore.SaveTable(oTable)
            File.AppendAllText(CylaTia.RegistryAccess.ReadValue("SOFTWARE\CylaTia\CylaTia", "Logging Directory", "") & "\EventLog.log", _
                Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & ShortName & " " & sEvent & vbLf)
            Return 1
        End Function
    End Class

    Public Module modTrackMessage
        Private Const F_TIME As Integer = 0
        Private Const F_ID As Integer = 3
        Private Const F_METHOD As Integer = 4
        Private Const F_DATA As Integer = 5
        Private ReadOnly asQueueMethods() As String = {"QUEUE", "DELIVER", "RELAY", "FORWARD"}

        ''' <summary>The event lines of a service's activity log of that day, each split into its six fields.</summary>
        Private Function ReadEntries(ByVal sService As String, ByVal dtDate As Date) As List(Of String())
            Dim oEntries As New List(Of String())
            Dim sPath As String = modConfig.GetLoggingDirectory(sService, "Activity") & "\" & dtDate.ToString("yyMMdd") & ".log"
            If Not File.Exists(sPath) Then Return oEntries
            For Each sLine As String In File.ReadAllLines(sPath)
                Dim asFields() As String = sLine.Split(New Char() {" "c}, 6)
                If Not sLine.StartsWith("#") AndAlso asFields.Length = 6 Then oEntries.Add(asFields)
            Next
            Return oEntries
        End Function

        Private Function Matches(ByVal sValue As String, ByVal sFilter As String) As Boolean
            Return String.IsNullOrEmpty(sFilter) OrElse sValue.IndexOf(sFilter, StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>The first message of the FORWARD links that led to sMessageId.</summary>
        Private Function OriginOf(ByVal oEntries As List(Of String()), ByVal sMessageId As String) As String
            For iStep As Integer = 1 To oEntries.Count
                Dim asFrom() As String = oEntries.FirstOrDefault(Function(a) a(F_METHOD) = "FORWARD" AndAlso a(F_DATA) = sMessageId)
                If asFrom Is Nothing Then Exit For
                sMessageId = asFrom(F_ID)
            Next
            Return sMessageId
        End Function

        ''' <summary>
        ''' The messages of that day's log from a sender matching sSender to a recipient matching sRecipient
        ''' (empty matches any); with bBacktrace each one's origin instead.
        ''' </summary>
        Public Function LocateOrigin(ByVal sService As String, ByVal dtDate As Date, ByVal sSender As String, ByVal sRecipient As String, ByVal bBacktrace As Boolean) As List(Of CylaTia.TrackMessageResult)
            Dim oEntries As List(Of String()) = ReadEntries(sService, dtDate)
            Dim oResults As New List(Of CylaTia.TrackMessageResult)
            For Each asMail As String() In oEntries.Where(Function(a) a(F_METHOD) = "MAIL" AndAlso Matches(a(F_DATA), sSender))
                Dim sId As String = asMail(F_ID)
                If Not oEntries.Any(Function(a) a(F_ID) = sId AndAlso a(F_METHOD) = "RCPT" AndAlso Matches(a(F_DATA), sRecipient)) Then Continue For
                If bBacktrace Then sId = OriginOf(oEntries, sId)
                If oResults.Any(Function(o) o.MessageID = sId) Then Continue For
                Dim oMessage As List(Of String()) = oEntries.Where(Function(a) a(F_ID) = sId).ToList()
                Dim oResult As New CylaTia.TrackMessageResult
                oResult.LogTime = oMessage(0)(F_TIME)
                oResult.MessageID = sId
                oResult.Data = "From " & String.Join(", ", oMessage.Where(Function(a) a(F_METHOD) = "MAIL").Select(Function(a) a(F_DATA))) & _
                    " to " & String.Join(", ", oMessage.Where(Function(a) a(F_METHOD) = "RCPT").Select(Function(a) a(F_DATA)))
                oResults.Add(oResult)
            Next
            Return oResults
        End Function

        ''' <summary>The SMTP transaction's lines of the message; empty when the day's log has none.</summary>
        Public Function GetTransaction(ByVal dtDate As Date, ByVal sMessageId As String) As String
            Return String.Join(vbCrLf, ReadEntries("SMTP", dtDate).Where(Function(a) a(F_ID) = sMessageId AndAlso Not asQueueMethods.Contains(a(F_METHOD))).Select(Function(a) String.Join(" ", a)))
        End Function

        ''' <summary>
        ''' Writes the message's queue lines into sBuffer, following FORWARD to the messages that carry it on
        ''' (with bBacktrace from its origin); answers how many lines. bErrors tells of a link to a message the log lacks.
        ''' </summary>
        Public Function GetMessageTrace(ByVal dtDate As Date, ByVal sMessageId As String, ByVal bBacktrace As Boolean, ByVal sBuffer As System.Text.StringBuilder, ByRef bErrors As Boolean) As Long
            Dim oEntries As List(Of String()) = ReadEntries("SMTP", dtDate)
            If bBacktrace Then sMessageId = OriginOf(oEntries, sMessageId)
            Dim lCount As Long = 0
            Dim oToTrace As New List(Of String) From {sMessageId}
            For iNext As Integer = 0 To oEntries.Count
                If iNext >= oToTrace.Count Then Exit For
                Dim sId As String = oToTrace(iNext)
                If iNext > 0 AndAlso Not oEntries.Any(Function(a) a(F_ID) = sId) Then bErrors = True
                For Each asEntry As String() In oEntries.Where(Function(a) a(F_ID) = sId AndAlso asQueueMethods.Contains(a(F_METHOD)))
                    sBuffer.AppendLine(String.Join(" ", asEntry))
                    lCount += 1
                    If asEntry(F_METHOD) = "FORWARD" AndAlso Not oToTrace.Contains(asEntry(F_DATA)) Then oToTrace.Add(asEntry(F_DATA))
                Next
            Next
            Return lCount
        End Function
    End Module
End Namespace

Namespace CylaTia
    Public Class TrackMessageResult
        Public LogTime As String = ""
        Public MessageID As String = ""
        Public Data As String = ""
    End Class

    Public Class SystemMonitor
        Public Enum CounterOutputFormat
            HTML = 0
            JSON = 1
        End Enum

        ''' <summary>The counters whose names contain sFilter (all for an empty one) as an HTML table or a JSON object.</summary>
        Public Function SerializeCounters(ByVal sFilter As String, ByVal eFormat As CounterOutputFormat) As String
            Dim oProcess As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()
            Dim oCounters As New List(Of KeyValuePair(Of String, Long))
            oCounters.Add(New KeyValuePair(Of String, Long)("ProcessorCount", Environment.ProcessorCount))
            oCounters.Add(New KeyValuePair(Of String, Long)("ProcessWorkingSet", oProcess.WorkingSet64))
            oCounters.Add(New KeyValuePair(Of String, Long)("ProcessThreads", oProcess.Threads.Count))
            oCounters.Add(New KeyValuePair(Of String, Long)("ProcessProcessorSeconds", CLng(oProcess.TotalProcessorTime.TotalSeconds)))
            oCounters.Add(New KeyValuePair(Of String, Long)("ProcessUptimeSeconds", CLng((Now - oProcess.StartTime).TotalSeconds)))
            oCounters.Add(New KeyValuePair(Of String, Long)("GCMemory", GC.GetTotalMemory(False)))
            oCounters.Add(New KeyValuePair(Of String, Long)("DataFolderFreeSpace", New DriveInfo(DataStore.DataFolder()).AvailableFreeSpace))
            Dim oShown As List(Of KeyValuePair(Of String, Long)) = oCounters.Where(Function(o) String.IsNullOrEmpty(sFilter) OrElse o.Key.IndexOf(sFilter, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
            If eFormat = CounterOutputFormat.JSON Then
                Return "{" & String.Join(",", oShown.Select(Function(o) """" & o.Key & """:" & o.Value)) & "}"
            End If
            Return "<table class=""counters"">" & String.Join("", oShown.Select(Function(o) "<tr><td>" & o.Key & "</td><td>" & o.Value & "</td></tr>")) & "</table>"
        End Function
    End Class
End Namespace
