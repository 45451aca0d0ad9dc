' Master page for dialogs that translates tokens for its pages through its uscToken control, and
' its load handler is empty.
Imports System.Web
Imports System.Web.UI

Namespace Views
    Public Partial Class Dialog
        Inherits System.Web.UI.MasterPage

        Public Function GetTranslation(ByVal sToken As String) As String
            ' Returns whatever uscToken.GetText gives for the token, with no fallback of its own.
            Return uscToken.GetText(sToken)
        End Function

        Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        End Sub

    End Class
End Namespace
