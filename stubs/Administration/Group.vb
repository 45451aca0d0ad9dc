' Replacement of the server's groups.
Namespace CylaTia.Administration
    Public Class Group
        Public Function GetFilteredListDataView(ByVal sPostoffice As String, ByVal sFilter As String) As DataView
            Throw New NotImplementedException("D: groups")
        End Function
    End Class
End Namespace
