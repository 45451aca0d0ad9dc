' Replacement of the server's postoffice list: the Postoffices table (Name, Account, Status), with
' each postoffice's mail folder under the Mail Root and its options.
Namespace CylaTia.Administration
    Public Class Postoffice
        Public Property Name As String
        Public Property Account As String
        Public Property Status As Integer

        Private Shared Function LoadPostoffices() As DataTable
            Return DataStore.LoadTable("Postoffices", "Name", "Account", "Status")
        End Function

        Public Shared Function ListPostoffices() As List(Of Postoffice)
            Dim oList As New List(Of Postoffice)
            For Each oRow As DataRow In LoadPostoffices().Rows
                oList.Add(New Postoffice With {.Name = oRow("Name"), .Account = oRow("Account"), .Status = CInt(oRow("Status"))})
            Next
            Return oList
        End Function

        Public Shared Function PostofficeExists(ByVal sName As String) As Boolean
            Return ListPostoffices().Any(Function(o) String.Equals(o.Name, sName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Adds an enabled postoffice and its mail folder; False when the name is taken.</summary>
        Public Shared Function AddPostoffice(ByVal sName As String) As Boolean
            If PostofficeExists(sName) Then Return False
            Dim oTable As DataTable = LoadPostoffices()
            oTable.Rows.Add(sName, sName, "1")
            DataStore.SaveTable(oTable)
            System.IO.Directory.CreateDirectory(MailFolder(sName))
            Return True
        End Function

        ''' <summary>Removes the postoffice, its options and its mail folder; False when there is none.</summary>
        Public Shared Function RemovePostoffice(ByVal sName As String) As Boolean
            Dim oTable As DataTable = LoadPostoffices()
            Dim oRows() As DataRow = oTable.Select().Where(Function(o) String.Equals(o("Name"), sName, StringComparison.OrdinalIgnoreCase)).ToArray()
            If oRows.Length = 0 Then Return False
            oTable.Rows.Remove(oRows(0))
            DataStore.SaveTable(oTable)
            SystemOption.RemoveOptions(SystemOption.Options_Scope.Postoffice, sName)
            If System.IO.Directory.Exists(MailFolder(sName)) Then System.IO.Directory.Delete(MailFolder(sName), True)
            Return True
        End Function

        ''' <summary>The folder of the postoffice's mail, or of one of its mailboxes.</summary>
        Public Shared Function MailFolder(ByVal sName As String, Optional ByVal sMailbox As String = "") As String
            Return Path.Combine(RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Mail Root", "", ""), sName, sMailbox)
        End Function
    End Class
End Namespace
