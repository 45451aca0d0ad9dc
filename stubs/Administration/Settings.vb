' Replacement of the server's settings service: the service dialogs' settings, kept in the data
' folder's table "Settings" (Control, Value). Each control has a kind that says which values it takes.
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions

Namespace CylaTia.Administration
    Partial Public Class Settings
        Public Class Setting
            Public id As String = ""
            Public control As String = ""
            Public ErrorString As String = ""
        End Class

        ''' <summary>The controls of the service dialogs: "id|kind|default". Kinds: port (1-65535), number (0 or more),
        ''' bool (0 or 1), text (one line), choice a/b/c (one of them), list (an access list, read only).</summary>
        Private Shared ReadOnly asControls() As String = {
            "smtpPort|port|25", "smtpMaxMessageSize|number|0", "smtpMaxRecipients|number|100", "smtpGreylisting|bool|0", "smtpBanner|text|",
            "smtpRelayAccess|bool|0", "smtpIPAccess|bool|1", "popIPAccess|bool|1",
            "smtpRelayAccessAddresses|list|RELAY", "smtpIPAccessAddresses|list|SMTP", "popIPAccessAddresses|list|POP",
            "smtpGreylistExceptions|list|GREYLIST", "smtpBlockedAddresses|list|BLOCKEDADDRESS", "smtpIPBlockList|list|IPBLOCK",
            "imapPort|port|143", "imapSSLPort|port|993", "imapMaxConnections|number|100", "imapIdleTimeout|number|30",
            "indexEnabled|bool|1", "indexInterval|number|60", "indexAttachments|bool|0", "indexMaxFileSize|number|1024",
            "ldapPort|port|389", "ldapSSLPort|port|636", "ldapMaxResults|number|100", "ldapAnonymous|bool|0",
            "storeDeletedItemsDays|number|7", "storeQuarantineDays|number|30", "storeMaxMessageSize|number|0", "storeLogLevel|choice None/Normal/Debug|Normal",
            "syncEnabled|bool|1", "syncHeartbeat|number|900", "syncMaxItems|number|100",
            "webadminPort|port|32000", "webadminSessionTimeout|number|20", "webadminLogLevel|choice None/Normal/Debug|Normal",
            "webmailPort|port|80", "webmailSessionTimeout|number|20", "webmailDefaultSkin|text|Default", "webmailMaxAttachmentSize|number|10240"}

        Private oTable As DataTable

        Public Sub Load()
            oTable = LoadValues()
        End Sub

        ''' <summary>A JSON object {"Target": sTarget, "Settings": {id: value, ...}} of the named controls (comma-separated);
        ''' a list control's value is an array of its entries. Unknown controls are left out.</summary>
        Public Function Fetch(ByVal sMachine As String, ByVal sControls As String, ByVal sParams As String, ByVal sTarget As String) As String
            Dim oItems As New List(Of String)
            For Each sId As String In Split(sControls & "", ",")
                Dim asDefinition() As String = FindControl(sId.Trim)
                If asDefinition Is Nothing Then Continue For
                Dim sValue As String
                If asDefinition(1) = "list" Then
                    sValue = "[" & String.Join(",", SMTPAccess.ListItems(asDefinition(2)).Select(Function(s) JsonString(s))) & "]"
                Else
                    sValue = JsonString(ReadValue(oTable, asDefinition))
                End If
                oItems.Add(JsonString(asDefinition(0)) & ":" & sValue)
            Next
            Return "{""Target"":" & JsonString(sTarget & "") & ",""Settings"":{" & String.Join(",", oItems) & "}}"
        End Function

        ''' <summary>Stores each known control's value; a value its kind does not take is refused and listed in oErrors.
        ''' Names that are no control (Cmd, the token, ...) are passed over.</summary>
        Public Sub SetFromKeyPairList(ByVal oValues As NameValueCollection, ByVal oErrors As List(Of Setting), ByVal oReserved As Object)
            For Each sKey As String In oValues.AllKeys
                Dim asDefinition() As String = FindControl(sKey)
                If asDefinition Is Nothing Then Continue For
                Dim sValue As String = oValues(sKey)
                Dim sError As String = CheckValue(asDefinition(1), sValue)
                If sError = "" Then
                    WriteValue(oTable, asDefinition(0), sValue.Trim)
                Else
                    oErrors.Add(New Setting With {.id = asDefinition(0), .control = asDefinition(1).Split(" "c)(0), .ErrorString = sError})
                End If
            Next
            DataStore.SaveTable(oTable)
        End Sub

        Public Sub Close()
            oTable = Nothing
        End Sub

        ''' <summary>Why sValue does not suit a control of kind sKind, or "" when it does.</summary>
        Private Shared Function CheckValue(ByVal sKind As String, ByVal sValue As String) As String
            sValue = (sValue & "").Trim
            Dim asKind() As String = sKind.Split(" "c)
            Select Case asKind(0)
                Case "port"
                    If Not Regex.IsMatch(sValue, "^\d{1,5}$") OrElse CInt(sValue) < 1 OrElse CInt(sValue) > 65535 Then Return "Not a port number (1-65535): " & sValue
                Case "number"
                    If Not Regex.IsMatch(sValue, "^\d{1,9}$") Then Return "Not a whole number: " & sValue
                Case "bool"
                    If sValue <> "0" And sValue <> "1" Then Return "Must be 0 or 1: " & sValue
                Case "choice"
                    If Not asKind(1).Split("/"c).Contains(sValue) Then Return "Must be one of " & asKind(1) & ": " & sValue
                Case "text"
                    If Regex.IsMatch(sValue, "[\x00-\x1F<>]") Then Return "Must be one line of text without < or >"
                Case Else
                    Return "Read only"
            End Select
            Return ""
        End Function

        Private Shared Function FindControl(ByVal sId As String) As String()
            For Each sControl As String In asControls
                Dim asDefinition() As String = sControl.Split("|"c)
                If String.Equals(asDefinition(0), sId, StringComparison.OrdinalIgnoreCase) Then Return asDefinition
            Next
            Return Nothing
        End Function

        Private Shared Function LoadValues() As DataTable
            Return DataStore.LoadTable("Settings", "Control", "Value")
        End Function

        Private Shared Function ReadValue(ByVal oValues As DataTable, ByVal asDefinition() As String) As String
            For Each oRow As DataRow In oValues.Rows
                If oRow("Control") = asDefinition(0) Then Return oRow("Value")
            Next
            Return asDefinition(2)
        End Function

        Private Shared Sub WriteValue(ByVal oValues As DataTable, ByVal sId As String, ByVal sValue As String)
            For Each oRow As DataRow In oValues.Rows
                If oRow("Control") = sId Then
                    oRow("Value") = sValue
                    Return
                End If
            Next
            oValues.Rows.Add(sId, sValue)
        End Sub

        ''' <summary>One control's value, for the services' own modules (modConfig's default access).</summary>
        Friend Shared Function GetValue(ByVal sId As String) As String
            Return ReadValue(LoadValues(), FindControl(sId))
        End Function

        ''' <summary>Stores one control's value when its kind takes it; False when refused.</summary>
        Friend Shared Function SetValue(ByVal sId As String, ByVal sValue As String) As Boolean
            Dim asDefinition() As String = FindControl(sId)
            If CheckValue(asDefinition(1), sValue) <> "" Then Return False
            Dim oValues As DataTable = LoadValues()
            WriteValue(oValues, asDefinition(0), sValue)
            DataStore.SaveTable(oValues)
            Return True
        End Function

        Private Shared Function JsonString(ByVal sValue As String) As String
            Dim oText As New Text.StringBuilder("""")
            For Each c As Char In sValue
                If c = """"c Or c = "\"c Then
                    oText.Append("\"c).Append(c)
                ElseIf c < " "c Or c = "<"c Or c = ">"c Then
                    oText.Append("\u").Append(AscW(c).ToString("x4"))
                Else
                    oText.Append(c)
                End If
            Next
            Return oText.Append("""").ToString
        End Function
    End Class
End Namespace
