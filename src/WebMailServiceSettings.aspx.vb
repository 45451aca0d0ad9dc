' Settings page whose load runs the session token check, then EnsureValidSession, then
' HandleAcccess with True and an empty string.
Imports CylaTia.Clients.WebAdmin.Mondo
Partial Public Class WebMailServiceSettings
    Inherits SecurePage




    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CylaTia.Utilities.SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))
        EnsureValidSession()

        HandleAcccess(True, "")

    End Sub

End Class
