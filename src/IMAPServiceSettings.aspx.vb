' Settings page code-behind: each load runs the token check, session check and access handler in
' turn, and translations come from the master page.
Imports System.Web.Mobile
Imports CylaTia.Clients.WebAdmin.Mondo
Imports LD = CylaTia.Clients.WebAdmin.LanguageDictionary
Imports CylaTia.Administration
Imports CylaTia.Common

Public Class IMAPServiceSettings
    Inherits SecurePage

    Public Function GetTranslation(sToken As String) As String
        ' CType throws InvalidCastException unless the page's master is a Views.Dialog.
        Return CType(Master, Views.Dialog).GetTranslation(sToken)
    End Function

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        SessionTokenCheck(Response, Request, CStr(Session("ME_VALIDATIONTOKEN")))
        EnsureValidSession()
        HandleAcccess(True, "")
    End Sub
End Class
