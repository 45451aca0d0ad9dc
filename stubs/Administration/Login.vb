' Replacement of the server's login store: the Logins table (Postoffice, Username, Password, Rights, Status, Description, TwoFactorKey).
Namespace CylaTia.Administration
    Partial Public Class Login
        Friend Shared Function LoadLogins() As DataTable
            Return DataStore.LoadTable("Logins", "Postoffice", "Username", "Password", "Rights", "Status", "Description", "TwoFactorKey")
        End Function

        ''' <summary>The postoffice's logins whose name or description holds sFilter: Username, Status, Rights, Description, DisplayName.</summary>
        Public Function GetFilteredListDataView(ByVal sPostoffice As String, ByVal sFilter As String, ByVal sSort As String) As DataView
            Dim oResult As New DataTable("Logins")
            For Each sColumn As String In New String() {"Username", "Status", "Rights", "Description", "DisplayName"}
                oResult.Columns.Add(sColumn, GetType(String))
            Next
            For Each oRow As DataRow In LoadLogins().Rows
                If Not String.Equals(oRow("Postoffice"), sPostoffice, StringComparison.OrdinalIgnoreCase) Then Continue For
                If Not String.IsNullOrEmpty(sFilter) AndAlso CStr(oRow("Username")).IndexOf(sFilter, StringComparison.OrdinalIgnoreCase) < 0 AndAlso CStr(oRow("Description")).IndexOf(sFilter, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                oResult.Rows.Add(oRow("Username"), oRow("Status"), oRow("Rights"), oRow("Description"), oRow("Description"))
            Next
            Return New DataView(oResult, "", sSort, DataViewRowState.CurrentRows)
        End Function

        ''' <summary>True, with the login's rights, when the postoffice has an enabled login of that name and password.</summary>
        Public Shared Function Authenticate(ByVal sUsername As String, ByVal sPostoffice As String, ByVal sPassword As String, ByRef sRights As String) As Boolean
            For Each oRow As DataRow In LoadLogins().Rows
                If String.Equals(oRow("Postoffice"), sPostoffice, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(oRow("Username"), sUsername, StringComparison.OrdinalIgnoreCase) Then
                    sRights = CStr(oRow("Rights"))
                    Return CStr(oRow("Status")) = "1" AndAlso CStr(oRow("Password")) = sPassword
                End If
            Next
            Return False
        End Function

        ''' <summary>The login's two-factor (TOTP) secret, or an empty string when it has none.</summary>
        Public Shared Function GetTwoFactorKey(ByVal sUsername As String, ByVal sPostoffice As String) As String
            For Each oRow As DataRow In LoadLogins().Rows
                If String.Equals(oRow("Postoffice"), sPostoffice, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(oRow("Username"), sUsername, StringComparison.OrdinalIgnoreCase) Then Return If(TryCast(oRow("TwoFactorKey"), String), "")
            Next
            Return ""
        End Function

        ''' <summary>Stores the login's two-factor secret (an empty one clears it).</summary>
        Public Shared Sub SetTwoFactorKey(ByVal sUsername As String, ByVal sPostoffice As String, ByVal sKey As String)
            Dim oLogins As DataTable = LoadLogins()
            For Each oRow As DataRow In oLogins.Rows
                If String.Equals(oRow("Postoffice"), sPostoffice, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(oRow("Username"), sUsername, StringComparison.OrdinalIgnoreCase) Then oRow("TwoFactorKey") = sKey
            Next
            DataStore.SaveTable(oLogins)
        End Sub

        ''' <summary>Clears the login's two-factor secret, so its next login is offered a new one (with or without bReset).</summary>
        Public Shared Sub TwoFactor_Clear(ByVal sUsername As String, ByVal sPostoffice As String, ByVal bReset As Boolean)
            SetTwoFactorKey(sUsername, sPostoffice, "")
        End Sub
    End Class
End Namespace
