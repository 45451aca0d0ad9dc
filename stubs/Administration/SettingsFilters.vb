' Replacement of the server's filter list table, for Request.GetFilters.
Namespace CylaTia.Administration
    Partial Public Class Settings
        ''' <summary>
        ''' The postoffice's (or mailbox's) filters in their order: Status (1 enabled, 0 disabled),
        ''' Description (the name), FilterType (Standard or Scripted), and the IDs the filter commands
        ''' take: FilterEntryID, ActionId and CriteriaId.
        ''' </summary>
        Public Shared Function GetFilters(ByVal bFlag As Boolean, ByVal sPostoffice As String, ByVal sMailbox As String) As DataTable
            Dim oList As New DataTable("Filters")
            For Each sColumn As String In New String() {"FilterEntryID", "Status", "Description", "FilterType", "ActionId", "CriteriaId"}
                oList.Columns.Add(sColumn, GetType(String))
            Next
            Dim oTable As DataTable = Filter.LoadFilters()
            For Each oRow As DataRow In Filter.Ordered(oTable, Function(r) LCase(r("Postoffice")) = LCase(sPostoffice & "") And LCase(r("Mailbox")) = LCase(sMailbox & ""))
                oList.Rows.Add(oRow("FilterEntryID"), oRow("Status"), oRow("Name"), IIf(oRow("Scripted") = "1", "Scripted", "Standard"), oRow("ActionId"), oRow("CriteriaId"))
            Next
            Return oList
        End Function
    End Class
End Namespace
