' Replacement of the server's domains: the Domains table (DomainID, AccountName, DomainName, Status, RedirectionStatus, RedirectionHosts).
Namespace CylaTia.Administration
    Partial Public Class Domain
        Public DomainID As String = ""
        Public AccountName As String = ""
        Public DomainName As String = ""
        Public Status As Integer = -1
        Public DomainRedirectionHosts As String = ""
        Public DomainRedirectionStatus As Integer = -1

        Private oFound As List(Of DataRow)
        Private iFound As Integer

        Friend Shared Function LoadDomains() As DataTable
            Return DataStore.LoadTable("Domains", "DomainID", "AccountName", "DomainName", "Status", "RedirectionStatus", "RedirectionHosts")
        End Function

        Private Shared Function FromRow(ByVal oRow As DataRow, ByVal oDomain As Domain) As Domain
            oDomain.DomainID = oRow("DomainID")
            oDomain.AccountName = oRow("AccountName")
            oDomain.DomainName = oRow("DomainName")
            oDomain.Status = CInt(oRow("Status"))
            oDomain.DomainRedirectionStatus = CInt(oRow("RedirectionStatus"))
            oDomain.DomainRedirectionHosts = oRow("RedirectionHosts")
            Return oDomain
        End Function

        ''' <summary>Starts a search for the domains like this one (an empty name or account, or a status of -1, matches all) and fills this one with the first.</summary>
        Public Function FindFirstDomain() As Boolean
            oFound = New List(Of DataRow)
            For Each oRow As DataRow In LoadDomains().Rows
                If AccountName <> "" AndAlso Not String.Equals(oRow("AccountName"), AccountName, StringComparison.OrdinalIgnoreCase) Then Continue For
                If DomainName <> "" AndAlso Not String.Equals(oRow("DomainName"), DomainName, StringComparison.OrdinalIgnoreCase) Then Continue For
                If Status <> -1 AndAlso CStr(oRow("Status")) <> CStr(Status) Then Continue For
                oFound.Add(oRow)
            Next
            iFound = -1
            Return FindNextDomain()
        End Function

        Public Function FindNextDomain() As Boolean
            If oFound Is Nothing OrElse iFound + 1 >= oFound.Count Then Return False
            iFound += 1
            FromRow(oFound(iFound), Me)
            Return True
        End Function

        Public Shared Function DomainExists(ByVal sDomainName As String, ByRef sDomainId As String, ByVal sMachine As String) As Boolean
            For Each oRow As DataRow In LoadDomains().Rows
                If String.Equals(oRow("DomainName"), sDomainName, StringComparison.OrdinalIgnoreCase) Then
                    sDomainId = oRow("DomainID")
                    Return True
                End If
            Next
            Return False
        End Function

        Public Shared Function GetPostofficeDomains(ByVal sPostoffice As String) As List(Of Domain)
            Dim oDomains As New List(Of Domain)
            For Each oRow As DataRow In LoadDomains().Rows
                If String.Equals(oRow("AccountName"), sPostoffice, StringComparison.OrdinalIgnoreCase) Then oDomains.Add(FromRow(oRow, New Domain))
            Next
            Return oDomains
        End Function

        ''' <summary>The postoffice's domains whose name holds sFilter: DomainName, Status, RedirectionStatus, RedirectionHosts.</summary>
        Public Function GetFilteredListDataView(ByVal sPostoffice As String, ByVal sFilter As String) As DataView
            Dim oResult As New DataTable("Domains")
            For Each sColumn As String In New String() {"DomainName", "Status", "RedirectionStatus", "RedirectionHosts"}
                oResult.Columns.Add(sColumn, GetType(String))
            Next
            For Each oDomain As Domain In GetPostofficeDomains(sPostoffice)
                If String.IsNullOrEmpty(sFilter) OrElse oDomain.DomainName.IndexOf(sFilter, StringComparison.OrdinalIgnoreCase) >= 0 Then oResult.Rows.Add(oDomain.DomainName, oDomain.Status, oDomain.DomainRedirectionStatus, oDomain.DomainRedirectionHosts)
            Next
            Return oResult.DefaultView
        End Function
    End Class
End Namespace
