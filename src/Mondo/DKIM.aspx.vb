Imports CylaTia

Namespace Mondo
Partial Class DKIM
    Inherits SecurePage

    Dim bCanEditDomains As Boolean

    Public sSkinPath As String
    Public sTimeOutPagePath As String

    Public sReconnectPage As String
    Public sLogOffPagePath As String

    Public gSession_ACCOUNT As String
    Public gSession_USERNAME As String
    Public gSession_AUTH_RIGHTS As String
    Public gSession_LANG As String

    Public Function GetTranslation(ByVal sToken As String) As String
        Return CType(Master, Clients.WebAdmin.Views.Dialog).GetTranslation(sToken)
    End Function

    ''' <summary>
    ''' Runs the checks in order (session token, EnsureValidSession, HandleAcccess) and exits early
    ''' when either of the two Boolean checks fails, so the public path and session fields stay
    ''' unset for that request.
    ''' </summary>
    Private Sub DKIM_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Utilities.SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))

        If (EnsureValidSession() = False) Then
            Exit Sub
        End If

        If (HandleAcccess(True, "") = False) Then
            Exit Sub
        End If

        ' A missing AUTH_ACCOUNT session value has length 0, so the user is sent to Timeout.aspx;
        ' Server.Transfer ends the current request, so the lines below do not run.
        If Len(Session("AUTH_ACCOUNT")) <= 0 Then
            Server.Transfer("Timeout.aspx")
        End If

        ' Together these headers stop the browser and proxies from reusing a cached copy of the
        ' page.
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now

        gSession_ACCOUNT = Session("AUTH_ACCOUNT")
        gSession_USERNAME = Session("AUTH_USERNAME")
        gSession_AUTH_RIGHTS = Session("AUTH_RIGHTS")
        gSession_LANG = Session("lang")

        Dim oWebPath As CylaTia.WebPath
        oWebPath = New CylaTia.WebPath
        Dim sWebPath As String
        sWebPath = oWebPath.GetFormsWebPath(Request)

        sSkinPath = Session("skin")

        ' Each target page is resolved against the forms web path, so links work from wherever the
        ' forms are hosted.
        sReconnectPage = sWebPath & "Reconnect.aspx"
        sTimeOutPagePath = sWebPath & "Timeout.aspx"
        sLogOffPagePath = sWebPath & "LogOff.aspx"

        ' VB's And does not short-circuit, so IsEnterpriseInstalled is called even when the rights
        ' check would fail; the rights text is upper-cased, so "sysadmin" matches as well.
        If CylaTia.Features.IsEnterpriseInstalled() And UCase(gSession_AUTH_RIGHTS) = "SYSADMIN" Then
            bCanEditDomains = True
        Else
            bCanEditDomains = CylaTia.Features.CanEditDomains(gSession_ACCOUNT)
        End If

        ' The registry value defaults to 0 when absent, so the warning label stays visible unless
        ' DKIM status is set to a nonzero value.
        If RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP", "Domain Keys Status", 0) <> 0 Then
            lblWarning.Visible = False
        End If

    End Sub
End Class

End Namespace
