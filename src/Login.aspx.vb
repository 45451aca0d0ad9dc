''' <summary>
''' The login page, and the login itself that Request LOGIN runs.
''' </summary>
Public Class Login
    Inherits System.Web.UI.Page

    Public Shared Sub ProcessLogin(ByVal oContext As HttpContext, ByVal oResult As Mondo.WebAdminLoginResult, ByVal sUserName As String, ByVal sPassword As String, ByVal sKey As String, ByVal sLanguage As String, ByVal sSkin As String, ByVal bRememberUser As Boolean, ByVal bMobile As Boolean)
        Throw New NotImplementedException("B: login")
    End Sub
End Class
