' Replacement of the server's domains (continued): a postoffice's domains made with it and removed with it.
Namespace CylaTia.Administration
    Partial Public Class Domain
        ''' <summary>Adds an enabled domain to the postoffice; False when the name is empty or taken.</summary>
        Public Shared Function AddDomain(ByVal sPostoffice As String, ByVal sDomainName As String) As Boolean
            If String.IsNullOrEmpty(sDomainName) OrElse DomainExists(sDomainName, "", "") Then Return False
            Dim oTable As DataTable = LoadDomains()
            oTable.Rows.Add(Guid.NewGuid().ToString("N"), sPostoffice, sDomainName, "1", "0", "")
            DataStore.SaveTable(oTable)
            Return True
        End Function

        Public Shared Sub RemovePostofficeDomains(ByVal sPostoffice As String)
            Dim oTable As DataTable = LoadDomains()
            For Each oRow As DataRow In oTable.Select()
                If String.Equals(oRow("AccountName"), sPostoffice, StringComparison.OrdinalIgnoreCase) Then oTable.Rows.Remove(oRow)
            Next
            DataStore.SaveTable(oTable)
        End Sub
    End Class
End Namespace
