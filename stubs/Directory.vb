' Replacement of the server's directory (address book) store: the Directory table (DirectoryEntryID,
' Postoffice, DisplayName, ResolveAddress, Photo). StoreLibrary and modDirectory work on one
' current entry per request thread: found by filter (StoreLibrary) or opened by its DLI, which is
' its DirectoryEntryID (modDirectory); property changes are written by DirectoryEntry_Commit.
Namespace CylaTia
    Partial Public Class Directory
        ''' <summary>The postoffice's entries whose display name or address holds sFilter: DirectoryEntryID, DisplayName, ResolveAddress.</summary>
        Public Function GetFilteredListDataView(ByVal sPostoffice As String, ByVal sFilter As String) As DataView
            Dim oResult As New DataTable("Directory")
            For Each sColumn As String In New String() {"DirectoryEntryID", "DisplayName", "ResolveAddress"}
                oResult.Columns.Add(sColumn, GetType(String))
            Next
            For Each oRow As DataRow In StoreLibrary.LoadEntries().Rows
                If Not String.Equals(oRow("Postoffice").ToString(), sPostoffice, StringComparison.OrdinalIgnoreCase) Then Continue For
                If Not String.IsNullOrEmpty(sFilter) AndAlso modEncoding.DecodeMIMEHeader(oRow("DisplayName").ToString(), "UTF-8").IndexOf(sFilter, StringComparison.OrdinalIgnoreCase) < 0 AndAlso oRow("ResolveAddress").ToString().IndexOf(sFilter, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                oResult.Rows.Add(oRow("DirectoryEntryID").ToString(), oRow("DisplayName").ToString(), oRow("ResolveAddress").ToString())
            Next
            Return oResult.DefaultView
        End Function
    End Class

    Public Class StoreLibrary
        <ThreadStatic> Private Shared oFilter As Dictionary(Of String, String)
        <ThreadStatic> Friend Shared oEntry As Dictionary(Of String, String)

        Friend Shared Function LoadEntries() As DataTable
            Return DataStore.LoadTable("Directory", "DirectoryEntryID", "Postoffice", "DisplayName", "ResolveAddress", "Photo")
        End Function

        ''' <summary>Makes the entry of this ID the current one; 0 when there is none.</summary>
        Friend Shared Function OpenEntry(ByVal sId As String, ByVal sPostoffice As String) As Long
            oEntry = Nothing
            For Each oRow As DataRow In LoadEntries().Rows
                If oRow("DirectoryEntryID").ToString() <> sId Then Continue For
                If sPostoffice IsNot Nothing AndAlso Not String.Equals(oRow("Postoffice").ToString(), sPostoffice, StringComparison.OrdinalIgnoreCase) Then Continue For
                oEntry = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each oColumn As DataColumn In oRow.Table.Columns
                    oEntry(oColumn.ColumnName) = oRow(oColumn).ToString()
                Next
                Return 1
            Next
            Return 0
        End Function

        Public Shared Function DirectoryEntry_Clear() As Long
            oEntry = Nothing
            Return 1
        End Function

        Public Shared Function Directory_ClearFilter() As Long
            oFilter = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Return 1
        End Function

        Public Shared Function Directory_SetFilterProperty(ByVal sName As String, ByVal sValue As String) As Long
            If oFilter Is Nothing Then Directory_ClearFilter()
            oFilter(sName) = sValue
            Return 1
        End Function

        ''' <summary>1 when the filter's DIRECTORYID (in its POSTOFFICE) names an entry, which becomes the current one.</summary>
        Public Shared Function Directory_GetEntry() As Long
            If oFilter Is Nothing OrElse Not oFilter.ContainsKey("DIRECTORYID") Then Return 0
            Return OpenEntry(oFilter("DIRECTORYID"), If(oFilter.ContainsKey("POSTOFFICE"), oFilter("POSTOFFICE"), Nothing))
        End Function

        ''' <summary>Writes the current entry's properties back into the Directory table.</summary>
        Public Shared Function DirectoryEntry_Commit() As Long
            If oEntry Is Nothing Then Return 0
            Dim oTable As DataTable = LoadEntries()
            For Each oRow As DataRow In oTable.Rows
                If oRow("DirectoryEntryID").ToString() = oEntry("DirectoryEntryID") AndAlso oRow("Postoffice").ToString() = oEntry("Postoffice") Then
                    For Each oColumn As DataColumn In oTable.Columns
                        oRow(oColumn) = oEntry(oColumn.ColumnName)
                    Next
                    DataStore.SaveTable(oTable)
                    Return 1
                End If
            Next
            Return 0
        End Function

        Public Shared Function Directory_FindClose() As Long
            oFilter = Nothing
            oEntry = Nothing
            Return 1
        End Function
    End Class

    Public Module modDirectory
        ''' <summary>The property's column: the contact photo (base64 text) is the Photo column.</summary>
        Private Function ColumnOf(ByVal sName As String) As String
            If String.Equals(sName, "PR_ATTACHMENT_CONTACTPHOTO", StringComparison.OrdinalIgnoreCase) Then Return "Photo"
            Return sName
        End Function

        ''' <summary>Opens the entry whose DLI (its DirectoryEntryID) is sDli as the current one; 0 when there is none.</summary>
        Public Function VB_Directory_OpenEntry(ByVal sDli As String, ByVal sMachine As String) As Long
            If String.IsNullOrEmpty(sDli) Then Return 0
            Return StoreLibrary.OpenEntry(sDli, Nothing)
        End Function

        Public Function VB_DirectoryEntry_GetProperty(ByVal sMachine As String, ByVal sName As String) As String
            If StoreLibrary.oEntry Is Nothing OrElse Not StoreLibrary.oEntry.ContainsKey(ColumnOf(sName)) Then Return ""
            Return StoreLibrary.oEntry(ColumnOf(sName))
        End Function

        ''' <summary>Changes the current entry's property until DirectoryEntry_Commit writes it.</summary>
        Public Function VB_DirectoryEntry_SetProperty(ByVal sMachine As String, ByVal sName As String, ByVal sValue As String) As Long
            If StoreLibrary.oEntry Is Nothing OrElse Not StoreLibrary.oEntry.ContainsKey(ColumnOf(sName)) Then Return 0
            StoreLibrary.oEntry(ColumnOf(sName)) = sValue
            Return 1
        End Function
    End Module
End Namespace
