' Settings page code-behind: each load performs the token check, session check and access handler
' call in order, with translations delegated to the master page.
Imports System.Web.Mobile
Imports CylaTia.Clients.WebAdmin.Mondo
Imports LD = CylaTia.Clients.WebAdmin.LanguageDictionary
Imports CylaTia.Administration
Imports CylaTia.Common

Public Class LDAPServiceSettings
    Inherits SecurePage

    Public Function GetTranslation(sToken As String) As String
        ' Needs a Views.Dialog master, because the CType cast throws for any other master type.
        Return CType(Master, Views.Dialog).GetTranslation(sToken)
    End Function

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        SessionTokenCheck(Response, Request, CStr(Session("ME_VALIDATIONTOKEN")))
        EnsureValidSession()
        HandleAcccess(True, "")
    End Sub
End Class
