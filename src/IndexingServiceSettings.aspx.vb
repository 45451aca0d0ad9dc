' Settings page code-behind: on load it runs the token check, session check and access handler in
' sequence, and it reads translations through the master page.
Imports System.Web.Mobile
Imports CylaTia.Clients.WebAdmin.Mondo
Imports LD = CylaTia.Clients.WebAdmin.LanguageDictionary
Imports CylaTia.Administration
Imports CylaTia.Common

Public Class IndexingServiceSettings
    Inherits SecurePage

    Public Function GetTranslation(sToken As String) As String
        ' Fails with InvalidCastException if the master page is not a Views.Dialog.
        Return CType(Master, Views.Dialog).GetTranslation(sToken)
    End Function

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        SessionTokenCheck(Response, Request, CStr(Session("ME_VALIDATIONTOKEN")))
        EnsureValidSession()
        HandleAcccess(True, "")
    End Sub
End Class
