''' <summary>
''' Creates and removes postoffices with their first domain and admin mailbox.
''' </summary>
Public Class Account
    ''' <summary>
    ''' 1 when the postoffice is made.
    ''' </summary>
    Public Shared Function Create(ByVal sPostoffice As String, ByVal sDomainName As String, ByVal sAdminPassword As String) As Long
        Throw New NotImplementedException("C: create postoffice")
    End Function

    Public Shared Function Remove(ByVal sPostoffice As String) As Boolean
        Throw New NotImplementedException("C: remove postoffice")
    End Function
End Class
