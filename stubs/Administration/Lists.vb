' Replacement of the server's mailing lists (the Lists table: AccountName, ListName, Description,
' ListStatus, ListType, Password, SubScriptionMode) and their members (the ListMembers table:
' AccountName, ListName, Address, ListMemberType, Status).
Namespace CylaTia.Administration
    Public Class List
        Public AccountName As String = ""
        Public ListName As String = ""
        Public ListStatus As Integer = -1
        Public ListType As Integer = -1
        Public Password As String = ""
        Public SubScriptionMode As Integer = 0

        Friend Shared Function LoadLists() As DataTable
            Return DataStore.LoadTable("Lists", "AccountName", "ListName", "Description", "ListStatus", "ListType", "Password", "SubScriptionMode")
        End Function

        ''' <summary>1, with this list's details filled in, when the postoffice has a list of this name.</summary>
        Public Function GetList() As Long
            For Each oRow As DataRow In LoadLists().Rows
                If String.Equals(oRow("AccountName"), AccountName, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(oRow("ListName"), ListName, StringComparison.OrdinalIgnoreCase) Then
                    ListStatus = CInt(oRow("ListStatus"))
                    ListType = CInt(oRow("ListType"))
                    Password = oRow("Password")
                    SubScriptionMode = CInt(oRow("SubScriptionMode"))
                    Return 1
                End If
            Next
            Return 0
        End Function

        ''' <summary>The postoffice's lists whose name or description holds sFilter: ListName, Description, ListStatus, ListType.</summary>
        Public Function GetFilteredListDataView(ByVal sPostoffice As String, ByVal sFilter As String) As DataView
            Dim oResult As New DataTable("Lists")
            For Each sColumn As String In New String() {"ListName", "Description", "ListStatus", "ListType"}
                oResult.Columns.Add(sColumn, GetType(String))
            Next
            For Each oRow As DataRow In LoadLists().Rows
                If Not String.Equals(oRow("AccountName"), sPostoffice, StringComparison.OrdinalIgnoreCase) Then Continue For
                If Not String.IsNullOrEmpty(sFilter) AndAlso CStr(oRow("ListName")).IndexOf(sFilter, StringComparison.OrdinalIgnoreCase) < 0 AndAlso CStr(oRow("Description")).IndexOf(sFilter, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                oResult.Rows.Add(oRow("ListName"), oRow("Description"), oRow("ListStatus"), oRow("ListType"))
            Next
            Return oResult.DefaultView
        End Function
    End Class

    Public Class ListMember
        Public AccountName As String = ""
        Public ListName As String = ""
        Public Address As String = ""
        Public ListMemberType As Integer = -1
        Public Status As Integer = -1

        Private Function FindMember(ByVal oTable As DataTable) As DataRow
            For Each oRow As DataRow In oTable.Rows
                If String.Equals(oRow("AccountName"), AccountName, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(oRow("ListName"), ListName, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(oRow("Address"), Address, StringComparison.OrdinalIgnoreCase) Then Return oRow
            Next
            Return Nothing
        End Function

        Private Shared Function LoadMembers() As DataTable
            Return DataStore.LoadTable("ListMembers", "AccountName", "ListName", "Address", "ListMemberType", "Status")
        End Function

        ''' <summary>1, with the member's type and status filled in, when Address is a member of the list.</summary>
        Public Function GetListMember() As Long
            Dim oRow As DataRow = FindMember(LoadMembers())
            If oRow Is Nothing Then Return 0
            ListMemberType = CInt(oRow("ListMemberType"))
            Status = CInt(oRow("Status"))
            Return 1
        End Function

        ''' <summary>1 when Address was a member of the list and is removed.</summary>
        Public Function RemoveListMember() As Long
            Dim oTable As DataTable = LoadMembers()
            Dim oRow As DataRow = FindMember(oTable)
            If oRow Is Nothing Then Return 0
            oTable.Rows.Remove(oRow)
            DataStore.SaveTable(oTable)
            Return 1
        End Function
    End Class
End Namespace
