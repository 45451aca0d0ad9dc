' Stand-in for the ad service: campaigns (the Campaigns table: Name) and their ordered banners (the
' Banners table: Campaign, Name, Image, Link, Target, Duration, Position). Failures throw an
' exception whose message is a [ME_TXT-...] token.
Namespace CylaTia.Advertising
    Public Class Campaign
        Friend Shared Function LoadCampaigns() As DataTable
            Return DataStore.LoadTable("Campaigns", "Name")
        End Function

        Friend Shared Function FindCampaign(ByVal oTable As DataTable, ByVal sName As String) As DataRow
            For Each oRow As DataRow In oTable.Rows
                If String.Equals(oRow("Name"), sName, StringComparison.OrdinalIgnoreCase) Then Return oRow
            Next
            Return Nothing
        End Function

        ''' <summary>The campaign row, or the CampaignNotFound failure.</summary>
        Friend Shared Function GetCampaign(ByVal oTable As DataTable, ByVal sName As String) As DataRow
            Dim oRow As DataRow = FindCampaign(oTable, sName)
            If oRow Is Nothing Then Throw New Exception("[ME_TXT-CampaignNotFound]")
            Return oRow
        End Function

        Private Shared Sub CheckNewName(ByVal oTable As DataTable, ByVal sName As String)
            If String.IsNullOrEmpty(sName) Then Throw New Exception("[ME_TXT-CampaignNameRequired]")
            If FindCampaign(oTable, sName) IsNot Nothing Then Throw New Exception("[ME_TXT-CampaignExists]")
        End Sub

        ''' <summary>The campaigns: Name.</summary>
        Public Function ListCampaigns() As DataView
            Return LoadCampaigns().DefaultView
        End Function

        Public Function Add(ByVal sName As String) As Long
            Dim oTable As DataTable = LoadCampaigns()
            CheckNewName(oTable, sName)
            oTable.Rows.Add(sName)
            DataStore.SaveTable(oTable)
            Return 1
        End Function

        ''' <summary>Renames the campaign and moves its banners with it.</summary>
        Public Function Rename(ByVal sName As String, ByVal sNewName As String) As Long
            Dim oTable As DataTable = LoadCampaigns()
            Dim oRow As DataRow = GetCampaign(oTable, sName)
            If Not String.Equals(sName, sNewName, StringComparison.OrdinalIgnoreCase) Then CheckNewName(oTable, sNewName)
            oRow("Name") = sNewName
            DataStore.SaveTable(oTable)
            Dim oBanners As DataTable = Banner.LoadBanners()
            For Each oBanner As DataRow In Banner.CampaignBanners(oBanners, sName)
                oBanner("Campaign") = sNewName
            Next
            DataStore.SaveTable(oBanners)
            Return 1
        End Function

        ''' <summary>Deletes the campaign with its banners.</summary>
        Public Function Delete(ByVal sName As String) As Long
            Dim oTable As DataTable = LoadCampaigns()
            oTable.Rows.Remove(GetCampaign(oTable, sName))
            DataStore.SaveTable(oTable)
            Dim oBanners As DataTable = Banner.LoadBanners()
            For Each oBanner As DataRow In Banner.CampaignBanners(oBanners, sName)
                oBanners.Rows.Remove(oBanner)
            Next
            DataStore.SaveTable(oBanners)
            Return 1
        End Function

        ''' <summary>The campaign's banners in order, one ELEMENT each (NAME, IMG, HREF, TARGET, DURATION).</summary>
        Public Function GetCampaignXML(ByVal sName As String) As String
            GetCampaign(LoadCampaigns(), sName)
            Dim oXml As New System.Text.StringBuilder
            For Each oRow As DataRow In Banner.CampaignBanners(Banner.LoadBanners(), sName)
                oXml.Append("<ELEMENT ID=""" & HttpUtility.HtmlEncode(oRow("Name")) & """>" & vbNewLine)
                oXml.Append("<NAME>" & HttpUtility.HtmlEncode(oRow("Name")) & "</NAME>" & vbNewLine)
                oXml.Append("<IMG>" & HttpUtility.HtmlEncode(oRow("Image")) & "</IMG>" & vbNewLine)
                oXml.Append("<HREF>" & HttpUtility.HtmlEncode(oRow("Link")) & "</HREF>" & vbNewLine)
                oXml.Append("<TARGET>" & HttpUtility.HtmlEncode(oRow("Target")) & "</TARGET>" & vbNewLine)
                oXml.Append("<DURATION>" & HttpUtility.HtmlEncode(oRow("Duration")) & "</DURATION>" & vbNewLine)
                oXml.Append("</ELEMENT>" & vbNewLine)
            Next
            Return oXml.ToString()
        End Function
    End Class

    ''' <summary>One banner of Campaign; a detail left Nothing is kept as stored by UpdateDetails.</summary>
    Public Class Banner
        Public Campaign As String = ""
        Public Name As String = Nothing
        Public Image As String = Nothing
        Public Link As String = Nothing
        Public Target As String = Nothing
        Public Duration As String = Nothing

        Friend Shared Function LoadBanners() As DataTable
            Return DataStore.LoadTable("Banners", "Campaign", "Name", "Image", "Link", "Target", "Duration", "Position")
        End Function

        ''' <summary>The campaign's banners, ordered by Position.</summary>
        Friend Shared Function CampaignBanners(ByVal oTable As DataTable, ByVal sCampaign As String) As List(Of DataRow)
            Dim oRows As New List(Of DataRow)
            For Each oRow As DataRow In oTable.Rows
                If String.Equals(oRow("Campaign"), sCampaign, StringComparison.OrdinalIgnoreCase) Then oRows.Add(oRow)
            Next
            oRows.Sort(Function(a, b) CInt(a("Position")).CompareTo(CInt(b("Position"))))
            Return oRows
        End Function

        ''' <summary>The campaign's banners in order, after checking that the campaign exists.</summary>
        Private Function Banners(ByVal oTable As DataTable) As List(Of DataRow)
            Advertising.Campaign.GetCampaign(Advertising.Campaign.LoadCampaigns(), Me.Campaign)
            Return CampaignBanners(oTable, Me.Campaign)
        End Function

        Private Shared Function IndexOf(ByVal oRows As List(Of DataRow), ByVal sName As String) As Integer
            Dim iIndex As Integer = oRows.FindIndex(Function(o) String.Equals(o("Name"), sName, StringComparison.OrdinalIgnoreCase))
            If iIndex < 0 Then Throw New Exception("[ME_TXT-BannerNotFound]")
            Return iIndex
        End Function

        ''' <summary>Writes the rows' order back as their positions.</summary>
        Private Shared Sub SaveOrder(ByVal oTable As DataTable, ByVal oRows As List(Of DataRow))
            For iIndex As Integer = 0 To oRows.Count - 1
                oRows(iIndex)("Position") = CStr(iIndex)
            Next
            DataStore.SaveTable(oTable)
        End Sub

        ''' <summary>Adds the banner at the end of the campaign, with the details set.</summary>
        Public Function Add(ByVal sName As String) As Long
            Dim oTable As DataTable = LoadBanners()
            Dim oRows As List(Of DataRow) = Banners(oTable)
            If String.IsNullOrEmpty(sName) Then Throw New Exception("[ME_TXT-BannerNameRequired]")
            If oRows.Exists(Function(o) String.Equals(o("Name"), sName, StringComparison.OrdinalIgnoreCase)) Then Throw New Exception("[ME_TXT-BannerExists]")
            oTable.Rows.Add(Campaign, sName, If(Image, ""), If(Link, ""), If(Target, ""), If(Duration, ""), CStr(oRows.Count))
            DataStore.SaveTable(oTable)
            Return 1
        End Function

        Public Function Delete(ByVal sName As String) As Long
            Dim oTable As DataTable = LoadBanners()
            Dim oRows As List(Of DataRow) = Banners(oTable)
            Dim iIndex As Integer = IndexOf(oRows, sName)
            oTable.Rows.Remove(oRows(iIndex))
            oRows.RemoveAt(iIndex)
            SaveOrder(oTable, oRows)
            Return 1
        End Function

        ''' <summary>Moves the banner one place up; 0 when it is first.</summary>
        Public Function Promote(ByVal sName As String) As Long
            Return Move(sName, -1)
        End Function

        ''' <summary>Moves the banner one place down; 0 when it is last.</summary>
        Public Function Demote(ByVal sName As String) As Long
            Return Move(sName, 1)
        End Function

        Private Function Move(ByVal sName As String, ByVal iStep As Integer) As Long
            Dim oTable As DataTable = LoadBanners()
            Dim oRows As List(Of DataRow) = Banners(oTable)
            Dim iIndex As Integer = IndexOf(oRows, sName)
            If iIndex + iStep < 0 OrElse iIndex + iStep >= oRows.Count Then Return 0
            Dim oRow As DataRow = oRows(iIndex)
            oRows.RemoveAt(iIndex)
            oRows.Insert(iIndex + iStep, oRow)
            SaveOrder(oTable, oRows)
            Return 1
        End Function

        ''' <summary>Stores the details that are set (a non-empty Name renames the banner).</summary>
        Public Function UpdateDetails(ByVal sName As String) As Long
            Dim oTable As DataTable = LoadBanners()
            Dim oRows As List(Of DataRow) = Banners(oTable)
            Dim oRow As DataRow = oRows(IndexOf(oRows, sName))
            If Not String.IsNullOrEmpty(Name) AndAlso Not String.Equals(Name, sName, StringComparison.OrdinalIgnoreCase) Then
                If oRows.Exists(Function(o) String.Equals(o("Name"), Name, StringComparison.OrdinalIgnoreCase)) Then Throw New Exception("[ME_TXT-BannerExists]")
            End If
            If Not String.IsNullOrEmpty(Name) Then oRow("Name") = Name
            If Image IsNot Nothing Then oRow("Image") = Image
            If Link IsNot Nothing Then oRow("Link") = Link
            If Target IsNot Nothing Then oRow("Target") = Target
            If Duration IsNot Nothing Then oRow("Duration") = Duration
            DataStore.SaveTable(oTable)
            Return 1
        End Function

        ''' <summary>Fills in the banner's details.</summary>
        Public Function GetDetails(ByVal sName As String) As Long
            Dim oRows As List(Of DataRow) = Banners(LoadBanners())
            Dim oRow As DataRow = oRows(IndexOf(oRows, sName))
            Name = oRow("Name")
            Image = oRow("Image")
            Link = oRow("Link")
            Target = oRow("Target")
            Duration = oRow("Duration")
            Return 1
        End Function
    End Class
End Namespace
