' Replacement of the server's groups: the Groups table (AccountName, GroupName, GroupStatus, RecipientAddress).
Namespace CylaTia.Administration
    Public Class Group
        ''' <summary>The postoffice's groups whose name or address holds sFilter: GroupName, GroupStatus, RecipientAddress.</summary>
        Public Function GetFilteredListDataView(ByVal sPostoffice As String, ByVal sFilter As String) As DataView
            Dim oResult As New DataTable("Groups")
            For Each sColumn As String In New String() {"GroupName", "GroupStatus", "RecipientAddress"}
                oResult.Columns.Add(sColumn, GetType(String))
            Next
            For Each oRow As DataRow In DataStore.LoadTable("Groups", "AccountName", "GroupName", "GroupStatus", "RecipientAddress").Rows
                If Not String.Equals(oRow("AccountName").ToString(), sPostoffice, StringComparison.OrdinalIgnoreCase) Then Continue For
                If Not String.IsNullOrEmpty(sFilter) AndAlso oRow("GroupName").ToString().IndexOf(sFilter, StringComparison.OrdinalIgnoreCase) < 0 AndAlso oRow("RecipientAddress").ToString().IndexOf(sFilter, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                oResult.Rows.Add(oRow("GroupName").ToString(), oRow("GroupStatus").ToString(), oRow("RecipientAddress").ToString())
            Next
            Return oResult.DefaultView
        End Function
    End Class
End Namespace
