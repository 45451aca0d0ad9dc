' Replacement of the server's filter list table, for Request.GetFilters.
Namespace CylaTia.Administration
    Partial Public Class Settings
        Public Shared Function GetFilters(ByVal bFlag As Boolean, ByVal sPostoffice As String, ByVal sMailbox As String) As DataTable
            Throw New NotImplementedException("G: filters")
        End Function
    End Class
End Namespace
