Namespace Mondo
Public Partial Class DirectoryList
    Inherits System.Web.UI.Page

    Public sSkinPath As String
    Public sTimeOutPagePath As String

    Public sReconnectPage As String
    Public sLogOffPagePath As String

    Public gSession_ACCOUNT As String
    Public gSession_USERNAME As String
    Public gSession_AUTH_RIGHTS As String
    Public gSession_LANG As String

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Calls the designer's InitializeComponent, which has an empty body.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        '
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Unlike the DKIM page, this checks that the session has an account before the token check,
    ''' and it has no EnsureValidSession or HandleAcccess calls.
    ''' </summary>
    Private Sub DirectoryList_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Local only: it decides whether the Add button is enabled and is thrown away after Load.
        Dim bCanEditDomains As Boolean

        If Len(Session("AUTH_ACCOUNT")) <= 0 Then
            Server.Transfer("Timeout.aspx")
        End If

        Utilities.SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))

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

        sReconnectPage = sWebPath & "Reconnect.aspx"
        sTimeOutPagePath = sWebPath & "Timeout.aspx"
        sLogOffPagePath = sWebPath & "LogOff.aspx"

        bCanEditDomains = False

        ' Enterprise installs grant SYSADMIN users full rights; every other user depends on the
        ' account-level CanEditDirectoryEntries check.
        If CylaTia.Features.IsEnterpriseInstalled() And UCase(gSession_AUTH_RIGHTS) = "SYSADMIN" Then
            bCanEditDomains = True
        Else
            bCanEditDomains = CylaTia.Features.CanEditDirectoryEntries(gSession_ACCOUNT)
        End If

        ' The button is set up only on the first request, so a postback leaves its caption, action
        ' and enabled state as first rendered.
        If Not Page.IsPostBack Then
            btnAdd.Title = uscToken.GetText("[ME_TXT-AddNew]")

            btnAdd.Text = uscToken.GetText("[ME_TXT-AddNew]")

            If bCanEditDomains = True Then
                ' Action is client-side script: it opens DirectoryDetails.aspx in a 510 by 480
                ' pixel resizable dialog with Cmd=Add, and it passes the session's validation
                ' token in the query string.
                btnAdd.Action = "ShowWindow('DirectoryDetails.aspx?ME_VALIDATIONTOKEN=" & Session("ME_VALIDATIONTOKEN") & "&Cmd=Add', 'CylaTiaDirectory', 'resizable:1;center:yes;dialogWidth:510px;dialogHeight:480px')"
                btnAdd.Enabled = True
            Else
                ' Users without edit rights see the button but cannot use it.
                btnAdd.Enabled = False
            End If
        End If

    End Sub

End Class

End Namespace
