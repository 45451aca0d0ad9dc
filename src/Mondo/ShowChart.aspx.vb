' Renders a column chart of delivery outcomes for one campaign of the signed-in account. Page_Load
' reads the campaign's tab-separated stats file, keeps the last status recorded for each recipient
' address, and counts the four known status codes. The counts and localized labels go to HTMLGraph
' as colon-joined strings, and its GetGraphHTML scales the bars and builds nested HTML tables that
' are written straight into the response. CampaignFilePath must resolve the file name before
' anything is read.
Imports CylaTia.Utilities
Imports System.Web

Namespace Mondo

Public Class ShowChart

    Inherits System.Web.UI.Page
    Dim g_postoffice As String

    ''' <summary>
    ''' These are the status codes found in the fourth tab-separated field of each stats line; any
    ''' other code is left out of all four totals.
    ''' </summary>
    Const SUCCESS = 1
    Const FAILED = 5
    Const DNS = 10
    Const NO_CONTACT = 11

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The session token is checked before the account name held in session is used to locate
        ' any file.
        SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))

        g_postoffice = Session("AUTH_ACCOUNT")

        Dim g_campaign As String = Request("Campaign")
        Dim Graph As New HTMLGraph()
        Dim reg As New RegistryAccess()
        ' Campaign files sit under the registry mail root, then the account folder, then
        ' STATSROOT\Campaigns; the trailing backslash lets CampaignFilePath append the campaign
        ' name directly.
        Dim g_campaignFolder As String = reg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Mail Root") + "\" + g_postoffice + "\STATSROOT\Campaigns\"
        Dim nTotalSuccess As Integer = 0
        Dim nTotalFailed As Integer = 0
        Dim nTotalDNS As Integer = 0
        Dim nTotalNoContact As Integer = 0
        Dim alAddress As New ArrayList
        Dim alStatusCode As New ArrayList
        Dim sResponse As String
        Try

            ' 1  Success  
            ' 5 Recipient had a problem  
            ' 10 An error occurred connecting to a domain 
            ' 11 The mail server could not be contacted

            sResponse = IO.File.ReadAllText(CampaignFilePath(g_campaignFolder, g_campaign))

        Catch ex As Exception

            ' Any failure, including a missing file or CampaignFilePath refusing the name, ends
            ' the request with an empty body.
            Exit Sub
        End Try

        ' Splitting on CR alone leaves the LF of a CRLF at the start of the next line, where it
        ' falls into field 0 and leaves fields 2 and 3 intact; lines with fewer than four fields
        ' are skipped.
        For Each sResponseLine As String In sResponse.Split(ControlChars.Cr)
            Dim sSummaryLines(1) As String
            If sResponseLine.Split(ControlChars.Tab).Length > 3 Then
                sSummaryLines(0) = sResponseLine.Split(ControlChars.Tab)(2)
                sSummaryLines(1) = sResponseLine.Split(ControlChars.Tab)(3)
                ' Only the last entry seen for an address is kept. For lines "a@x 5" then "a@x 1",
                ' the first pair is removed and "1" is appended, so a@x counts once, as a success.
                ' The two lists stay index-aligned because the status is removed at the address's
                ' index before the address itself.
                If alAddress.Contains(sSummaryLines(0)) Then
                    alStatusCode.RemoveAt(alAddress.IndexOf(sSummaryLines(0)))
                    alAddress.Remove(sSummaryLines(0))
                End If
                alAddress.Add(sSummaryLines(0))
                alStatusCode.Add(sSummaryLines(1))

            End If
        Next
        For iStatusCounter As Integer = 0 To alStatusCode.Count - 1

            ' The stored status is a string; the comparison with the numeric constant converts it,
            ' so "1" matches SUCCESS.
            If alStatusCode(iStatusCounter) = SUCCESS Then
                nTotalSuccess += 1
            ElseIf alStatusCode(iStatusCounter) = FAILED Then
                nTotalFailed += 1
            ElseIf alStatusCode(iStatusCounter) = DNS Then
                nTotalDNS += 1
            ElseIf alStatusCode(iStatusCounter) = NO_CONTACT Then
                nTotalNoContact += 1
            End If
        Next

        ' Values, labels and colours are each split on ":" and matched by position, so all three
        ' must list success, recipient failure, DNS failure and no contact in the same order.
        Graph.SetDataFromString(CStr(nTotalSuccess) + ":" + CStr(nTotalFailed) + ":" + CStr(nTotalDNS) + ":" + CStr(nTotalNoContact))
        Graph.SetLabelsFromString(uscToken.GetText("[ME_TXT-Success]") + ":" + uscToken.GetText("[ME_TXT-RecipientFailed]") + ":" + uscToken.GetText("[ME_TXT-DNSFailed]") + ":" + uscToken.GetText("[ME_TXT-ServerNotContactable]"))
        Graph.SetDataColorsFromString("green:red:blue:lightblue")
        ' The title is encoded here because GetGraphHTML inserts GraphTitle into the markup as
        ' given.
        Graph.GraphTitle = HttpUtility.HtmlEncode(g_campaign)
        Graph.Width = 400
        Graph.MaxChartHeight = 250
        Response.Write(Graph.GetGraphHTML)

    End Sub

    ''' <summary>
    ''' Resolves sFolder + sCampaign + ".txt" to a full path and throws UnauthorizedAccessException
    ''' if that path no longer starts with the resolved folder. For example, a campaign of "..\x"
    ''' resolves to STATSROOT\x.txt, which lies outside Campaigns.
    ''' </summary>
    Private Shared Function CampaignFilePath(ByVal sFolder As String, ByVal sCampaign As String) As String
        Dim sBase As String = IO.Path.GetFullPath(sFolder)
        Dim sPath As String = IO.Path.GetFullPath(sFolder + sCampaign + ".txt")
        If Not sPath.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then Throw New UnauthorizedAccessException()
        Return sPath
    End Function

End Class


' Very simple HTML based Column Chart
Public Class HTMLGraph

    ''' <summary>
    ''' These arrays are indexed by column. DataLabel sets the column count, so DataValues needs at
    ''' least as many entries, and so does DataValueColors when it holds more than one colour.
    ''' </summary>
    Public DataValues() As String
    Public DataLabel() As String
    Public DataValueColors() As String

    ''' <summary>
    ''' Pixels per unit of value; GetGraphHTML overwrites it when fitting the height bounds, so a
    ''' later call starts from the adjusted scale.
    ''' </summary>
    Public YScale As Double = 1
    Public Width As Integer = 0

    Public GraphTitle As String = ""
    Public CanvasWidth As String = "100%"

    Public HorizonatalAlignment As String = "CENTER"


    Public TitleAlignment As String = "CENTER"

    Public DataLabelStyle As String = "font-family:Arial;font-size:10pt; vertical-align:top; background-color:white;padding-left:2px;padding-right:2px;padding-bottom:1px;padding-top:2px"


    Public GraphTitleStyle As String = "font-family:Arial;font-size:14pt;color:black;margin-bottom:15px"
    Public GraphChartStyle As String = "padding-left:2px;padding-right:2px;padding-top:1px;"
    Public GraphStyle As String = "font-family:Arial;font-size:14pt;color:black;border:1;padding-bottom:4px;padding-top:10px"
    Public GraphColumnStyle As String = "font-family:Arial;font-size:10pt"
    ''' <summary>
    ''' Fallback bar colour, used only when DataValueColors holds a single entry.
    ''' </summary>
    Public Color As String = "blue"

    ''' <summary>
    ''' End colour of the vertical gradient filter; an empty string drops the filter and leaves only
    ''' the flat background colour.
    ''' </summary>
    Public GradientColor As String = "#494949"

    ''' <summary>
    ''' Pixel bounds for the tallest bar, where zero disables a bound; the maximum is applied after
    ''' the minimum, so it wins when the two conflict.
    ''' </summary>
    Public MaxChartHeight As Long = 300
    Public MinChartHeight As Long = 300


    Public MaxColumnWidth As Long = 100



    ''' <summary>
    ''' Seeds sample data so GetGraphHTML produces a chart before any setter is called; callers
    ''' overwrite these values.
    ''' </summary>
    Public Sub New()
        SetDataFromString("7000:1000:300:50")
        SetLabelsFromString("Label 1:Label 2:Label 3:Label 4")
        SetDataColorsFromString("green:red:blue:lightblue")
        Me.GraphTitle = "My Graph Title"
        Me.Width = 500
    End Sub

    Public Function SetLabelsFromString(ByVal sLabels As String) As Long
        Me.DataLabel = Split(sLabels, ":")
    End Function

    Public Function SetDataFromString(ByVal sValues As String) As Long
        Me.DataValues = Split(sValues, ":")
    End Function

    Public Function SetDataColorsFromString(ByVal sColors As String) As Long
        Me.DataValueColors = Split(sColors, ":")
    End Function

    ''' <summary>
    ''' Returns False if opening or writing the file throws; GetGraphHTML runs before the Try, so
    ''' its own errors still propagate.
    ''' </summary>
    Public Function SaveAsHTML(ByVal FileName As String) As Boolean
        Dim strHTML As String
        strHTML = GetGraphHTML()
        Dim objWriter As IO.StreamWriter

        Try
            objWriter = New IO.StreamWriter(FileName)
            objWriter.Write(strHTML)
            objWriter.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetGraphHTML() As String

        ' Calculate Percentage width
        Dim ColumnWidthPercentage As Double
        Dim MaxVal As Double
        Dim Val As Long

        Dim iCount As Long
        Dim nPixels As Long

        ' UBound gives the last index, so four labels give Count 3 and each loop runs over indices
        ' 0 to 3.
        Dim Count As Long = UBound(DataLabel)
        MaxVal = 0
        For iCount = 0 To Count
            ' CLng throws on non-numeric text, so every value must be a number string.
            Val = CLng(DataValues(iCount))
            If Val > MaxVal Then MaxVal = Val
        Next
        ' Example with the minimum at 300 and the maximum at 250. If the largest value is 1000,
        ' YScale becomes 0.25 and the tallest bar is 250 px. If the largest value is 40, YScale
        ' becomes 7.5, then the maximum check sees a 300 px bar and brings YScale down to 6.25.
        If MaxVal > 0 Then
            'Set the scale so chart is at least Minimum Height
            If MinChartHeight > 0 And MinChartHeight > (MaxVal * YScale) Then YScale = MinChartHeight / MaxVal
            'Set the scale so chart is no more than Maximum Height
            If MaxChartHeight > 0 AndAlso MaxVal * YScale > MaxChartHeight Then YScale = MaxChartHeight / MaxVal
        End If


        Dim Html As String = ""

        Html = Html + "<STYLE>"
        Html = Html + ".DataLabel {" + Me.DataLabelStyle + "}"
        Html = Html + ".GraphTitle {" + Me.GraphTitleStyle + " }"
        Html = Html + ".Graph {" + Me.GraphStyle + "}"
        Html = Html + ".GraphColumn {" + Me.GraphColumnStyle + "}"
        Html = Html + ".GraphChart {" + Me.GraphChartStyle + "}"
        Html = Html + "</STYLE>"


        Html = Html + "<TABLE class=""Graph"" CELLPADDING=0 CELLSPACING=0 WIDTH=" + Me.CanvasWidth + ">"
        Html = Html + "<TR>"
        Html = Html + "<TD ALIGN=""" + Me.HorizonatalAlignment + """>"

        ' The title row is emitted only for a non-empty title, and its text is inserted without
        ' encoding.
        If Me.GraphTitle <> "" Then

            Html = Html + "<TABLE class=""GraphTitle"" CELLPADDING=0 CELLSPACING=0 WIDTH=100%>"
            Html = Html + "<TR>"
            Html = Html + "<TD ALIGN=""" + Me.TitleAlignment + """>"
            Html = Html + Me.GraphTitle
            Html = Html + "</TD>"
            Html = Html + "</TR>"
            Html = Html + "</TABLE>"

        End If

        Html = Html + "<TABLE  class=""GraphChart""  CELLPADDING=0 CELLSPACING=0 WIDTH=" + CStr(Me.Width) + ">"
        Html = Html + "<TR>"

        ColumnWidthPercentage = 0
        ' Each column gets an equal share: Width 400 with four columns gives (400 / 4) / 400 * 100
        ' = 25 percent; with Width 0 the percentage stays 0.
        If (Me.Width > 0 AndAlso Count >= 0) Then ColumnWidthPercentage = ((Me.Width / (Count + 1)) / Me.Width) * 100

        For iCount = 0 To Count
            Val = CLng(DataValues(iCount))
            ' The bar height is the scaled value rounded: 1000 at YScale 0.25 gives 250 px, and 33
            ' gives 8.25, rounded to 8.
            nPixels = CLng(Val * YScale)
            ' A zero or negative value gets an empty cell, so the column keeps its width without a
            ' bar.
            If Val > 0 Then
                Dim GradientStr As String
                Dim ColumnColor As String
                ColumnColor = Me.Color
                ' With more than one colour, each column takes the colour at its own index; a
                ' single colour string falls back to Color.
                If UBound(DataValueColors) > 0 Then ColumnColor = DataValueColors(iCount)

                GradientStr = ";"
                ' The DXImageTransform filter runs from the column colour to GradientColor;
                ' background-color is set as well, so a flat colour shows wherever the filter is
                ' not applied.
                If Not Me.GradientColor = "" Then GradientStr = "filter:progid:DXImageTransform.Microsoft.Gradient(GradientType=0, StartColorStr='" + ColumnColor + "', EndColorStr='" + Me.GradientColor + "');"

                Html = Html + "<TD class=""GraphColumn"" VALIGN=BOTTOM WIDTH=" + CStr(ColumnWidthPercentage) + "% >" + "<CENTER>" + _
                                 "<DIV style=""color:white;padding-top:2px;" + GradientStr + "height:" + CStr(nPixels) + ";background-color:" + _
                                    ColumnColor + ";top:0"">" + CStr(Val) + "</DIV></CENTER>" + _
                                 "</TD>"
            Else
                Html = Html + "<TD  class=""GraphColumn"" VALIGN=BOTTOM WIDTH=" + CStr(ColumnWidthPercentage) + "% >&nbsp;</TD>"
            End If
        Next

        Html = Html + "</TR>"
        Html = Html + "<TR>"

        ' The second row holds one label per column at the same width percentage, inserted without
        ' encoding.
        For iCount = 0 To Count
            Html = Html + "<TD class=""DataLabel"" WIDTH=" + CStr(ColumnWidthPercentage) + "% >" + "<CENTER>" + _
                             Me.DataLabel(iCount) + "</CENTER>" + _
                         "</TD>"
        Next
        Html = Html + "</TR>"
        Html = Html + "</TABLE>"

        Html = Html + "</TD>"
        Html = Html + "</TR>"
        Html = Html + "</TABLE>"

        Return Html

    End Function


End Class
End Namespace
