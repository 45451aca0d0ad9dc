' Replacement of the server's groups, mailing lists and list members.
Namespace CylaTia.Administration
    Public Class Group
        Public Function GetFilteredListDataView(ByVal sPostoffice As String, ByVal sFilter As String) As DataView
            Throw New NotImplementedException("D: groups")
        End Function
    End Class

    Public Class List
        Public AccountName As String = ""
        Public ListName As String = ""
        Public ListStatus As Integer = -1
        Public ListType As Integer = -1
        Public Password As String = ""
        Public SubScriptionMode As Integer = 0

        Public Function GetList() As Long
            Throw New NotImplementedException("F: lists")
        End Function

        Public Function GetFilteredListDataView(ByVal sPostoffice As String, ByVal sFilter As String) As DataView
            Throw New NotImplementedException("D: lists")
        End Function
    End Class

    Public Class ListMember
        Public AccountName As String = ""
        Public ListName As String = ""
        Public Address As String = ""
        Public ListMemberType As Integer = -1
        Public Status As Integer = -1

        Public Function GetListMember() As Long
            Throw New NotImplementedException("F: list members")
        End Function

        Public Function RemoveListMember() As Long
            Throw New NotImplementedException("F: list members")
        End Function
    End Class
End Namespace
