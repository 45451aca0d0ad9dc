' Web dialog that creates a DKIM selector for one domain, keeping that domain's selectors as rows
' of the value table "\DKIM-<domain>.SYS". On load, after the session and access checks, it joins
' every row's SELECTORNAME into g_selectorList. CreateSelector checks the typed name and key size,
' rejects a name already in the table, has DKIMSelectorKey generate a private key named
' "<selector>-<domain>.key", then adds a row and saves. Results reach the browser as inline
' script: an alert on failure, or closing the window on success. Each path that opens a table
' handle closes it with ValueTable_Close.
Imports System.Diagnostics
Imports CylaTia.Administration
Imports System.IO

Namespace Mondo
Public Class DKIMNew
    Inherits CylaTia.Clients.WebAdmin.Mondo.SecurePage


    Public Function GetTranslation(ByVal sToken As String) As String
        ' CType throws InvalidCastException unless the master page is a Dialog.
        Return CType(Me.Master, Clients.WebAdmin.Views.Dialog).GetTranslation(sToken)
    End Function
    ''' <summary>
    ''' Selector names joined by semicolons, for example "s1;s2", or empty when the table is missing
    ''' or has no rows.
    ''' </summary>
    Protected g_selectorList As String = ""
    Protected g_invalidChars As String = ""

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The session token is checked before session validation, and both checks run before any
        ' request data is read.
        Utilities.SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))
        If Me.EnsureValidSession() = False Then Exit Sub

        Dim sDomain As String = Request("Domain")

        Dim sSelectorName As String = ""

        ' Key sizes are added only on the first request, so postbacks don't add the items again.
        If Not Page.IsPostBack Then
            lstKeySize.Items.Add("1024")
            lstKeySize.Items.Add("2048")

            btnAction.Text = uscToken.GetText("[ME_TXT-Create]")
            btnCancel.Text = uscToken.GetText("[ME_TXT-Cancel]")
        End If

        If Not String.IsNullOrEmpty(sDomain) Then
            Dim vDomainId As String = ""
            ' DomainExists fills vDomainId for the access check, and an unknown domain leaves the
            ' selector list empty.
            If Not Administration.Domain.DomainExists(sDomain, vDomainId, "") Then
                Return
            End If
            If Not Me.HandleAcccess(True, vDomainId) Then Return


            ' Attempt to open the options file.
            Dim lRetVal As Long
            Dim hValueTable As IntPtr
            ' A return value of 1 means success, and any other value skips reading, so the list
            ' stays empty.
            lRetVal = ValueTable.ValueTable_OpenConfigFile("\DKIM-" & sDomain & ".SYS", hValueTable)
            If lRetVal = 1 Then
                lRetVal = ValueTable.ValueTable_FindFirstRow(hValueTable)
                ' The loop ends when FindNextRow returns anything but 1, and rows without a
                ' SELECTORNAME are skipped.
                While lRetVal = 1
                    ' For each row, get the selector name
                    lRetVal = ValueTable.ValueTable_GetStringProperty("SELECTORNAME", sSelectorName, False, hValueTable)
                    If lRetVal = 1 Then
                        g_selectorList = g_selectorList & ";" & sSelectorName
                    End If
                    lRetVal = ValueTable.ValueTable_FindNextRow(hValueTable)
                End While

                ' Drops the leading separator: ";s1;s2" becomes "s1;s2".
                If g_selectorList.Length > 0 Then g_selectorList = g_selectorList.Remove(0, 1)
                ValueTable.ValueTable_Close(hValueTable)
            End If


        End If
    End Sub

    Protected Sub CreateSelector(ByVal [Source] As Object, ByVal e As System.EventArgs)
        ' The domain is parsed here with the StandardString shape, whereas Page_Load reads
        ' Request("Domain") directly.
        Dim sDomain As String = Me.ParseRequestArgument("Domain", SessionValidation.ArgumentShape.StandardString, "")

        Dim vDomainId As String = ""
        If String.IsNullOrEmpty(sDomain) OrElse Not Administration.Domain.DomainExists(sDomain, vDomainId, "") Then
            Exit Sub
        End If

        Dim hValueTable As IntPtr
        Dim sSafeSelectorName As String
        Dim sSelectorName As String = txtSelectorName.Text
        Dim sKeySize As String = lstKeySize.SelectedValue

        ' For example, selector "mail" on domain "example.com" gives "mail-example.com.key".
        sSafeSelectorName = GetSelectorKeyFilename(sSelectorName)

        Dim selectorKey As DKIMSelectorKey = New DKIMSelectorKey(sSafeSelectorName)


        If txtSelectorName.Text.Length = 0 Then
            Response.Write("<script>alert(" & ControlChars.Quote & "Please enter a name for the selector" & ControlChars.Quote & ")</script>")
            Exit Sub
        End If

        ' Assert that there are no characters in the selector name, which
        ' are not allowed in a file name.
        If txtSelectorName.Text.IndexOfAny(Path.GetInvalidFileNameChars) > -1 Then
            Response.Write("<script>alert(" & ControlChars.Quote & "The selector name must be a valid filename. Please remove any invalid characters." & ControlChars.Quote & ")</script>")
            Exit Sub
        End If

        ' A semicolon would break the semicolon-separated g_selectorList.
        If txtSelectorName.Text.IndexOf(";") > -1 Then
            Response.Write("<script>alert(" & ControlChars.Quote & "The selector name can't contain "";"". Please remove all semi-colons." & ControlChars.Quote & ")</script>")
            Exit Sub
        End If


        ' In VB, comparing a String to Nothing with = also matches "", so an empty SelectedValue
        ' is caught here.
        If sKeySize = Nothing Then
            Response.Write("<script>alert(" & ControlChars.Quote & "Please choose a key size" & ControlChars.Quote & ")</script>")
            Exit Sub
        End If

        Dim result As Integer

        'check that the selector doesn't already exist


        Dim lRetVal As Long

        ' Attempt to open the options file.
        lRetVal = ValueTable.ValueTable_OpenConfigFile("\DKIM-" & sDomain & ".SYS", hValueTable)
        If lRetVal <> 1 Then
            Response.Write("<script>alert(" & ControlChars.Quote & "Error opening option value table." & ControlChars.Quote & ")</script>")
            Exit Sub
        Else

            ' A return of 1 means a row with this name was found, so the name is refused.
            lRetVal = ValueTable.ValueTable_SetRowByPropValue("SelectorName", txtSelectorName.Text, hValueTable)
            If lRetVal = 1 Then
                Response.Write("<script>alert(" & ControlChars.Quote & "That selector already exists: please choose a different name." & ControlChars.Quote & ")</script>")
                ValueTable.ValueTable_Close(hValueTable)
                Exit Sub
            End If

            ' A result of 1 means the key was generated, and any other value is reported as an
            ' openssl failure.
            result = selectorKey.GenerateNewPrivateKey(sKeySize)

            If result = 1 Then
                ' The new row becomes the current row, so the following SetStringProperty calls
                ' fill it, and Save persists it before the handle is closed.
                ValueTable.ValueTable_AddRow(hValueTable)
                lRetVal = ValueTable.ValueTable_SetStringProperty("SELECTORNAME", sSelectorName, hValueTable)
                lRetVal = ValueTable.ValueTable_SetStringProperty("TYPE", "Selector", hValueTable)
                ValueTable.ValueTable_Save(hValueTable)

                Response.Write("<script>self.close()</script>")
            Else
                Response.Write("<script>alert(" & ControlChars.Quote & "Error running openssl.exe." & ControlChars.Quote & ")</script>")

            End If


            ValueTable.ValueTable_Close(hValueTable)

        End If


    End Sub

    ''' <summary>
    ''' The domain is read from the request again with the same shape as in CreateSelector.
    ''' </summary>
    Private Function GetSelectorKeyFilename(selectorName As String) As String
        Dim domain As String = Me.ParseRequestArgument("Domain", SessionValidation.ArgumentShape.StandardString, "")
        Return selectorName & "-" & domain & ".key"
    End Function

End Class
End Namespace
