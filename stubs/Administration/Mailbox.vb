' Replacement of the server's mailbox options (kept as SystemOption values of scope Mailbox, query
' "mailbox@postoffice"), its address maps (the AddressMaps table) and its activity report (read from
' the services' W3C activity logs, one file yyMMdd.log a day).
Imports System.Collections.Specialized
Imports System.Xml
Imports System.Security

Namespace CylaTia.Administration
    Partial Public Class Mailbox
        Public Postoffice As String = ""
        Public MailboxName As String = ""

        ''' <summary>The options a mailbox has, with their values when never set.</summary>
        Public Shared ReadOnly OptionNames() As String = {"RedirectStatus", "RedirectAddress", "QuotaStatus", "QuotaSize", "Locked"}
        Private Shared ReadOnly OptionDefaults() As String = {"0", "", "0", "0", "0"}

        Private Shared Function GetOptionValue(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal iOption As Integer) As String
            Dim oOption As New SystemOption With {.Scope = SystemOption.Options_Scope.Mailbox, .Query = sMailbox & "@" & sPostoffice, .ValueName = OptionNames(iOption), .Value = OptionDefaults(iOption)}
            oOption.GetOption()
            Return oOption.Value
        End Function

        ''' <summary>One element per option (format "") or the members of a JSON object (format "JSON").</summary>
        Public Function GetMailboxOptionsValues(ByVal sMailbox As String, ByVal sPostoffice As String, ByVal sFormat As String) As String
            Dim oBuffer As New System.Text.StringBuilder
            For iOption As Integer = 0 To OptionNames.Length - 1
                Dim sValue As String = GetOptionValue(sPostoffice, sMailbox, iOption)
                If sFormat = "JSON" Then
                    If iOption > 0 Then oBuffer.Append(",")
                    oBuffer.Append("""" & OptionNames(iOption) & """:" & HttpUtility.JavaScriptStringEncode(sValue, True))
                Else
                    oBuffer.Append("<" & OptionNames(iOption) & ">" & SecurityElement.Escape(sValue) & "</" & OptionNames(iOption) & ">" & vbNewLine)
                End If
            Next
            Return oBuffer.ToString()
        End Function

        ''' <summary>Sets the options named by the document's elements (other elements are ignored); False when there is no such mailbox.</summary>
        Public Shared Function SetOptions(ByVal oDocument As XmlDocument, ByVal sPostoffice As String, ByVal sMailbox As String) As Boolean
            Dim oValues As New NameValueCollection
            For Each oNode As XmlNode In oDocument.SelectNodes("//*")
                oValues(oNode.LocalName) = oNode.InnerText
            Next
            Return SetOptions(oValues, sPostoffice, sMailbox)
        End Function

        ''' <summary>Sets the options named in the form (other fields are ignored); False when there is no such mailbox.</summary>
        Public Shared Function SetOptions(ByVal oForm As NameValueCollection, ByVal sPostoffice As String, ByVal sMailbox As String) As Boolean
            If Not Login.LoginExists(sMailbox, sPostoffice) Then Return False
            For Each sName As String In OptionNames
                If oForm(sName) Is Nothing Then Continue For
                Dim oOption As New SystemOption With {.Scope = SystemOption.Options_Scope.Mailbox, .Query = sMailbox & "@" & sPostoffice, .ValueName = sName, .Value = oForm(sName)}
                oOption.SetOption()
            Next
            Return True
        End Function

        ''' <summary>Clears the mailbox's lock; 1 when done, 0 (with sValue telling why) when there is no such mailbox.</summary>
        Public Shared Function UnlockMailbox(ByRef sValue As String, ByVal sPostoffice As String, ByVal sMailbox As String) As Long
            Dim oValues As New NameValueCollection
            oValues("Locked") = "0"
            If SetOptions(oValues, sPostoffice, sMailbox) Then Return 1
            sValue = "No such mailbox"
            Return 0
        End Function

        ''' <summary>Forgets all of the mailbox's options.</summary>
        Public Shared Sub RemoveOptions(ByVal sPostoffice As String, ByVal sMailbox As String)
            SystemOption.RemoveOptions(SystemOption.Options_Scope.Mailbox, sMailbox & "@" & sPostoffice)
        End Sub
    End Class

    Public Class AddressMap
        Public SourceAddress As String = ""
        Public DestinationAddress As String = ""
        Public Status As Integer

        Private Shared Function LoadAddressMaps() As DataTable
            Return DataStore.LoadTable("AddressMaps", "Postoffice", "Mailbox", "SourceAddress", "DestinationAddress", "Status")
        End Function

        Private Shared Function IsMailboxRow(ByVal oRow As DataRow, ByVal sMailbox As String, ByVal sPostoffice As String) As Boolean
            Return String.Equals(oRow("Postoffice"), sPostoffice, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(oRow("Mailbox"), sMailbox, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Function GetMailboxAddressMaps(ByVal sMailbox As String, ByVal sPostoffice As String) As List(Of AddressMap)
            Dim oList As New List(Of AddressMap)
            For Each oRow As DataRow In LoadAddressMaps().Rows
                If IsMailboxRow(oRow, sMailbox, sPostoffice) Then oList.Add(New AddressMap With {.SourceAddress = oRow("SourceAddress"), .DestinationAddress = oRow("DestinationAddress"), .Status = CInt(oRow("Status"))})
            Next
            Return oList
        End Function

        ''' <summary>Maps sSourceAddress to the mailbox (enabled).</summary>
        Public Shared Sub AddMailboxAddressMap(ByVal sMailbox As String, ByVal sPostoffice As String, ByVal sSourceAddress As String)
            Dim oTable As DataTable = LoadAddressMaps()
            oTable.Rows.Add(sPostoffice, sMailbox, sSourceAddress, sMailbox & "@" & sPostoffice, "1")
            DataStore.SaveTable(oTable)
        End Sub

        ''' <summary>Removes the mailbox's maps (every map of the postoffice when sMailbox is Nothing).</summary>
        Public Shared Sub RemoveMailboxAddressMaps(ByVal sMailbox As String, ByVal sPostoffice As String)
            Dim oTable As DataTable = LoadAddressMaps()
            For Each oRow As DataRow In oTable.Select()
                If IsMailboxRow(oRow, If(sMailbox, oRow("Mailbox")), sPostoffice) Then oTable.Rows.Remove(oRow)
            Next
            DataStore.SaveTable(oTable)
        End Sub
    End Class

    Public Class MailboxActivityReport
        Public Postoffice As String = ""
        Public Mailbox As String = ""

        ''' <summary>
        ''' Adds the columns Time and Description and one row for each line of the day's activity logs
        ''' (iDayIndex days ago, every service) that has mailbox@postoffice as a field and holds sFilter.
        ''' </summary>
        Public Sub PopulateData(ByVal oTable As DataTable, ByVal sFilter As String, ByVal iDayIndex As Integer)
            oTable.Columns.Add("Time", GetType(String))
            oTable.Columns.Add("Description", GetType(String))
            Dim sAddress As String = Mailbox & "@" & Postoffice
            Dim sFile As String = Now.Date.AddDays(-iDayIndex).ToString("yyMMdd") & ".log"
            Dim sLogs As String = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Logging Directory", "", "")
            If Not System.IO.Directory.Exists(sLogs) Then Return
            For Each sService As String In System.IO.Directory.GetDirectories(sLogs).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s)
                Dim sPath As String = (modConfig.GetLoggingDirectory(sService, "Activity") & "\" & sFile).Replace("\", "/")
                If Not File.Exists(sPath) Then Continue For
                Dim asFields() As String = {}
                For Each sLine As String In File.ReadAllLines(sPath)
                    If sLine.StartsWith("#Fields:") Then asFields = sLine.Substring(8).Trim().Split(" "c)
                    If sLine.StartsWith("#") OrElse sLine.IndexOf(sFilter, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                    Dim asValues() As String = sLine.Split(" "c)
                    If Not asValues.Contains(sAddress, StringComparer.OrdinalIgnoreCase) Then Continue For
                    Dim sTime As String = ""
                    Dim oDescription As New List(Of String) From {sService}
                    For i As Integer = 0 To asValues.Length - 1
                        Dim sField As String = If(i < asFields.Length, asFields(i), "")
                        If sField = "time" Then
                            sTime = asValues(i)
                        ElseIf sField <> "date" Then
                            oDescription.Add(asValues(i))
                        End If
                    Next
                    oTable.Rows.Add(sTime, String.Join(" ", oDescription))
                Next
            Next
        End Sub
    End Class
End Namespace
