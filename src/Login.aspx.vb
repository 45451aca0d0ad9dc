''' <summary>
''' The login page, and the login itself that Request LOGIN runs.
''' </summary>
Public Class Login
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Checks sUserName (mailbox@postoffice) and sPassword against the server's logins. On
    ''' success it fills the session and hands the session's validation token to the browser in
    ''' the ME_VALIDATIONTOKEN cookie; on failure oResult carries the translated reason.
    ''' </summary>
    Public Shared Sub ProcessLogin(ByVal oContext As HttpContext, ByVal oResult As Mondo.WebAdminLoginResult, ByVal sUserName As String, ByVal sPassword As String, ByVal sKey As String, ByVal sLanguage As String, ByVal sSkin As String, ByVal bRememberUser As Boolean, ByVal bMobile As Boolean)
        If String.IsNullOrEmpty(sLanguage) Then sLanguage = "en"
        If String.IsNullOrEmpty(sSkin) Then sSkin = "Default"
        oResult.sLangId = sLanguage

        Dim sMailbox As String = ""
        Dim sPostoffice As String = ""
        If Not String.IsNullOrEmpty(sUserName) AndAlso sUserName.Contains("@") Then
            sMailbox = sUserName.Substring(0, sUserName.LastIndexOf("@"))
            sPostoffice = sUserName.Substring(sUserName.LastIndexOf("@") + 1)
        End If

        Dim sRights As String = ""
        If String.IsNullOrEmpty(sPassword) OrElse Not CylaTia.Administration.Login.Authenticate(sMailbox, sPostoffice, sPassword, sRights) Then
            oResult.SetFailureCode("BadPassword")
            oResult.SetFailureText(oResult.sFailureDescription, 3)
            Return
        End If

        Dim oSession As SessionState.HttpSessionState = oContext.Session
        oSession("AUTH_USERNAME") = sMailbox
        oSession("AUTH_PASSWORD") = sPassword
        oSession("AUTH_ACCOUNT") = sPostoffice
        oSession("AUTH_RIGHTS") = UCase(sRights)
        oSession("LoginID") = sMailbox & "@" & sPostoffice
        oSession("lang") = sLanguage
        oSession("skin") = VirtualPathUtility.ToAbsolute("~/Skins/" & sSkin & "/")
        oSession("ME_VALIDATIONTOKEN") = Guid.NewGuid().ToString("N")
        oContext.Response.Cookies.Add(New HttpCookie("ME_VALIDATIONTOKEN", oSession("ME_VALIDATIONTOKEN")))

        oResult.SetSuccess()
    End Sub
End Class
