' Replacement of the server's message filters: filters, their actions (tasks), criteria and scripts.
Imports System.Collections.Specialized

Namespace CylaTia.Administration
    Public Class Filter
        Public Shared Function CreateFilter(ByVal sName As String, ByVal iStatus As Integer, ByVal sType As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sReserved1 As String, ByVal sReserved2 As String, ByVal oReserved As Object) As Long
            Throw New NotImplementedException("G: filters")
        End Function
        Public Shared Function SetFilterName(ByVal sFilterId As String, ByVal sName As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Long
            Throw New NotImplementedException("G: filters")
        End Function
        Public Shared Function RemoveFilter(ByVal sFilterId As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Long
            Throw New NotImplementedException("G: filters")
        End Function
        Public Shared Function SetFilterState(ByVal sFilterId As String, ByVal iState As Integer, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Long
            Throw New NotImplementedException("G: filters")
        End Function
        Public Shared Function ChangeFilterOrder(ByVal sFilterId As String, ByVal sPos As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Boolean
            Throw New NotImplementedException("G: filters")
        End Function
        Public Shared Function DeleteTask(ByVal sActionId As String, ByVal sTaskId As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Long
            Throw New NotImplementedException("G: filters")
        End Function
        Public Shared Function GetScriptPath(ByVal sCriteriaId As String, ByVal sPostoffice As String, ByVal bFlag As Boolean) As String
            Throw New NotImplementedException("G: filters")
        End Function
        Public Shared Sub SaveScriptContents(ByVal sScriptFile As String, ByVal sContents As String)
            Throw New NotImplementedException("G: filters")
        End Sub
        Public Shared Function ActivateScript(ByVal sCriteriaId As String, ByVal bFlag As Boolean, ByVal sPostoffice As String) As Long
            Throw New NotImplementedException("G: filters")
        End Function
        Public Shared Function DeActivateScript(ByVal sCriteriaId As String, ByVal bFlag As Boolean, ByVal sPostoffice As String) As Long
            Throw New NotImplementedException("G: filters")
        End Function
        Public Shared Function CheckScriptSyntax(ByVal sContents As String, ByRef sError As String) As Integer
            Throw New NotImplementedException("G: filters")
        End Function
    End Class

    Public Class Task
        Public Shared Function AddFilterAction(ByVal oForm As NameValueCollection, ByVal sActionId As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Long
            Throw New NotImplementedException("G: filter actions")
        End Function
        Public Shared Function EditFilterAction(ByVal oForm As NameValueCollection, ByVal sActionId As String, ByVal sTaskId As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Integer
            Throw New NotImplementedException("G: filter actions")
        End Function
        Public Shared Function SetTaskPosition(ByVal sActionId As String, ByVal sTaskId As String, ByVal iPos As Integer, ByVal bRelative As Boolean, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Long
            Throw New NotImplementedException("G: filter actions")
        End Function
    End Class

    Public Class Criteria
        Public Shared Function EditFilterCriteria(ByVal oForm As NameValueCollection, ByVal sCriteriaId As String, ByVal sRuleId As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMachine As String) As Long
            Throw New NotImplementedException("G: filter criteria")
        End Function
    End Class
End Namespace
