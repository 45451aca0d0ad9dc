' Replacement of the server's domains: the Domains table (DomainID, AccountName, DomainName, Status, RedirectionStatus, RedirectionHosts).
Namespace CylaTia.Administration
    Public Class Domain
        Public DomainID As String = ""
        Public AccountName As String = ""
        Public DomainName As String = ""
        Public Status As Integer = -1
        Public DomainRedirectionHosts As String = ""
        Public DomainRedirectionStatus As Integer = -1

        Public Function FindFirstDomain() As Boolean
            Throw New NotImplementedException("E: domain search")
        End Function

        Public Function FindNextDomain() As Boolean
            Throw New NotImplementedException("E: domain search")
        End Function

        Public Shared Function DomainExists(ByVal sDomainName As String, ByRef sDomainId As String, ByVal sMachine As String) As Boolean
            Throw New NotImplementedException("D: domains")
        End Function

        Public Shared Function GetPostofficeDomains(ByVal sPostoffice As String) As List(Of Domain)
            Throw New NotImplementedException("C: domains")
        End Function

        Public Function GetFilteredListDataView(ByVal sPostoffice As String, ByVal sFilter As String) As DataView
            Throw New NotImplementedException("D: domains")
        End Function
    End Class
End Namespace
