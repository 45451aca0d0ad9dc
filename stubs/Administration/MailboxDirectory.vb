' Replacement of the server's link from a mailbox to its directory entry.
Namespace CylaTia.Administration
    Partial Public Class Mailbox
        Public Shared Function GetMailboxDLI(ByVal sPostoffice As String, ByVal sId As String) As String
            Throw New NotImplementedException("D: directory entries")
        End Function
    End Class
End Namespace
