' Prepares the domain list page. After the session and token checks, it copies session values and
' the form page paths into public fields for the markup. It then decides whether the account may
' edit domains. That decision drives the Add New button, which is set up only on the first,
' non-postback load and, when enabled, opens the domain details dialog in add mode.
Imports System.Web.UI.WebControls
Imports CylaTia.WebPath
Imports System.Web.UI.HtmlControls
Imports CylaTia.Utilities

Namespace Mondo
Public Class DomainList
    Inherits System.Web.UI.Page

    Private bCanEditDomains As Boolean

    'Skin and Global Settings
    Public sSkinPath As String

    Public sTimeOutPagePath As String
    Public sReconnectPage As String
    Public sLogOffPagePath As String

    Public gSession_ACCOUNT As String
    Public gSession_USERNAME As String
    Public gSession_AUTH_RIGHTS As String
    Public gSession_LANG As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim CurrentWebPath As WebPath
        Dim sFormsWebPath As String

        If Len(Session("AUTH_ACCOUNT")) <= 0 Then Server.Transfer("Timeout.aspx")

        SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))

        ' These four cache settings together tell browsers and proxies not to keep a stored copy,
        ' so each visit fetches the list fresh from the server.
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()

        gSession_ACCOUNT = Session("AUTH_ACCOUNT")
        gSession_USERNAME = Session("AUTH_USERNAME")
        gSession_AUTH_RIGHTS = Session("AUTH_RIGHTS")
        gSession_LANG = Session("lang")

        CurrentWebPath = New WebPath()
        sFormsWebPath = CurrentWebPath.GetFormsWebPath(Request)

        sSkinPath = Session("skin")
        ' The reconnect, timeout and log-off paths all share the forms web path prefix taken from
        ' the current request.
        sReconnectPage = sFormsWebPath & "Reconnect.aspx"
        sTimeOutPagePath = sFormsWebPath & "Timeout.aspx"
        sLogOffPagePath = sFormsWebPath & "LogOff.aspx"

        ' UCase makes the SYSADMIN check case-insensitive: "sysadmin" on an enterprise install
        ' grants editing outright, while every other case falls back to the per-account
        ' Features.CanEditDomains result.
        If Features.IsEnterpriseInstalled() And UCase(gSession_AUTH_RIGHTS) = "SYSADMIN" Then
            bCanEditDomains = True
        Else
            bCanEditDomains = Features.CanEditDomains(gSession_ACCOUNT)
        End If

        If Me.Page.IsPostBack = False Then
            btnAdd.Title = uscToken.GetText("[ME_TXT-AddNew]")
            btnAdd.Text = uscToken.GetText("[ME_TXT-AddNew]")

            If bCanEditDomains = True Then
                btnAdd.Enabled = True
                ' The dialog URL passes the session validation token and Cmd=Add as query values
                ' to DomainDetails.aspx.
                btnAdd.Action = "ShowWindow('DomainDetails.aspx?ME_VALIDATIONTOKEN=" & Session("ME_VALIDATIONTOKEN") & "&Cmd=Add', 'CylaTiaDomain', 'resizable:1;center:yes;dialogWidth:510px;dialogHeight:480px')"
            Else
                btnAdd.Enabled = False
            End If
        End If

    End Sub
End Class
End Namespace
