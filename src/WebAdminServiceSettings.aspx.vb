' Settings page whose load runs the session token check, then EnsureValidSession, then
' HandleAcccess; GetTranslation fetches text through the Dialog master page.
Imports CylaTia.Clients.WebAdmin.Mondo
Partial Public Class WebAdminServiceSettings
  Inherits SecurePage

  ''' <summary>
  ''' The master page must be a Dialog, or CType throws an InvalidCastException.
  ''' </summary>
  Function GetTranslation(sToken As String) As String

    'Get local translation
    Return CType(Master, CylaTia.Clients.WebAdmin.Views.Dialog).GetTranslation(sToken)

  End Function

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    CylaTia.Utilities.SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))
    EnsureValidSession()

    HandleAcccess(True, "")

  End Sub

End Class
