Option Compare Text

Imports System.Web.UI.WebControls
Imports CylaTia.Administration

Namespace Mondo
Partial Public Class Distributions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The session's account name, which also serves as the folder name under the mail root.
    ''' </summary>
    Private g_postoffice As String
    ''' <summary>
    ''' Ends with a backslash, so a campaign name plus ".txt" can be appended to it directly to give
    ''' a full file path.
    ''' </summary>
    Private g_campaignDir As String

    Public gSession_LANG As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Len(Session("AUTH_ACCOUNT")) <= 0 Then
            Server.Transfer("Timeout.aspx")
        End If

        Utilities.SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))

        g_postoffice = Session("AUTH_ACCOUNT")

        Dim oReg As New RegistryAccess
        ' Rebuilt on every request, postbacks included, because the click handlers below read this
        ' path; for example, a Mail Root of C:\Mail and account acme give
        ' C:\Mail\acme\STATSROOT\Campaigns\.
        g_campaignDir = oReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Mail Root") & "\" & g_postoffice & "\STATSROOT\Campaigns\"

        gSession_LANG = Session("lang")

        ' Reset on every request, so an error message added by ClearCampaign shows only for that
        ' one postback.
        litInstructions.Text = uscToken.GetText("[ME_TXT-DistributionListInstructions]") & "<BR>"

        If Not IsPostBack Then

            cmdClearCampaign.Text = uscToken.GetText("[ME_TXT-ClearCampaign]")
            cmdDownloadCampaign.Text = uscToken.GetText("[ME_TXT-DownloadCampaign]")
            ' If the user cancels the browser confirm, it returns false and the postback does not
            ' happen.
            cmdClearCampaign.OnClientClick = "return confirm('" & uscToken.GetText("[ME_TXT-ConfirmClearCampaign]") & "');"

            lstDataSelection.Items.Clear()

            ' Display text is translated, while each value is a fixed key that does not depend on
            ' the language.
            lstDataSelection.Items.Add(New ListItem(uscToken.GetText("[ME_TXT-Summary]") & ": " & uscToken.GetText("[ME_TXT-Graph]"), "Graph"))
            lstDataSelection.Items.Add(New ListItem(uscToken.GetText("[ME_TXT-Results]") & ": " & uscToken.GetText("[ME_TXT-All]"), "All"))
            lstDataSelection.Items.Add(New ListItem(uscToken.GetText("[ME_TXT-Results]") & ": " & uscToken.GetText("[ME_TXT-Success]"), "Success"))
            lstDataSelection.Items.Add(New ListItem(uscToken.GetText("[ME_TXT-Results]") & ": " & uscToken.GetText("[ME_TXT-RecipientFailed]"), "RecipientFailed"))
            lstDataSelection.Items.Add(New ListItem(uscToken.GetText("[ME_TXT-Results]") & ": " & uscToken.GetText("[ME_TXT-DNSFailed]"), "DNSFailed"))
            lstDataSelection.Items.Add(New ListItem(uscToken.GetText("[ME_TXT-Results]") & ": " & uscToken.GetText("[ME_TXT-ServerNotContactable]"), "ServerNotContactable"))

            ddlCampaigns.Items.Clear()

            Try
                ' Lists only files directly in the campaign folder and strips their extensions;
                ' any error, such as a missing folder, is ignored and leaves the list empty.
                For Each sName As String In FileIO.FileSystem.GetFiles(g_campaignDir)
                    ddlCampaigns.Items.Add(IO.Path.GetFileNameWithoutExtension(sName))
                Next
            Catch ex As Exception
            End Try

            ' With no campaigns there is nothing to clear, download or show, so the related
            ' controls are turned off.
            If ddlCampaigns.Items.Count = 0 Then
                cmdClearCampaign.Enabled = False
                cmdDownloadCampaign.Enabled = False
                pnlResultsPanel.Visible = False
                ddlCampaigns.Enabled = False
            End If

            ddlCampaigns.SelectedIndex = 0

        End If

    End Sub

    ''' <summary>
    ''' The file is deleted before the list changes, so if deletion fails the message is appended to
    ''' the instructions and the list stays as it was.
    ''' </summary>
    Protected Sub ClearCampaign(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClearCampaign.Click
        If Utilities.FormValidationFailed(Request, Session.SessionID, Session("ME_VALIDATIONTOKEN")) Then
            Return
        End If

        Try
            ' Assumes the ".txt" extension, even though the list was filled from files of any
            ' extension.
            FileIO.FileSystem.DeleteFile(g_campaignDir & ddlCampaigns.SelectedValue & ".txt")
        Catch ex As Exception
            litInstructions.Text &= ex.Message & "<BR>"
            Return
        End Try

        Dim sCampaign As String = ddlCampaigns.SelectedValue
        ' Items were added with the name as both text and value, so removing by the name string
        ' matches the right entry; the selection is cleared first so no removed item stays
        ' selected.
        ddlCampaigns.ClearSelection()
        ddlCampaigns.Items.Remove(sCampaign)

        ' Removing the last campaign puts the page in the same disabled state Load uses for an
        ' empty folder.
        If ddlCampaigns.Items.Count = 0 Then
            cmdClearCampaign.Enabled = False
            cmdDownloadCampaign.Enabled = False
            pnlResultsPanel.Visible = False
            ddlCampaigns.Enabled = False
        End If
    End Sub

    Protected Sub DownloadCampaign(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDownloadCampaign.Click
        If Utilities.FormValidationFailed(Request, Session.SessionID, Session("ME_VALIDATIONTOKEN")) Then
            Return
        End If

        Dim sFile As String = ddlCampaigns.SelectedValue & ".txt"

        ' Option Compare Text makes InStr case-insensitive, so "FIREFOX" matches "Firefox"; IE
        ' before version 11 gets a URL-encoded name with "+" turned into "%20", because UrlEncode
        ' writes spaces as "+".
        If InStr(Me.Request.Browser.Browser, "IE") <> 0 AndAlso Me.Request.Browser.MajorVersion < 11 Then
            Response.AddHeader("Content-Disposition", "attachment; filename=""" & Replace(Server.UrlEncode(sFile), "+", "%20", 1, -1, CompareMethod.Binary) & """")
        ElseIf InStr(Me.Request.Browser.Browser, "FIREFOX") <> 0 Then
            ' The Firefox, Opera, Safari and default branches all send the raw file name in the
            ' same way.
            Response.AddHeader("Content-Disposition", "attachment; filename=""" & sFile & """")
        ElseIf InStr(Me.Request.Browser.Browser, "OPERA") <> 0 Then
            Response.AddHeader("Content-Disposition", "attachment; filename=""" & sFile & """")
        ElseIf InStr(Me.Request.Browser.Browser, "SAFARI") <> 0 Then
            Response.AddHeader("Content-Disposition", "attachment; filename=""" & sFile & """")
        Else
            Response.AddHeader("Content-Disposition", "attachment; filename=""" & sFile & """")
        End If

        ' Send the file to the browser
        Dim objInput As System.IO.BinaryReader

        objInput = New System.IO.BinaryReader(System.IO.File.OpenRead(g_campaignDir & ddlCampaigns.SelectedValue & ".txt"))

        Using objInput
            ' A non-empty file is written whole, then Response.End stops the page so no page HTML
            ' is added after the file bytes.
            If objInput.BaseStream.Length > 0 Then
                ' CInt throws an OverflowException for a file longer than Int32.MaxValue bytes.
                Me.Page.Response.BinaryWrite(objInput.ReadBytes(CInt(objInput.BaseStream.Length)))
                Me.Page.Response.End()
            End If
        End Using
    End Sub
End Class
End Namespace
