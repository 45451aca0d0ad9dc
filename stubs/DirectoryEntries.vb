' Replacement of the server's directory store (continued): a mailbox's entry added and removed with it.
Namespace CylaTia
    Partial Public Class Directory
        ''' <summary>Adds an entry to the postoffice's directory; answers its ID.</summary>
        Public Shared Function AddToDirectory(ByVal sPostoffice As String, ByVal sDisplayName As String, ByVal sResolveAddress As String) As String
            Dim oTable As DataTable = StoreLibrary.LoadEntries()
            Dim sId As String = Guid.NewGuid().ToString("N")
            oTable.Rows.Add(sId, sPostoffice, sDisplayName, sResolveAddress, "")
            DataStore.SaveTable(oTable)
            Return sId
        End Function

        ''' <summary>Removes the postoffice's entries that resolve to sResolveAddress (all of them when it is Nothing).</summary>
        Public Shared Sub RemoveFromDirectory(ByVal sPostoffice As String, ByVal sResolveAddress As String)
            Dim oTable As DataTable = StoreLibrary.LoadEntries()
            For Each oRow As DataRow In oTable.Select()
                If String.Equals(oRow("Postoffice"), sPostoffice, StringComparison.OrdinalIgnoreCase) AndAlso (sResolveAddress Is Nothing OrElse String.Equals(oRow("ResolveAddress"), sResolveAddress, StringComparison.OrdinalIgnoreCase)) Then oTable.Rows.Remove(oRow)
            Next
            DataStore.SaveTable(oTable)
        End Sub
    End Class
End Namespace
