' Replacement of the server's login store (continued): adding and removing a mailbox's login in the Logins table.
Namespace CylaTia.Administration
    Partial Public Class Login
        ''' <summary>True when the postoffice has a login of that name.</summary>
        Public Shared Function LoginExists(ByVal sUsername As String, ByVal sPostoffice As String) As Boolean
            Return FindLogin(LoadLogins(), sUsername, sPostoffice) IsNot Nothing
        End Function

        Private Shared Function FindLogin(ByVal oTable As DataTable, ByVal sUsername As String, ByVal sPostoffice As String) As DataRow
            For Each oRow As DataRow In oTable.Rows
                If String.Equals(oRow("Postoffice"), sPostoffice, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(oRow("Username"), sUsername, StringComparison.OrdinalIgnoreCase) Then Return oRow
            Next
            Return Nothing
        End Function

        ''' <summary>Adds the login; False when the postoffice already has one of that name.</summary>
        Public Shared Function AddLogin(ByVal sUsername As String, ByVal sPostoffice As String, ByVal sPassword As String, ByVal sRights As String, ByVal iStatus As Integer, ByVal sDescription As String) As Boolean
            Dim oTable As DataTable = LoadLogins()
            If FindLogin(oTable, sUsername, sPostoffice) IsNot Nothing Then Return False
            oTable.Rows.Add(sPostoffice, sUsername, sPassword, sRights, CStr(iStatus), sDescription, "")
            DataStore.SaveTable(oTable)
            Return True
        End Function

        ''' <summary>Removes the login; False when there is none.</summary>
        Public Shared Function RemoveLogin(ByVal sUsername As String, ByVal sPostoffice As String) As Boolean
            Dim oTable As DataTable = LoadLogins()
            Dim oRow As DataRow = FindLogin(oTable, sUsername, sPostoffice)
            If oRow Is Nothing Then Return False
            oTable.Rows.Remove(oRow)
            DataStore.SaveTable(oTable)
            Return True
        End Function
    End Class
End Namespace
