' Validates the session token, then confirms the session and access through the base page.
' GetTranslation forwards text lookups to the Dialog master page.
Imports System.Web.UI.WebControls
Imports CylaTia.Clients.WebAdmin.Mondo
Imports System.Web.UI
Imports System.Web

Partial Public Class SyncServiceSettings
    Inherits Mondo.SecurePage

	Public Function GetTranslation(ByVal sToken As String) As String
		' The cast to Dialog throws an InvalidCastException if this page runs under any other
		' master page.
		Return CType(Me.Master, CylaTia.Clients.WebAdmin.Views.Dialog).GetTranslation(sToken)
	End Function

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
		CylaTia.Utilities.SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))

		Me.EnsureValidSession()
        Me.HandleAcccess(True, "")

    End Sub

End Class
