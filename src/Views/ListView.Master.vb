' Master page for list views whose empty load handler adds no output.
Namespace Views
    Public Partial Class ListView
        Inherits System.Web.UI.MasterPage

        Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        End Sub


    End Class
End Namespace
