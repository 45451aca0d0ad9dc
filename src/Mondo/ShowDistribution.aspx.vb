' Lists the recipients of one campaign with their last delivery status and list membership, and
' lets the user remove selected members. Page_Load looks up the list to decide whether removal is
' allowed, reads the campaign stats file through CampaignFilePath, and on first load binds
' GetDataSet's table to the grid, filtered by the "Table" request value. A failed file read or an
' empty grid ends the response with a "no items" page. RemoveMembers deletes the addresses of
' checked rows from the list.
Imports CylaTia.Utilities
Imports System.Web
Imports System.Web.UI.WebControls

Namespace Mondo

Public Class ShowDistribution
    Inherits System.Web.UI.Page
    Dim g_postoffice As String = ""
    Dim g_campaign As String = ""
    Dim g_bIsDBList As Boolean = False

    Const SUCCESS = 1
    Const FAILED = 5
    Const DNS = 10
    Const NO_CONTACT = 11

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))

        g_postoffice = Session("AUTH_ACCOUNT")
        g_campaign = Request("Campaign")

        Dim reg As New RegistryAccess()
        Dim g_campaignFolder As String = reg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Mail Root") + "\" + g_postoffice + "\STATSROOT\Campaigns\"
        Dim sTabularData As String = ""
        ' 0 shows every recipient; 1 to 4 select success, recipient failure, DNS failure and no
        ' contact, and 5 selects unknown codes, as mapped in GetDataSet.
        Dim nResponseType As Integer = Request("Table")
        Dim list = New CylaTia.Administration.List
        list.AccountName = g_postoffice
        list.ListName = g_campaign
        list.ListStatus = -1
        list.ListType = -1
        list.Password = ""
        list.GetList()

        ' Subscription mode 4 disables the remove button and makes GetDataSet skip the per-address
        ' membership lookups.
        g_bIsDBList = (list.SubScriptionMode = 4)

        If g_bIsDBList Then
            cmdRemoveAll.Enabled = False
        End If

        Try
            ' A failed read, including CampaignFilePath refusing the name, writes a bare "no
            ' items" page, and Response.End stops the request.
            sTabularData = IO.File.ReadAllText(CampaignFilePath(g_campaignFolder, g_campaign))
        Catch ex As Exception
            Response.Write("<head><link rel=""stylesheet"" type=""text/css"" href=""" + Session("skin").ToString + "me.css""></head>")
            Response.Write("<body>")
            Response.Write("<div class=""ME_FieldLabel"">" + uscToken.GetText("[ME_TXT-NoItemsToDisplay]") + "</p>")
            Response.Write("</body>")
            Response.End()
            Exit Sub
        End Try

        ' Binding happens only on first load; on postback the grid keeps its earlier rows, which
        ' RemoveMembers then reads.
        If Not Me.Page.IsPostBack Then
            dtgList.DataSource = GetDataSet(sTabularData, nResponseType)
            dtgList.Columns(1).HeaderText = uscToken.GetText("[ME_TXT-Recipient]")
            dtgList.Columns(2).HeaderText = uscToken.GetText("[ME_TXT-Results]")
            dtgList.Columns(3).HeaderText = uscToken.GetText("[ME_TXT-Status]")
            ' Index 4 needs five columns, so with exactly four the Try absorbs the out-of-range
            ' error.
            If dtgList.Columns.Count >= 4 Then
                Try
                    dtgList.Columns(4).HeaderText = uscToken.GetText("[ME_TXT-Other]")
                Catch ex As Exception

                End Try

            End If
            dtgList.DataBind()
            cmdRemoveAll.Text = uscToken.GetText("[ME_TXT-RemoveSelected]")

        End If

        ' This check also runs on postback, where the count comes from the rows the grid kept.
        If dtgList.Items.Count = 0 Then
            Response.Write("<head><link rel=""stylesheet"" type=""text/css"" href=""" + Session("skin").ToString + "me.css""></head>")
            Response.Write("<body>")
            Response.Write("<div class=""ME_FieldLabel"">" + uscToken.GetText("[ME_TXT-NoItemsToDisplay]") + "</p>")
            Response.Write("</body>")
            Response.End()
        End If
    End Sub

    Private Shared Function CampaignFilePath(ByVal sFolder As String, ByVal sCampaign As String) As String
        Dim sBase As String = IO.Path.GetFullPath(sFolder)
        Dim sPath As String = IO.Path.GetFullPath(sFolder + sCampaign + ".txt")
        If Not sPath.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then Throw New UnauthorizedAccessException()
        Return sPath
    End Function

    ''' <summary>
    ''' Builds a single table from the tab-separated stats text, where field 2 is the address and
    ''' field 3 the status code. Each address is reduced to its last line, and its code is mapped to
    ''' a localized label plus a category index. Rows whose category differs from SelectedTableIndex
    ''' are dropped.
    ''' </summary>
    Public Function GetDataSet(ByVal TabData As String, ByVal SelectedTableIndex As Integer) As DataSet
        Dim Results As New DataSet
        Dim table As New DataTable
        Dim AddressStatus As String = ""
        Dim htResults As New Collections.Hashtable
        Dim nStatusCode As Integer

        Dim iTableIndex As Integer
        Dim sAddress As String
        Dim sGroup As String

        table.Columns.Add("Recipient", GetType(System.String))
        table.Columns.Add("Results", GetType(System.String))
        table.Columns.Add("Status", GetType(System.String))
        table.Columns.Add("Response", GetType(System.String))

        ' One ListMember object is reused for every lookup; only Address and the two -1 filters
        ' are set again for each line.
        Dim listmember As New CylaTia.Administration.ListMember
        listmember.AccountName = g_postoffice
        listmember.ListName = g_campaign
        listmember.ListMemberType = -1
        listmember.Status = -1

        For Each sSummaryLine As String In TabData.Split(ControlChars.Cr)
            Dim sSummaryLines(1) As String

            If sSummaryLine.Split(ControlChars.Tab).Length > 3 Then

                sAddress = sSummaryLine.Split(ControlChars.Tab)(2)
                AddressStatus = sSummaryLine.Split(ControlChars.Tab)(3)
                listmember.ListMemberType = -1
                listmember.Status = -1
                listmember.Address = sAddress
                If Not g_bIsDBList Then
                    ' A return of 1 counts as subscribed and any other result as unsubscribed; the
                    ' lookup runs for every line, duplicates included.
                    If listmember.GetListMember() = 1 Then
                        sGroup = uscToken.GetText("[ME_TXT-Subscribed]")
                    Else
                        sGroup = uscToken.GetText("[ME_TXT-Unsubscribed]")
                    End If
                Else
                    sGroup = "-"
                End If

                sSummaryLines(0) = AddressStatus
                sSummaryLines(1) = sGroup

                ' A later line for the same address replaces the earlier one, so the last status
                ' wins.
                If Not htResults.ContainsKey(sAddress) Then
                    htResults.Add(sAddress, sSummaryLines)
                Else
                    htResults.Item(sAddress) = sSummaryLines
                End If
            End If
        Next

        iTableIndex = 0
        ' Hashtable keys come out in no defined order, so the row order does not follow the file.
        For Each sKey As String In htResults.Keys
            Dim Summary() As String
            Summary = htResults(sKey)
            Dim sGroupName As String = Summary(1)
            Dim sStatusCode As String = Summary(0)

            ' Only three values are supplied, so the fourth column, Response, stays empty.
            Dim row(2) As String

            nStatusCode = CInt(sStatusCode)

            If nStatusCode = SUCCESS Then
                iTableIndex = 1
                AddressStatus = uscToken.GetText("[ME_TXT-Success]")
            ElseIf nStatusCode = FAILED Then
                iTableIndex = 2
                AddressStatus = uscToken.GetText("[ME_TXT-RecipientFailed]")
            ElseIf nStatusCode = DNS Then
                iTableIndex = 3
                AddressStatus = uscToken.GetText("[ME_TXT-DNSFailed]")
            ElseIf nStatusCode = NO_CONTACT Then
                iTableIndex = 4
                AddressStatus = uscToken.GetText("[ME_TXT-ServerNotContactable]")
            Else
                AddressStatus = "?"
                iTableIndex = 5
            End If


            row(0) = sKey
            row(1) = AddressStatus
            row(2) = sGroupName

            ' For example, SelectedTableIndex 2 keeps only rows with status 5, while 0 keeps every
            ' row.
            If SelectedTableIndex = 0 Or SelectedTableIndex = iTableIndex Then
                table.Rows.Add(row)
            End If

        Next

        Results.Tables.Add(table)
        Return Results

    End Function
    ''' <summary>
    ''' Runs only after form validation passes. Cell 1 of each grid row supplies the address, and
    ''' each checked row's address is removed from the campaign's list. lblMessage appears if at
    ''' least one removal returned 1.
    ''' </summary>
    Protected Sub RemoveMembers(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemoveAll.Click
        'Go through all the list items, removing any that have selected.

        If Utilities.FormValidationFailed(Request, Me.Session.SessionID, Session("ME_VALIDATIONTOKEN")) Then Exit Sub

        Dim sEmail As String
        Dim bRemoved As Boolean = False
        Dim chkBox As CheckBox

        For Each dgItem As DataGridItem In dtgList.Items
            Dim listmember = New CylaTia.Administration.ListMember

            sEmail = dgItem.Cells(1).Text()
            chkBox = DirectCast(dgItem.FindControl("chkSelection"), CheckBox)

            If Not IsNothing(chkBox) And chkBox.Checked Then

                listmember.Address = sEmail
                listmember.AccountName = g_postoffice
                listmember.ListName = g_campaign
                listmember.ListMemberType = -1
                listmember.Status = -1

                If listmember.RemoveListMember() = 1 Then bRemoved = True

            End If

        Next
        If bRemoved Then lblMessage.Visible = True
    End Sub
End Class

''' <summary>
''' Holds the raw text of the file read by LoadTabFile; exceptions from the read propagate to the
''' caller.
''' </summary>
Public Class CampaignDataTabulator
    Private tabData As String = ""


    Public Sub LoadTabFile(ByVal filename As String)

        Me.tabData = IO.File.ReadAllText(filename)


    End Sub
End Class

End Namespace
