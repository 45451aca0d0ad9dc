' Replacement of the server's link from a mailbox to its directory entry: the Directory table's
' entry of the postoffice whose ResolveAddress is the mailbox's (its part before "@").
Namespace CylaTia.Administration
    Partial Public Class Mailbox
        ''' <summary>The DLI (DirectoryEntryID) of the mailbox's directory entry; "" when it has none.</summary>
        Public Shared Function GetMailboxDLI(ByVal sPostoffice As String, ByVal sId As String) As String
            If String.IsNullOrEmpty(sId) Then Return ""
            For Each oRow As DataRow In StoreLibrary.LoadEntries().Rows
                If Not String.Equals(oRow("Postoffice").ToString(), sPostoffice, StringComparison.OrdinalIgnoreCase) Then Continue For
                If String.Equals(oRow("ResolveAddress").ToString().Split("@"c)(0), sId, StringComparison.OrdinalIgnoreCase) Then Return oRow("DirectoryEntryID").ToString()
            Next
            Return ""
        End Function
    End Class
End Namespace
