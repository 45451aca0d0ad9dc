' Code-behind for a user control whose load handler does nothing, so only its markup renders.
Namespace Mondo
Public Class ContactCompanyDetails
    Inherits System.Web.UI.UserControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

End Class
End Namespace
