Namespace Mondo
  Partial Class Welcome
    Inherits System.Web.UI.Page

    Public sSkinPath As String

    Public sTimeOutPagePath As String
    Public sReconnectPage As String
    Public sLogOffPagePath As String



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
      Dim objWebPath As New CylaTia.WebPath
      Dim sWebPrefix As String

      ' The validation token is checked before any page values are set.
      CylaTia.Utilities.SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))
      sWebPrefix = objWebPath.GetFormsWebPath(Request)

      ' This is Nothing if the session has no skin set.
      sSkinPath = Session("skin")


      ' There is no separator between prefix and page name, so the prefix must end in "/". For
      ' example, "/admin/" gives "/admin/Timeout.aspx".
      sReconnectPage = sWebPrefix & "Reconnect.aspx"
      sTimeOutPagePath = sWebPrefix & "Timeout.aspx"
      sLogOffPagePath = sWebPrefix & "LogOff.aspx"

    End Sub

  End Class
End Namespace
