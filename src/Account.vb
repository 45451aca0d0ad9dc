''' <summary>
''' Creates and removes postoffices with their first domain and admin mailbox.
''' </summary>
Public Class Account
    ''' <summary>
    ''' 1 when the postoffice is made, with the domain (if one is named) and the mailbox ADMIN
    ''' (rights ADMIN, the given password); 0 when the name or domain is taken or either fails.
    ''' </summary>
    Public Shared Function Create(ByVal sPostoffice As String, ByVal sDomainName As String, ByVal sAdminPassword As String) As Long
        If Not User.IsValidName(sPostoffice) OrElse CylaTia.Administration.Domain.DomainExists(sDomainName, "", "") Then Return 0
        If Not CylaTia.Administration.Postoffice.AddPostoffice(sPostoffice) Then Return 0

        Dim oAdmin As New UserObject("ADMIN", sPostoffice, sAdminPassword, "ADMIN", 1, False, "", False, 0, True, New List(Of String), "Postoffice Administrator", False)
        If (Not String.IsNullOrEmpty(sDomainName) AndAlso Not CylaTia.Administration.Domain.AddDomain(sPostoffice, sDomainName)) OrElse User.Create(oAdmin, "", "") <> 0 Then
            Remove(sPostoffice)
            Return 0
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Removes the postoffice with its mailboxes, domains, address maps and directory; False when there is none.
    ''' </summary>
    Public Shared Function Remove(ByVal sPostoffice As String) As Boolean
        If Not CylaTia.Administration.Postoffice.PostofficeExists(sPostoffice) Then Return False
        For Each oRow As DataRowView In New CylaTia.Administration.Login().GetFilteredListDataView(sPostoffice, "", "Username")
            User.Remove(oRow("Username"), sPostoffice)
        Next
        CylaTia.Administration.AddressMap.RemoveMailboxAddressMaps(Nothing, sPostoffice)
        CylaTia.Administration.Domain.RemovePostofficeDomains(sPostoffice)
        CylaTia.Directory.RemoveFromDirectory(sPostoffice, Nothing)
        Return CylaTia.Administration.Postoffice.RemovePostoffice(sPostoffice)
    End Function
End Class
