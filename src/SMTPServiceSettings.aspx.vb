' Checks the session's validation token, then lets the shared base page confirm the session and
' grant access.
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class SMTPServiceSettings
	Inherits Mondo.SecurePage

	Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
		CylaTia.Utilities.SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))
		Me.EnsureValidSession()
		Me.HandleAcccess(True, "")
	End Sub

End Class
