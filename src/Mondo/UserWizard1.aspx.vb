Imports CylaTia.Administration
Imports CylaTia.Clients.WebAdmin.Views
Imports Newtonsoft.Json

Namespace Mondo
  Public Class UserWizard1
    Inherits System.Web.UI.Page

    Dim sLoginID As String
    Dim sLoginPassword As String
    Dim sLoginRights As String
    Dim bRegisterUserDirectory As Boolean
    Dim sDirectoryDisplayName As String
    Dim lDefaultQuota, lMailboxQuota As Long
    Dim bLoginStatus, bMailboxRedirectStatus As Boolean
    Dim sMailboxRedirectAddress As String
    Dim bQuotaEntered As Boolean
    Dim gSession_ACCOUNT As String
    Dim gSession_AUTH_RIGHTS As String
    Dim gSession_LANG As String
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

    ''' <summary>
    ''' For domains a.com and b.com this returns ["a.com","b.com"]. With no domains it returns [].
    ''' </summary>
    Function GetJSDomainArray() As String

      'Build a JSON array of the names of the postoffice's domains.

      Dim colDomains As List(Of CylaTia.Administration.Domain)
      Dim sDomainArray As String = ""
      colDomains = Domain.GetPostofficeDomains(Session("AUTH_ACCOUNT"))


      For Each moDom As Domain In colDomains

        ' A comma goes only before the second and later names.
        If Not String.IsNullOrEmpty(sDomainArray) Then sDomainArray += ","

        sDomainArray += """" & moDom.DomainName & """"

      Next

      Return "[" & sDomainArray & "]"
    End Function

    ''' <summary>
    ''' Serializes a list of key/value pairs as one JSON object with one property per key, so
    ''' {"Postoffice":"p1"} rather than an array. Reading is not supported and returns Nothing.
    ''' WriteJson casts the value, so any other type throws.
    ''' </summary>
    Class JSONKeyPairConverter
      Inherits JsonConverter

      Public Overrides Function CanConvert(objectType As Type) As Boolean
        Return True
      End Function

      Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        Return Nothing
      End Function

      Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)

        Dim lkp As List(Of KeyValuePair(Of String, String)) = CType(value, List(Of KeyValuePair(Of String, String)))

        writer.WriteStartObject()
        For Each k As KeyValuePair(Of String, String) In lkp
          writer.WritePropertyName(k.Key)
          writer.WriteValue(k.Value)
        Next
        writer.WriteEndObject()

      End Sub

    End Class


    ''' <summary>
    ''' Flags are the strings "1" or "0". Rights is compared without regard to case.
    ''' CanOverideUserSettings reads the page's session rights rather than Rights, so it needs
    ''' Page_Load to have run.
    ''' </summary>
    Public Function GetAccountOptions(ByVal sAccount As String, Optional Rights As String = "ADMIN") As List(Of KeyValuePair(Of String, String))

      'Returns a List of key/value pairs with values to map to local page settings
      Dim listKVPs As List(Of KeyValuePair(Of String, String)) = New List(Of KeyValuePair(Of String, String))

      listKVPs.Add(New KeyValuePair(Of String, String)("CanEditMailboxSize", IIf(Features.CanEditMailboxeSize(sAccount), "1", "0")))
      listKVPs.Add(New KeyValuePair(Of String, String)("IsEnterpriseInstalled", IIf(Features.IsEnterpriseInstalled, "1", "0")))
      listKVPs.Add(New KeyValuePair(Of String, String)("IsSYSADMIN", IIf(UCase(Rights) = "SYSADMIN", "1", "0")))
      listKVPs.Add(New KeyValuePair(Of String, String)("MaxMailboxSize", Features.MaxMailboxSize(sAccount)))
      listKVPs.Add(New KeyValuePair(Of String, String)("CanOverideUserSettings", IIf(CylaTia.Features.IsEnterpriseInstalled And UCase(gSession_AUTH_RIGHTS) = "SYSADMIN", "1", "0")))
      listKVPs.Add(New KeyValuePair(Of String, String)("Postoffice", sAccount))

      Return listKVPs

    End Function

    ''' <summary>
    ''' The result is one object, for example {"CanEditMailboxSize":"1",...,"Postoffice":"p1"}. The
    ''' session fields must already be set by Page_Load.
    ''' </summary>
    Public Function JSONGetFormOptions() As String

      'Get the session information
      Dim listKVPs As List(Of KeyValuePair(Of String, String))

      listKVPs = GetAccountOptions(gSession_ACCOUNT, gSession_AUTH_RIGHTS)

      Return JsonConvert.SerializeObject(listKVPs, New JSONKeyPairConverter)

    End Function


    Function GetDefaultMailboxQuotaSize() As String

      Dim lMaxQuota As Integer

      lMaxQuota = CylaTia.Features.MaxMailboxSize(Session("AUTH_ACCOUNT"))

      ' A maximum of zero or less returns an empty string, leaving the quota field blank.
      If lMaxQuota <= 0 Then Return ""

      Return lMaxQuota

    End Function

    Function GetTranslation(sToken As String) As String

      'Get local translation
      Return CType(Master, CylaTia.Clients.WebAdmin.Views.Dialog).GetTranslation(sToken)

    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


      ' Server.Transfer ends this request after rendering Timeout.aspx, so the code below runs
      ' only with an account.
      If Len(Session("AUTH_ACCOUNT")) <= 0 Then
        Server.Transfer("Timeout.aspx")
      End If

      CylaTia.Utilities.SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))

      ' These settings stop the browser from caching the wizard page.
      Response.CacheControl = "no-cache"
      Response.AddHeader("Pragma", "no-cache")
      Response.Expires = -1
      Response.ExpiresAbsolute = Now()

      gSession_ACCOUNT = Session("AUTH_ACCOUNT")
      gSession_AUTH_RIGHTS = Session("AUTH_RIGHTS")
      gSession_LANG = Session("lang")
    End Sub

    'Locate and return the DirectoryProvisioningMode option
    Function GetDirectoryProvisioningMode() As Long

      ' If the option lookup throws for any reason, the mode falls back to 0.
      Try

        Dim moSysOption As SystemOption

        moSysOption = New SystemOption
        moSysOption.Scope = SystemOption.Options_Scope.Postoffice
        moSysOption.Query = gSession_ACCOUNT
        moSysOption.ValueName = "WebAdmin-DirectoryProvisioningMode"
        moSysOption.GetOption()

        ' The option value is converted to Long here.
        GetDirectoryProvisioningMode = moSysOption.Value

      Catch ex As Exception
        GetDirectoryProvisioningMode = 0
      End Try


    End Function

  End Class
End Namespace
