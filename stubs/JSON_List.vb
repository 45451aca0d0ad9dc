' Replacement of the maker's JSON list control: headings, actions, options and rows for the pages' list script.
Namespace CylaTia.Web.UI.WebControls
    Public Class JSON_Heading
        Public Sub New(ByVal sTitle As String, ByVal sField As String, ByVal sWidth As String, ByVal sType As String, ByVal sRenderer As String, ByVal sCssClass As String)
        End Sub
    End Class

    Public Class JSON_Action
        Public Sub New(ByVal sLabel As String, ByVal sId As String, ByVal sHandler As String)
        End Sub
    End Class

    Public Class JSON_List
        Public Id As String = ""
        Public dtData As DataTable

        Public Sub New(ByVal sId As String, ByVal sActionsHandler As String, ByVal sShell As String, ByVal sContainer As String, ByVal sReserved As String)
            Id = sId
        End Sub

        Public Sub AddHeading(ByVal oHeading As JSON_Heading)
        End Sub

        Public Sub AddAction(ByVal oAction As JSON_Action)
        End Sub

        Public Sub SetOption(ByVal sName As String, ByVal sValue As String, ByVal bQuoted As Boolean)
        End Sub

        Public Function GetJSONList() As String
            Throw New NotImplementedException("G: JSON lists")
        End Function

        Public Function GetJSONData(ByVal bIncludeActions As Boolean) As String
            Throw New NotImplementedException("G: JSON lists")
        End Function

        Public Shared Function GetJson(ByVal oTable As DataTable, ByVal oReserved1 As Object, ByVal oReserved2 As Object) As String
            Throw New NotImplementedException("G: JSON lists")
        End Function
    End Class
End Namespace
