' Replacement of the server's postoffice list: the Postoffices table.
Namespace CylaTia.Administration
    Public Class Postoffice
        Public Property Name As String
        Public Property Account As String
        Public Property Status As Integer

        Public Shared Function ListPostoffices() As List(Of Postoffice)
            Dim oList As New List(Of Postoffice)
            For Each oRow As DataRow In DataStore.LoadTable("Postoffices", "Name", "Account", "Status").Rows
                oList.Add(New Postoffice With {.Name = oRow("Name"), .Account = oRow("Account"), .Status = CInt(oRow("Status"))})
            Next
            Return oList
        End Function
    End Class
End Namespace
