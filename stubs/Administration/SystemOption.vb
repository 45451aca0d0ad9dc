' Replacement of the server's option store: named values per system, postoffice or mailbox, kept in the Options table.
Namespace CylaTia.Administration
    Public Class SystemOption
        Public Enum Options_Scope
            System = 0
            Postoffice = 1
            Mailbox = 2
        End Enum

        Public Scope As Options_Scope = Options_Scope.System
        Public Query As String = ""
        Public ValueName As String = ""
        Public Value As String = ""

        Private Shared Function LoadOptions() As DataTable
            Return DataStore.LoadTable("Options", "Scope", "Query", "ValueName", "Value")
        End Function

        ''' <summary>Forgets every option of one scope and query (a postoffice's or a mailbox's).</summary>
        Friend Shared Sub RemoveOptions(ByVal eScope As Options_Scope, ByVal sQuery As String)
            Dim oTable As DataTable = LoadOptions()
            For Each oRow As DataRow In oTable.Select()
                If oRow("Scope") = CStr(CInt(eScope)) AndAlso String.Equals(oRow("Query"), sQuery, StringComparison.OrdinalIgnoreCase) Then oTable.Rows.Remove(oRow)
            Next
            DataStore.SaveTable(oTable)
        End Sub

        Private Function FindRow(ByVal oTable As DataTable) As DataRow
            For Each oRow As DataRow In oTable.Rows
                If oRow("Scope") = CStr(CInt(Scope)) AndAlso String.Equals(oRow("Query"), Query, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(oRow("ValueName"), ValueName, StringComparison.OrdinalIgnoreCase) Then Return oRow
            Next
            Return Nothing
        End Function

        ''' <summary>Fills Value and answers 1 when the option is set; leaves Value as it was and answers 0 otherwise.</summary>
        Public Function GetOption() As Long
            Dim oRow As DataRow = FindRow(LoadOptions())
            If oRow Is Nothing Then Return 0
            Value = CStr(oRow("Value"))
            Return 1
        End Function

        Public Function SetOption() As Long
            If String.IsNullOrEmpty(ValueName) Then Return 0
            Dim oTable As DataTable = LoadOptions()
            Dim oRow As DataRow = FindRow(oTable)
            If oRow Is Nothing Then
                oTable.Rows.Add(CStr(CInt(Scope)), Query, ValueName, If(Value, ""))
            Else
                oRow("Value") = If(Value, "")
            End If
            DataStore.SaveTable(oTable)
            Return 1
        End Function
    End Class
End Namespace
