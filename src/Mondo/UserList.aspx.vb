Namespace Mondo
  Public Class UserList
    Inherits System.Web.UI.Page

    Public bCanEditMailboxes, bCanAddMailboxes As Boolean
    Public gSession_ACCOUNT As String
    Public gSession_USERNAME As String
    Public gSession_AUTH_RIGHTS As String
    Public gSession_LANG As String
    Public iMaxMailboxes As Long

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
      'CODEGEN: This method call is required by the Web Form Designer
      'Do not modify it using the code editor.
      InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      ' Put user code to initialize the page here
      Dim objLicense As New CylaTia.Licensing
      Dim objWebPath As New CylaTia.WebPath


      Dim sWebPrefix As String

      ' The request's validation token is checked before anything else on the page runs.
      CylaTia.Utilities.SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))

      sWebPrefix = objWebPath.GetFormsWebPath(Request)


      ' An empty or missing account counts as a timed-out session. Response.Redirect ends the
      ' request, so the code below never runs without an account.
      If Len(Session("AUTH_ACCOUNT")) <= 0 Then
        Response.Redirect("Timeout.aspx")
      End If

      ' The button text is set only on the first request, not on postbacks.
      If Not (Page.IsPostBack) Then
        btnAdd.Text = uscToken.GetText("[ME_TXT-AddNew]")
        btnAdd.Title = btnAdd.Text
      End If

      ' These four settings mark the list as already expired, so the browser fetches a fresh copy
      ' each time.
      Response.CacheControl = "no-cache"
      Response.AddHeader("Pragma", "no-cache")
      Response.Expires = -1
      Response.ExpiresAbsolute = Now()

      gSession_ACCOUNT = Session("AUTH_ACCOUNT")
      gSession_USERNAME = Session("AUTH_USERNAME")
      gSession_AUTH_RIGHTS = Session("AUTH_RIGHTS")
      gSession_LANG = Session("lang")

      litInstructions.Text = uscToken.GetText("[ME_TXT-MailAdministratorsCanDefineMailSystemUsers.UsersAreAssociatedWithAMailboxAndMailAddresses.]") & "<BR><BR>" & uscToken.GetText("[ME_TXT-TheFollowingUsersHaveBeenDefinedFor ]") & gSession_ACCOUNT & ". " & uscToken.GetText("[ME_TXT-ToSearchThisListPleaseSpecifyASearchStringAndPressTheSearchButton.]")


      ' An Enterprise SYSADMIN may always edit and add mailboxes, whatever the account's limits.
      ' Both branches still read the account's mailbox maximum.
      If CylaTia.Features.IsEnterpriseInstalled And UCase(gSession_AUTH_RIGHTS) = "SYSADMIN" Then
        bCanEditMailboxes = True
        iMaxMailboxes = CylaTia.Features.MaxMailboxes(gSession_ACCOUNT)
        bCanAddMailboxes = True
      Else
        iMaxMailboxes = CylaTia.Features.MaxMailboxes(gSession_ACCOUNT)
        bCanEditMailboxes = CylaTia.Features.CanEditMailboxes(gSession_ACCOUNT)
        bCanAddMailboxes = CylaTia.Features.CanAddMailbox(gSession_ACCOUNT)
      End If

      ' The limit is shown only to users who are not SYSADMIN, and only when it is above zero.
      If bCanEditMailboxes And iMaxMailboxes > 0 And UCase(gSession_AUTH_RIGHTS) <> "SYSADMIN" Then
        litConfigureMailboxes.Text = uscToken.GetText("[ME_TXT-YouAreAbleToConfigureAMaximumOf ]") & iMaxMailboxes & " " & uscToken.GetText("[ME_TXT-mailboxes]") & ".<br /><br />"
      End If

      If bCanAddMailboxes Then

        ' Even when adding is allowed, the wizard opens only if this licence grant returns 1.
        ' Otherwise the button shows an alert.
        If objLicense.GrantedLicense(10200) = 1 Then
          ' The URL carries the session's validation token, which the wizard checks on load. The
          ' ts timestamp makes each URL different, so a cached wizard page is not reused.
          btnAdd.Action = "ShowWindow('UserWizard1.aspx?ME_VALIDATIONTOKEN=" & Session("ME_VALIDATIONTOKEN") & "&Cmd=Add&ts=' + (new Date()).getTime(), 'CylaTiaUser', 'resizable:1;center:yes;dialogWidth:510px;dialogHeight:510px');"
        Else
          btnAdd.Action = "alert('" & uscToken.GetText("[ME_TXT-YouAreNotLicensedToUseThisFeature!]") & "');"
        End If

        btnAdd.Enabled = True
      Else
        ' Without the right to add mailboxes, the button stays disabled.
        btnAdd.Enabled = False
      End If
    End Sub

  End Class
End Namespace
