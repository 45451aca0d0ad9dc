Imports System.IO
Namespace Mondo
''' <summary>
''' Answers one administrative command per request. Page_Load reads Cmd and checks the login
''' session, the caller's admin rights and a validation token. It then runs the matching branch,
''' which writes an XML BASEELEMENT envelope, JSON, HTML or a file download. The fields below are
''' filled from the session at the start of Page_Load and later read by the private list helpers.
''' Those helpers share the same paging-window arithmetic and the MiddlePageNum field. ASP.NET
''' creates a page instance for each request, so these fields only live for one call.
''' </summary>
Public Class Request
    Inherits SecurePage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs at page Init and only calls the designer-generated InitializeComponent, which is empty
    ''' here.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Result code written into RETURN_VALUE. Concatenating the enum into a string writes its
    ''' numeric value, so Success appears as 0 and Failure as 1. Some branches hand plain integers
    ''' to WriteStatusResponse in its place.
    ''' </summary>
    Public Enum RequestResult
        Success = 0
        Failure
    End Enum

    ''' <summary>
    ''' Tells LoadFilteredFile how the fields of a log line are delimited. Only W3CFormat is treated
    ''' differently there: it matches the filter between spaces and keeps header lines starting with
    ''' "#". Every other value matches the filter between tab characters and keeps no header lines.
    ''' </summary>
    Public Enum FilteredFileFormat
        DefaultFormat = 0
        W3CFormat = 1
        TabDelimited = 2
        SpaceDelimited = 3
    End Enum

    ''' <summary>
    ''' Writes the RESULT envelope used by most commands. The METHOD attribute is copied from the
    ''' request's Cmd value, and RETURN_VALUE carries the numeric status. The error description sits
    ''' inside CDATA, so markup characters in it need no escaping.
    ''' </summary>
    Public Sub WriteStatusResponse(ByVal iStatus As RequestResult, ByVal sMethod As String, Optional ByVal sErrorDescription As String = "")
        Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & Me.Request.Item("Cmd") & """>" & vbNewLine)
        ' Nothing and "" both skip the error element, so callers can pass strError whether or not
        ' a branch filled it.
        If Not String.IsNullOrEmpty(sErrorDescription) Then
            Response.Write("<ERROR_DESCRIPTION><![CDATA[" & sErrorDescription & "]]></ERROR_DESCRIPTION>" & vbNewLine)
        End If
        ' An enum status and a plain integer both end up as digits here, which is what lets
        ' branches pass a bare number instead of a RequestResult.
        Response.Write("<RETURN_VALUE>" & iStatus & "</RETURN_VALUE>" & vbNewLine)
        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' Builds the filter grid model returned by LIST-FILTERS. It has three columns (Status, drawn
    ''' by the "onStatusRender" callback, plus Description and Type), the filter rows for the given
    ''' postoffice and mailbox, and seven row actions. Each action's third argument is the name of
    ''' the client function it triggers. Being Shared, the method reads no page or session state, so
    ''' the caller alone decides which postoffice and mailbox are listed.
    ''' </summary>
    Public Shared Function GetFilters(Optional ByVal sPostoffice As String = "", Optional ByVal sMailbox As String = "") As CylaTia.Web.UI.WebControls.JSON_List
        Dim oList As New CylaTia.Web.UI.WebControls.JSON_List("jsonList", "jsonList_ShowActions", ".sysListTable_shell", "#action-container", "")

        oList.AddHeading(New CylaTia.Web.UI.WebControls.JSON_Heading("Status", "Status", "50px", "String", "onStatusRender", "adminList_icon_quarantine td_Icon"))
        oList.AddHeading(New CylaTia.Web.UI.WebControls.JSON_Heading("Description", "Description", "390px", "String", Nothing, ""))
        oList.AddHeading(New CylaTia.Web.UI.WebControls.JSON_Heading("Type", "FilterType", "70px", "String", Nothing, ""))

        ' The postoffice and mailbox are handed unchanged to Settings.GetFilters with False as the
        ' first argument, and the returned table becomes the grid's rows.
        oList.dtData = CylaTia.Administration.Settings.GetFilters(False, sPostoffice, sMailbox)

        oList.AddAction(New CylaTia.Web.UI.WebControls.JSON_Action("Edit", "Edit", "doAction_OpenFilter"))
        oList.AddAction(New CylaTia.Web.UI.WebControls.JSON_Action("Enable", "Enable", "doAction_EnableFilter"))
        oList.AddAction(New CylaTia.Web.UI.WebControls.JSON_Action("Disable", "Disable", "doAction_DisableFilter"))
        oList.AddAction(New CylaTia.Web.UI.WebControls.JSON_Action("Move Up", "MoveUp", "doAction_MoveFilterUp"))
        oList.AddAction(New CylaTia.Web.UI.WebControls.JSON_Action("Move Down", "MoveDown", "doAction_MoveFilterDown"))
        oList.AddAction(New CylaTia.Web.UI.WebControls.JSON_Action("Rename", "Rename", "doAction_RenameFilter"))
        oList.AddAction(New CylaTia.Web.UI.WebControls.JSON_Action("Delete", "Delete", "doAction_DeleteFilter"))

        oList.SetOption("StateValidation", "GetAvailableActions", True)
        Return oList
    End Function

    ''' <summary>
    ''' Writes the four per-site settings, keyed by the host name wrapped in colons: for example,
    ''' host name "mail.test" becomes the key ":mail.test:". The postoffice, skin, base and language
    ''' updates are each given that key and the optional host argument, in that order. The function
    ''' returns 1 whatever the updates do, and the site-header branches in this page ignore the
    ''' value.
    ''' </summary>
    Public Function UpdateSiteSettings(ByVal sHostName As String, ByVal msPostoffice As String, ByVal msSkin As String, ByVal msBase As String, ByVal msLanguage As String, Optional ByVal msHost As String = "") As Integer
        Dim sHeader As String = ":" & sHostName & ":"
        CylaTia.Administration.Web.WebApplication.Settings.UpdateSitePostoffice(sHeader, msPostoffice, msHost)
        CylaTia.Administration.Web.WebApplication.Settings.UpdateSiteSkin(sHeader, msSkin, msHost)
        CylaTia.Administration.Web.WebApplication.Settings.UpdateSiteBase(sHeader, msBase, msHost)
        CylaTia.Administration.Web.WebApplication.Settings.UpdateSiteLanguage(sHeader, msLanguage, msHost)
        Return 1
    End Function

    ''' <summary>
    ''' Postoffice that option, contact and mailbox-size lookups run against. Page_Load overwrites
    ''' this initial value with the session's AUTH_ACCOUNT before any command runs.
    ''' </summary>
    Private gSelectedPostoffice As String = "CylaTia"
    Private gSelectedMailbox As String
    ''' <summary>
    ''' Set in Page_Load from the Folder argument, with forward slashes turned into backslashes.
    ''' </summary>
    Private RelativeFolderPath As String = "\Inbox"
    ''' <summary>
    ''' Requested page number shared by all the list helpers. It starts at 1 and is replaced from
    ''' the Page argument. Any value of 1 or less, including the 0 some helpers assign when parsing
    ''' fails, produces the first-page window.
    ''' </summary>
    Private MiddlePageNum As Integer = 1

    ''' <summary>
    ''' Localized text lookup, created in Page_Load only after the session check passes. The LOGIN
    ''' branch returns before it exists, so nothing on that path may use it. The list helpers and
    ''' several error replies read labels such as "[ME_TXT-Edit]" from it.
    ''' </summary>
    Dim oLanguageTokens As CylaTia.Localization.LanguageTokens

    ''' <summary>
    ''' Copies of the session identity taken in Page_Load. The list helpers compare
    ''' gSession_UserName &amp; "@" &amp; gSession_Postoffice with row ids to find the caller's own
    ''' mailbox. gSession_AuthRights decides whether the ADMIN branches offer actions and whether
    ''' ADD-MBX may grant SYSADMIN.
    ''' </summary>
    Public gSession_Postoffice As String = ""
    Public gSession_UserName As String = ""
    ''' <summary>
    ''' Replaced in Page_Load by the session's AUTH_PASSWORD before any command runs.
    ''' </summary>
    Private gSession_Password As String = "password"
    Public gSession_AuthRights As String = ""
    Public gSession_Lang As String = ""
    ''' <summary>
    ''' Rows per page for the list helpers, read from IPP with 10 as the default. It is also the
    ''' divisor in each helper's page-count calculation, which is why that calculation sits inside a
    ''' Try.
    ''' </summary>
    Public gItemsPerPage As Long
    ''' <summary>
    ''' Browser hint taken from the Browser argument. The constants below are its values, and the IE
    ''' value is the fallback when the argument cannot be converted to a number.
    ''' </summary>
    Private gClientBrowserType As Long
    Private Const BROWSER_TYPE_IE = &H1
    Private Const BROWSER_TYPE_FF = &H2
    Private Const BROWSER_TYPE_OTHER = &H3
    Private Const BROWSER_TYPE_SAFARI = &H4

    ''' <summary>
    ''' Two-factor setting cached for all requests in the application. The value -1 means not yet
    ''' read, and AllowTwoFactorAuthentication replaces it with the registry value on first use.
    ''' Nothing in this class sets it back to -1, so a later registry change is only seen after the
    ''' application restarts.
    ''' </summary>
    Public Shared bAllowTwoFactorAuthentication As Integer = -1

    ''' <summary>
    ''' Returns its argument unchanged. Mailbox names taken from the request pass through it before
    ''' use.
    ''' </summary>
    Private Function ParseRequest(ByVal prmValue As String) As String
        Return prmValue
    End Function
    ''' <summary>
    ''' Decides which postoffice a command may act on. The requested value is used only when the
    ''' enterprise feature is installed and the session's rights equal "SYSADMIN". Every other
    ''' caller gets the session's AUTH_ACCOUNT whatever it asked for: for example, an ADMIN of
    ''' postoffice A asking for B still gets A. And does not short-circuit, so both checks always
    ''' run.
    ''' </summary>
    Private Function ParseSession(ByVal prmValue As String) As String
        If CylaTia.Features.IsEnterpriseInstalled() And Session("AUTH_RIGHTS") = "SYSADMIN" Then
            Return prmValue
        End If

        Return Session("AUTH_ACCOUNT")
    End Function

    ''' <summary>
    ''' Turns Nothing into "" and returns any other string as it is. Although the parameter is
    ''' ByRef, the caller's variable is never assigned.
    ''' </summary>
    Private Function NullToEmpty(ByRef sValue As String) As String
        If String.IsNullOrEmpty(sValue) Then
            Return ""
        End If

        Return sValue
    End Function

    ''' <summary>
    ''' Reports whether two-factor sign-in is on. The first call loads the "Two Factor Status"
    ''' registry value into the shared cache; later calls only compare the cache with 1. Any stored
    ''' value other than 1 means off.
    ''' </summary>
    Public Shared Function AllowTwoFactorAuthentication() As Boolean
        If bAllowTwoFactorAuthentication = -1 Then
            bAllowTwoFactorAuthentication = CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "Two Factor Status", 0, "")
        End If

        Return bAllowTwoFactorAuthentication = 1
    End Function

    ''' <summary>
    ''' Entry point for every command, and the order of its checks matters. LOGIN is handled first
    ''' because a caller signing in has no session yet. Next, an empty session gets TIMEOUT, the
    ''' session values are copied into fields, and a caller who is not an admin gets Failure and the
    ''' request ends. Only a request whose ME_VALIDATIONTOKEN matches the session reaches the
    ''' command Select Case, where each branch writes its own reply.
    ''' </summary>
    Sub Page_Load(ByVal Sender As Object, ByVal E As System.EventArgs) Handles MyBase.Load
        ' With two-factor on, view state is switched off for this page.
        If AllowTwoFactorAuthentication() Then
            Page.EnableViewState = False
        End If

        ' Default content type for the XML replies. The JSON, HTML, image and download branches
        ' replace it before writing.
        Response.ContentType = "text/xml"

        Dim bAdminUser As Boolean
        Dim bSysadminUser As Boolean
        Dim oResult As RequestResult

        ' Request.Item searches the query string, form, cookies and server variables in turn, so
        ' Cmd may arrive by GET or POST. Only the LOGIN test upper-cases it; the Select Case below
        ' matches Cmd as sent.
        Dim Cmd = Me.Request.Item("Cmd")

        ' The login path runs ahead of the session check because the caller has no AUTH_USERNAME
        ' yet. It answers with JSON and ends the request.
        If Cmd.ToUpper = "LOGIN" Then
            Dim sUserName As String

            ' Tries the UserName argument through the inherited ParseRequestArgument with the
            ' email-address shape. If that gives nothing, the raw txtUsername form field is used
            ' instead.
            sUserName = ParseRequestArgument("UserName", CylaTia.SessionValidation.ArgumentShape.EmailAddress, "")
            If String.IsNullOrEmpty(sUserName) Then
                sUserName = Me.Request.Item("txtUsername")
            End If

            ' Each login value is read under its API name first and its login-form control name
            ' second, so both script clients and the HTML form work. The pairs are
            ' Password/txtPassword, Key/txtKey, ddlLanguages/LangId and ddlSkins/Skin.
            Dim sPassword As String
            sPassword = Me.Request.Item("Password")
            If String.IsNullOrEmpty(sPassword) Then
                sPassword = Me.Request.Item("txtPassword")
            End If

            Dim sKey As String

            sKey = Me.Request.Item("Key")
            If String.IsNullOrEmpty(sKey) Then
                sKey = Me.Request.Item("txtKey")
            End If

            Dim sLanguage As String

            sLanguage = Me.Request.Item("ddlLanguages")
            If String.IsNullOrEmpty(sLanguage) Then
                sLanguage = Me.Request.Item("LangId")
            End If

            Dim sSkin As String
            sSkin = Me.Request.Item("ddlSkins")
            If String.IsNullOrEmpty(sSkin) Then
                sSkin = Me.Request.Item("Skin")
            End If

            Dim bRememberUser As Boolean = False
            Dim sRememberUser As String

            ' An HTML checkbox posts "on" when ticked and nothing when clear. Only "on", in any
            ' case, turns remember-me on; any other value or a missing field leaves it False.
            sRememberUser = Me.Request.Item("chkRemember")
            If String.IsNullOrEmpty(sRememberUser) = False Then
                If sRememberUser.ToLower() = "on" Then
                    bRememberUser = True
                End If
            End If


            ' ProcessLogin fills this result object, which is then serialized as the whole
            ' response body.
            Dim oResponse = New WebAdminLoginResult

            ' Passes the HTTP context, the collected credentials and options, and False as the
            ' last argument. The outcome reaches the client only through oResponse.
            Login.ProcessLogin(Context, oResponse, sUserName, sPassword, sKey, sLanguage, sSkin, bRememberUser, False)

            ' JavaScriptSerializer writes the result's public properties as one JSON object.
            Dim serializer = New System.Web.Script.Serialization.JavaScriptSerializer()
            Dim jsonresponse As String = serializer.Serialize(oResponse)

            ' These four settings stop browsers and proxies from reusing a login reply: no-cache
            ' headers, an expiry of zero and an absolute expiry of now.
            Response.CacheControl = "no-cache"
            Response.AddHeader("Pragma", "no-cache")
            Response.Expires = 0
            Response.ExpiresAbsolute = Now()
            Response.ContentType = "application/json"
            Response.Write(jsonresponse)

            ' Response.End stops the request. Exit Sub keeps control from falling into the session
            ' check if it ever returns here.
            Response.End()
            Exit Sub
        End If


        ' Len of a missing session value is 0, so a session with no user name or no password gets
        ' the TIMEOUT schema. Clients can tell that apart from a command failure. Or evaluates
        ' both sides.
        If Len(Session("AUTH_USERNAME")) <= 0 Or Len(Session("AUTH_PASSWORD")) <= 0 Then
            Response.Write("<BASEELEMENT SCHEMA=""TIMEOUT"">" & vbNewLine)
            Response.Write("</BASEELEMENT>")
            Response.End()
            Exit Sub
        End If

        ' The list helpers and the ADD-MBX rights check read these copies later; nothing refreshes
        ' them during the request.
        gSession_UserName = Session("AUTH_USERNAME")
        gSession_Postoffice = Session("AUTH_ACCOUNT")
        gSession_Password = Session("AUTH_PASSWORD")
        gSession_AuthRights = Session("AUTH_RIGHTS")
        gSession_Lang = Session("lang")
        ' Both flags come from the session. Either one passes the admin check below, while
        ' bSysadminUser alone gates most commands.
        bAdminUser = CylaTia.Features.UserIsADMIN(Session)
        bSysadminUser = CylaTia.Features.UserIsSYSADMIN(Session)

        ' Language tokens file.
        Dim oRegistryAccess = New CylaTia.RegistryAccess
        ' The token file path is the registry application directory plus a backslash plus a file
        ' name ending in "-tokens-", the session language and ".map". A session language of "en",
        ' for example, picks the "-tokens-en.map" file.
        Dim sTokenFile = oRegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\" & "WebAdmin-Mondo.net-tokens-" & Me.gSession_Lang & ".map"
        ' Loaded once per request; every localized label and message written below comes from it.
        oLanguageTokens = New CylaTia.Localization.LanguageTokens(sTokenFile, False)

        ' Option, contact and mailbox-size lookups run against the signed-in account and user, not
        ' against any Postoffice argument.
        gSelectedPostoffice = Session("AUTH_ACCOUNT")
        gSelectedMailbox = Session("AUTH_USERNAME")

        Try
            ' Assigning the string to a Long converts it implicitly. Text that is not a number
            ' throws, and the catch falls back to the IE constant.
            gClientBrowserType = Me.Request.Item("Browser")
        Catch ex As Exception
            gClientBrowserType = BROWSER_TYPE_IE
        End Try

        ' Turns URL-style paths into backslash paths, for example "/Inbox/Work" becomes
        ' "\Inbox\Work". A missing or empty Folder means the root "\".
        If Me.Request.Item("Folder") <> "" Then
            RelativeFolderPath = Replace(Me.Request.Item("Folder"), "/", "\")
        Else
            RelativeFolderPath = "\"
        End If
        ' IPP sets the rows per page for the list helpers; when it is absent or empty, the value
        ' is 10.
        If Me.Request.Item("IPP") <> "" Then gItemsPerPage = Me.Request.Item("IPP") Else gItemsPerPage = 10
        ' The list commands use strPostoffice. ParseSession limits non-sysadmins to their own
        ' account, and an empty result also falls back to that account.
        Dim strPostoffice = ParseSession(Me.Request.Item("Postoffice"))
        If Len(strPostoffice) <= 0 Then strPostoffice = gSession_Postoffice

        Dim strFilter = Me.Request.Item("Filter")
        If Len(strFilter) <= 0 Then strFilter = ""
        ' The list helpers append SortOrder to the sort field to form the DataView sort
        ' expression, for example "Username Asc". An empty value defaults to "Asc".
        Dim strSortOrder = Me.Request.Item("SortOrder")
        If Len(strSortOrder) <= 0 Then strSortOrder = "Asc"

        ' Error text shared by the branches. Branches that set it pass it to WriteStatusResponse,
        ' and IPLIST-ADD and IPLIST-REMOVE clear it before use.
        Dim strError As String = "" ' This gets passed to actions that might want to fill in error text
        oResult = RequestResult.Success
        ' A caller with neither ADMIN nor SYSADMIN rights gets a Failure status, and Response.End
        ' stops the request here, so no command below runs for them.
        If Not (bAdminUser Or bSysadminUser) Then
            oResult = RequestResult.Failure
            strError = "You must be an administrator to access these features"
            WriteStatusResponse(oResult, Cmd, strError)
            Response.End()
        End If

        ' The token must come with every command and equal the ME_VALIDATIONTOKEN stored in the
        ' session. A missing argument becomes "" so the Length test below can run.
        Dim token As String = Me.Request("ME_VALIDATIONTOKEN")
        If token Is Nothing Then token = ""

        ' AndAlso skips the session comparison when the token is empty, so an empty token never
        ' matches, even against an empty session value. Without a match, the request gets the
        ' UNKNOWN error envelope at the end.
        If token.Length > 0 AndAlso token = Session("ME_VALIDATIONTOKEN") Then
            ' Cases are matched against Cmd exactly as sent. A Cmd that matches no case writes
            ' nothing, so the response body stays empty.
            Select Case Cmd
                ' Clearing the user name, account and password makes the next request fail the
                ' session check and receive TIMEOUT.
                Case "LOGOUT"
                    Session("AUTH_USERNAME") = ""
                    Session("AUTH_ACCOUNT") = ""
                    Session("AUTH_PASSWORD") = ""
                    ' LOGOUT answers with the VALUE envelope: RETURNVALUE 1 and an ERROR block
                    ' with ERRORVALUE 0, not the RESULT shape from WriteStatusResponse.
                    Response.Write("<BASEELEMENT SCHEMA=""VALUE"" METHOD=""" & Me.Request.Item("Cmd") & """>" & vbNewLine)
                    Response.Write("<RETURNVALUE>1</RETURNVALUE>" & vbNewLine)
                    Response.Write("<ERROR>" & vbNewLine)
                    Response.Write("<ERRORVALUE>0</ERRORVALUE>" & vbNewLine)
                    Response.Write("<ERRORDETAILS></ERRORDETAILS>" & vbNewLine)
                    Response.Write("</ERROR>" & vbNewLine)
                    Response.Write("</BASEELEMENT>")

                ' Sysadmins get the settings JSON that Fetch builds from the Controls, Params and
                ' Target arguments, with the settings object loaded before and closed after.
                ' Response.End runs for every caller, so a non-sysadmin gets an empty body.
                Case "FETCH-SETTINGS"
                    If bSysadminUser Then
                        Dim oSettings = New CylaTia.Administration.Settings
                        oSettings.Load()
                        Dim sSettings = oSettings.Fetch("", Me.Request.Item("Controls"), Me.Request.Item("Params"), Me.Request.Item("Target"))
                        oSettings.Close()
                        Response.ContentType = "application/json"
                        Response.Write(sSettings)
                    End If
                    Response.End()

                ' A blank FilterName skips creation and only fills the error text. The status flag
                ' is 1 when FilterStatus is absent, because ToLower on Nothing throws and the
                ' catch picks 1. It is 1 for "on" in any case and 0 for any other value, so a form
                ' without the field creates an enabled filter.
                Case "ADD-FILTER"
                    'Create a new Filter if the attributes specified are valid
                    If bSysadminUser Then
                        Dim sPostoffice As String = Me.Request.Item("Postoffice")
                        Dim sMailbox As String = Me.Request.Item("Mailbox")

                        Dim sFilter_Name As String = Me.Request.Item("FilterName")
                        If Not String.IsNullOrEmpty(sFilter_Name) Then
                            Dim iFilter_Status As Integer = 0

                            Try
                                iFilter_Status = IIf(Me.Request.Item("FilterStatus").ToLower = "on", 1, 0)
                            Catch ex As Exception
                                iFilter_Status = 1
                            End Try

                            ' CreateFilter signals success with 1; any other return marks the
                            ' request as failed. The empty strings and Nothing fill its remaining
                            ' parameters.
                            If CylaTia.Administration.Filter.CreateFilter(sFilter_Name, iFilter_Status, "", sPostoffice, sMailbox, "", "", Nothing) <> 1 Then
                                oResult = RequestResult.Failure
                            End If
                        Else
                            strError = "Filter name cannot be blank"
                        End If
                    End If
                    WriteStatusResponse(oResult, Cmd, strError)

                ' Needs both FilterEntryID and FilterName. A missing one, a non-sysadmin caller,
                ' or a SetFilterName return other than 1 all give Failure.
                Case "RENAME-FILTER"
                    If bSysadminUser Then

                        Dim sPostoffice As String = Me.Request.Item("Postoffice")
                        Dim sMailbox As String = Me.Request.Item("Mailbox")

                        Dim sFilterEntryId As String = Me.Request.Item("FilterEntryID")
                        Dim sFilter_Name As String = Me.Request.Item("FilterName")

                        If Not String.IsNullOrEmpty(sFilterEntryId) And Not String.IsNullOrEmpty(sFilter_Name) Then
                            'Rename Filter
                            If CylaTia.Administration.Filter.SetFilterName(sFilterEntryId, sFilter_Name, sPostoffice, sMailbox, "") <> 1 Then
                                oResult = RequestResult.Failure
                            End If
                        Else
                            oResult = RequestResult.Failure
                        End If

                    Else
                        oResult = RequestResult.Failure
                    End If
                    WriteStatusResponse(oResult, Cmd, strError)


                ' Removes the filter FilterEntryID within the given postoffice and mailbox. A
                ' missing id, a non-sysadmin caller, or a RemoveFilter return other than 1 gives
                ' Failure.
                Case "DELETE-FILTER"
                    'Delete the specified filter
                    If bSysadminUser Then
                        Dim sPostoffice As String = Me.Request.Item("Postoffice")
                        Dim sMailbox As String = Me.Request.Item("Mailbox")

                        Dim sFilterEntryId As String = Me.Request.Item("FilterEntryID")
                        If Not String.IsNullOrEmpty(sFilterEntryId) Then
                            If CylaTia.Administration.Filter.RemoveFilter(sFilterEntryId, sPostoffice, sMailbox, "") <> 1 Then
                                oResult = RequestResult.Failure
                            End If
                        Else
                            oResult = RequestResult.Failure
                        End If
                    Else
                        oResult = RequestResult.Failure
                    End If
                    WriteStatusResponse(oResult, Cmd, strError)


                ' Target is lower-cased, so "Filter" and "FILTER" both match. Only the filter
                ' target is handled; any other non-empty target changes nothing and the status
                ' stays Success. A missing Target gives Failure.
                Case "SET-STATE"
                    If bSysadminUser Then
                        Dim sPostoffice As String = Me.Request.Item("Postoffice")
                        Dim sMailbox As String = Me.Request.Item("Mailbox")

                        Dim sTarget As String = Me.Request.Item("Target")

                        If Not String.IsNullOrEmpty(sTarget) Then
                            Dim sState As String = Me.Request.Item("State")

                            sTarget = sTarget.ToLower()
                            Select Case sTarget
                                Case "filter"
                                    'Enable/disable the filter
                                    Dim iState As Integer = 0
                                    Dim sFilterEntryId As String = Me.Request.Item("FilterEntryId")

                                    Try
                                        ' State must convert to an integer: "1" gives 1, while
                                        ' "on" or a missing value makes CInt throw and the state
                                        ' falls back to 0. The reply's status does not depend on
                                        ' what SetFilterState returns.
                                        iState = CInt(sState)
                                    Catch ex As Exception
                                        iState = 0
                                    End Try

                                    CylaTia.Administration.Filter.SetFilterState(sFilterEntryId, iState, sPostoffice, sMailbox, "")

                            End Select
                        Else
                            oResult = RequestResult.Failure
                        End If
                    End If

                    WriteStatusResponse(oResult, Cmd)

                ' ChangeFilterOrder's result is used as a Boolean, so any non-zero return counts
                ' as success. Pos is passed as the raw string. A missing FilterEntryID produces
                ' "Invalid Parameters" with Failure.
                Case "SET-FILTER-POS"
                    Dim sError As String = ""
                    If bSysadminUser Then
                        'set the position of the filter in the list
                        Dim sPostoffice As String = Me.Request.Item("Postoffice")
                        Dim sMailbox As String = Me.Request.Item("Mailbox")
                        Dim sFilterEntryId As String = Me.Request.Item("FilterEntryID")
                        Dim sPos As String = Me.Request.Item("Pos")

                        If Not String.IsNullOrEmpty(sFilterEntryId) Then
                            If CylaTia.Administration.Filter.ChangeFilterOrder(sFilterEntryId, sPos, sPostoffice, sMailbox, "") Then
                                oResult = RequestResult.Success
                            Else
                                oResult = RequestResult.Failure
                            End If
                        Else
                            sError = "Invalid Parameters"
                            oResult = RequestResult.Failure
                        End If

                    End If
                    WriteStatusResponse(oResult, Cmd, sError)


                ' The whole posted form goes to AddFilterAction, which reads the task fields from
                ' it, and ActionId selects the filter action. A content type containing "form"
                ' covers both application/x-www-form-urlencoded and multipart/form-data; other
                ' types skip the call and leave oResult as it was.
                Case "ADD-FILTER-ACTION"
                    'Add a task to the filter
                    If bSysadminUser Then
                        Dim sPostoffice As String = Me.Request.Item("Postoffice")
                        Dim sMailbox As String = Me.Request.Item("Mailbox")

                        Dim strActionId As String = Me.Request.Item("ActionId")
                        'add the task

                        If Me.Request.ContentType.ToLower.Contains("form") Then
                            If CylaTia.Administration.Task.AddFilterAction(Me.Request.Form, strActionId, sPostoffice, sMailbox, "") <> 1 Then
                                oResult = RequestResult.Failure
                            End If
                        End If
                    End If
                    WriteStatusResponse(oResult, Cmd)

                ' Needs both ActionId and TaskId. A form body is passed to EditFilterAction; a
                ' non-form body gives Failure, and so does any return other than 1.
                Case "EDIT-FILTER-ACTION"
                    'Edit a task of the filter
                    If bSysadminUser Then
                        Dim sPostoffice As String = Me.Request.Item("Postoffice")
                        Dim sMailbox As String = Me.Request.Item("Mailbox")

                        Dim sActionId As String = Me.Request.Item("ActionId")
                        Dim sTaskId As String = Me.Request.Item("TaskId")

                        If Not String.IsNullOrEmpty(sActionId) And Not String.IsNullOrEmpty(sTaskId) Then
                            If Me.Request.ContentType.ToLower.Contains("form") Then
                                Dim iReturnValue As Integer = CylaTia.Administration.Task.EditFilterAction(Me.Request.Form, sActionId, sTaskId, sPostoffice, sMailbox, "")
                                If iReturnValue <> 1 Then oResult = RequestResult.Failure
                            Else

                                oResult = RequestResult.Failure
                            End If
                        End If
                    End If
                    WriteStatusResponse(oResult, Cmd)

                ' Deletes task TaskId from action ActionId. A non-sysadmin caller gets Failure,
                ' and DeleteTask must return 1 for success.
                Case "DELETE-FILTER-ACTION"
                    'Delete a task from the filter
                    If bSysadminUser Then
                        Dim sPostoffice As String = Me.Request.Item("Postoffice")
                        Dim sMailbox As String = Me.Request.Item("Mailbox")

                        Dim sActionId As String = Me.Request.Item("ActionId")
                        Dim sTaskId As String = Me.Request.Item("TaskId")

                        If Not String.IsNullOrEmpty(sActionId) And Not String.IsNullOrEmpty(sTaskId) Then
                            If CylaTia.Administration.Filter.DeleteTask(sActionId, sTaskId, sPostoffice, sMailbox, "") <> 1 Then
                                oResult = RequestResult.Failure
                            End If
                        End If
                    Else
                        oResult = RequestResult.Failure
                    End If
                    WriteStatusResponse(oResult, Cmd)

                ' Pos gives an absolute position. When Pos is empty, the code switches to relative
                ' mode and reads RelPos instead. For example, RelPos "-1" gives iPos -1 with
                ' bRelative True, while Pos "3" gives 3 with bRelative False. ActionId, TaskId and
                ' the chosen position are all required.
                Case "SET-TASK-POS"
                    'set the postion of the task in the list
                    Dim sError As String = ""
                    If bSysadminUser Then
                        Dim sPostoffice As String = Me.Request.Item("Postoffice")
                        Dim sMailbox As String = Me.Request.Item("Mailbox")

                        Dim sActionId As String = Me.Request.Item("ActionId")
                        Dim sTaskId As String = Me.Request.Item("TaskId")
                        Dim sPos As String = Me.Request.Item("Pos")
                        Dim bRelative As Boolean = False
                        'support relative repositioning of tasks
                        If String.IsNullOrEmpty(sPos) Then
                            bRelative = True
                            sPos = Me.Request.Item("RelPos")
                        End If

                        If Not String.IsNullOrEmpty(sActionId) And Not String.IsNullOrEmpty(sTaskId) And Not String.IsNullOrEmpty(sPos) Then
                            Dim iPos As Integer = CType(sPos, Integer)

                            If CylaTia.Administration.Task.SetTaskPosition(sActionId, sTaskId, iPos, bRelative, sPostoffice, sMailbox, "") <> 1 Then
                                oResult = RequestResult.Failure
                            End If

                        Else
                            sError = "Invalid Parameters"
                            oResult = RequestResult.Failure
                        End If
                    End If
                    WriteStatusResponse(oResult, Cmd)

                ' For sysadmins with a CriteriaId, the posted filterCriteriaScript is written to
                ' the path GetScriptPath returns for that criteria and postoffice. The save's
                ' outcome does not change the reply. An empty CriteriaId gives "Invalid
                ' Parameters" with Failure.
                Case "SAVE-FILTER-SCRIPT"
                    Dim sPostoffice As String = Me.Request.Item("Postoffice")
                    Dim sCriteriaId As String = Me.Request.Item("CriteriaId")

                    Dim sError As String = ""
                    'save a scripted criteria
                    Dim sCriteriaScript As String = Me.Request.Item("filterCriteriaScript")
                    If Not bSysadminUser Then
                        oResult = RequestResult.Failure
                    ElseIf Not String.IsNullOrEmpty(sCriteriaId) Then
                        Dim sScriptFile As String
                        sScriptFile = CylaTia.Administration.Filter.GetScriptPath(sCriteriaId, sPostoffice, False)
                        CylaTia.Administration.Filter.SaveScriptContents(sScriptFile, sCriteriaScript)

                    Else
                        sError = "Invalid Parameters"
                        oResult = RequestResult.Failure
                    End If

                    WriteStatusResponse(oResult, Cmd, sError)

                ' Calls DeActivateScript for the criteria and postoffice with True as its second
                ' argument. For a sysadmin, the reply is Success whatever that call does.
                Case "SAVE-FILTER-STANDARD"
                    'Save filter, flip filter to the appropriate mode and save any details
                    Dim sCriteriaId As String = Me.Request.Item("CriteriaId")
                    Dim sPostoffice As String = Me.Request.Item("Postoffice")
                    If bSysadminUser Then
                        CylaTia.Administration.Filter.DeActivateScript(sCriteriaId, True, sPostoffice)
                    Else
                        oResult = RequestResult.Failure
                    End If

                    WriteStatusResponse(oResult, Cmd)

                ' Counterpart of SAVE-FILTER-STANDARD: it calls ActivateScript for the given
                ' criteria and postoffice, and only the sysadmin check affects the status.
                Case "SAVE-FILTER-SCRIPTED"

                    Dim sCriteriaId As String = Me.Request.Item("CriteriaId")
                    Dim sPostoffice As String = Me.Request.Item("Postoffice")
                    If bSysadminUser Then
                        CylaTia.Administration.Filter.ActivateScript(sCriteriaId, True, sPostoffice)
                    Else
                        oResult = RequestResult.Failure
                    End If

                    WriteStatusResponse(oResult, Cmd)


                ' Checks a posted script without saving it. CheckScriptSyntax fills sScriptError,
                ' and a return of 2 is treated as failure: the VB Err number and description are
                ' appended and the reply is Failure. Any other return replaces the text with the
                ' success message.
                Case "CHECK-FILTER-SCRIPT"

                    Dim postedContents As String = Me.Request.Item("filterCriteriaScript")
                    Dim sScriptError As String = ""
                    Dim iCheckReturn As Integer = CylaTia.Administration.Filter.CheckScriptSyntax(postedContents, sScriptError)
                    If iCheckReturn = 2 Then
                        sScriptError = sScriptError & "Error: " & Err.Number & " " & Err.Description
                        oResult = RequestResult.Failure
                    Else
                        sScriptError = "Script Enumeration Successful"
                    End If
                    WriteStatusResponse(oResult, Cmd, sScriptError)


                ' OrElse keeps EditFilterCriteria from running for non-sysadmins. For sysadmins it
                ' receives the posted form, CriteriaId and RuleId, and only a return of 1 counts
                ' as success.
                Case "EDIT-FILTER-RULE"

                    Dim sPostoffice As String = Me.Request.Item("Postoffice")
                    Dim sMailbox As String = Me.Request.Item("Mailbox")
                    Dim sCriteriaId As String = Me.Request.Item("CriteriaId")
                    Dim sRuleId As String = Me.Request.Item("RuleId")

                    If Not bSysadminUser OrElse CylaTia.Administration.Criteria.EditFilterCriteria(Me.Request.Form, sCriteriaId, sRuleId, sPostoffice, sMailbox, "") <> 1 Then
                        oResult = RequestResult.Failure
                    End If
                    WriteStatusResponse(oResult, Cmd, strError)

                Case "GREYLIST-ADD"
                    If bSysadminUser Then
                        Dim sIPAddresses As String = Me.Request.Item("Items")
                        Dim items() As String = Split(sIPAddresses, ",")
                        Dim item As String
                        For Each item In items
                            CylaTia.Administration.SMTPAccess.AddIPToGreylistExceptions(item)
                        Next
                    End If

                    WriteStatusResponse(RequestResult.Success, Cmd)

                ' Only sysadmins get a reply here; any other caller receives an empty body.
                Case "GREYLIST-REMOVE"
                    If bSysadminUser Then
                        Dim sItems As String = Me.Request.Item("Items")
                        Dim items() As String = Split(sItems, ",")
                        Dim item As String
                        For Each item In items
                            CylaTia.Administration.SMTPAccess.RemoveIPFromGreylistExceptions(item)
                        Next
                        WriteStatusResponse(RequestResult.Success, Cmd)
                    End If

                ' Addresses are added one at a time, and the loop stops at the first False return,
                ' so addresses before it stay added. ExtendedStatus collects the description that
                ' goes out as the error text.
                Case "BLOCKEDADDRESS-ADD"
                    Dim ExtendedStatus As New CylaTia.Administration.ExtendedStatusResult
                    If bSysadminUser Then
                        Dim sItems As String = Me.Request.Item("Items")
                        Dim items() As String = Split(sItems, ",")
                        Dim item As String
                        Dim bResult As Boolean
                        For Each item In items
                            bResult = CylaTia.Administration.SMTPAccess.AddSMTPBlockedAddress(item, "", ExtendedStatus)
                            If Not bResult Then 'In one case only, the web method failed and we will respond accordingly
                                oResult = RequestResult.Failure
                                Exit For
                            End If
                        Next
                    End If
                    WriteStatusResponse(oResult, Cmd, ExtendedStatus.Description)

                ' Removes each comma-separated IP from the block list and stops at the first
                ' removal that returns False. Earlier removals are kept, and a non-sysadmin caller
                ' gets Failure.
                Case "IPBLOCK-REMOVE"
                    If bSysadminUser Then
                        Dim sItems As String = Me.Request.Item("Items")
                        Dim items() As String = Split(sItems, ",")
                        Dim item As String
                        For Each item In items
                            If Not CylaTia.Administration.SMTPAccess.RemoveIPFromBlockList(item) Then
                                oResult = RequestResult.Failure
                                Exit For
                            End If
                        Next
                    Else
                        oResult = RequestResult.Failure
                    End If
                    WriteStatusResponse(oResult, Cmd)

                ' Same early-stop loop as BLOCKEDADDRESS-ADD, deleting each blocked address in
                ' turn.
                Case "BLOCKEDADDRESS-REMOVE"
                    If bSysadminUser Then
                        Dim sItems As String = Me.Request.Item("Items")
                        Dim items() As String = Split(sItems, ",")
                        Dim item As String
                        Dim bResult As Boolean
                        For Each item In items
                            bResult = CylaTia.Administration.SMTPAccess.DeleteSMTPBlockedAddress(item, "")
                            If Not bResult Then 'In one case only, the web method failed and we will respond accordingly
                                oResult = RequestResult.Failure
                                Exit For
                            End If
                        Next
                    End If
                    WriteStatusResponse(oResult, Cmd)

                ' One access list is targeted, chosen by the first non-empty field in this order:
                ' smtpRelayAccess (RELAY), smtpIPAccess (SMTP), popIPAccess (POP). With none set,
                ' the scheme stays RELAY. The chosen field's value becomes the default permission,
                ' and the empty sHandlerName goes to every config call.
                Case "IPLIST-ADD"
                    oResult = RequestResult.Success
                    strError = ""
                    If bSysadminUser Then
                        Dim sItems As String = Me.Request.Item("Items")
                        If Not String.IsNullOrEmpty(sItems) Then
                            Dim items() As String = Split(sItems, ",")
                            Dim sPermissionValue As String = ""
                            Dim sPermissionValueType As String = Me.Request.Item("smtpRelayAccess")
                            Dim sSMTPPermission As String = Me.Request.Item("smtpIPAccess")
                            Dim sPOPPermission As String = Me.Request.Item("popIPAccess")

                            Dim sScheme As String = "RELAY"
                            Dim sHandlerName As String = ""
                            If String.IsNullOrEmpty(sPermissionValueType) = False Then
                                sScheme = "RELAY"
                                sPermissionValue = sPermissionValueType
                            ElseIf String.IsNullOrEmpty(sSMTPPermission) = False Then
                                sScheme = "SMTP"
                                sPermissionValue = sSMTPPermission
                            ElseIf String.IsNullOrEmpty(sPOPPermission) = False Then
                                sScheme = "POP"
                                sPermissionValue = sPOPPermission
                            End If

                            ' A missing or non-numeric permission keeps the value 1. For example,
                            ' smtpIPAccess "0" gives scheme SMTP with permission 0.
                            Dim iPermissionValue As Integer = 1
                            'dev-1315
                            If IsNumeric(sPermissionValue) Then iPermissionValue = CLng(sPermissionValue)

                            ' The default is written, read back, and the addresses are added only
                            ' when the stored value equals the requested one. A mismatch reports
                            ' "Unable to set the default access" and adds nothing. POP uses its
                            ' own config and access-list calls, while RELAY and SMTP share the
                            ' SMTP ones with the scheme's right from GetRight.
                            If sScheme = "POP" Then
                                CylaTia.Administration.modConfig.SetPOPDefaultAccessAuthorization(iPermissionValue, sHandlerName)
                                Dim iReturnPermission As Integer = CylaTia.Administration.modConfig.GetPOPDefaultAccessAuthorization(sHandlerName)
                                If iReturnPermission = iPermissionValue Then
                                    CylaTia.Administration.POPAccess.AddAccessList(items, CylaTia.Administration.modConfig.GetRight(sScheme), iReturnPermission, "")
                                Else
                                    oResult = RequestResult.Failure
                                    strError = "Unable to set the default access"
                                End If
                            Else
                                'Adding relay ipaddresses
                                CylaTia.Administration.modConfig.SetDefaultAccessAuthorization(iPermissionValue, sScheme, sHandlerName)
                                Dim iReturnPermission As Integer = CylaTia.Administration.modConfig.GetDefaultAccessAuthorization(sScheme, sHandlerName)
                                If iReturnPermission = iPermissionValue Then
                                    CylaTia.Administration.SMTPAccess.AddAccessList(items, CylaTia.Administration.modConfig.GetRight(sScheme), iReturnPermission, "")
                                Else
                                    oResult = RequestResult.Failure
                                    strError = "Unable to set the default access"
                                End If

                            End If

                        Else
                            strError = "No IP Addresses were specified"
                        End If

                    Else
                        oResult = RequestResult.Failure
                        strError = "SYSADMIN Required"
                    End If
                    WriteStatusResponse(oResult, Cmd, strError)


                ' Picks the list the same way as IPLIST-ADD, but the addresses come from a field
                ' tied to the scheme. These are Items for RELAY, smtpIPAccessAddresses for SMTP
                ' and popIPAccessAddresses for POP. Each later block runs only while
                ' sPermissionValueType is still empty, so that variable marks whether a permission
                ' field has already been found.
                Case "IPLIST-REMOVE"

                    oResult = RequestResult.Success
                    strError = ""
                    If bSysadminUser Then
                        'for ip address removals, we can remove from POP/SMTP or Relay lists of IP addresses
                        'we need to declare an empty handler when working with Relay access
                        Dim sScheme = "RELAY"
                        Dim sHandlerName = ""
                        Dim sPermission As String = ""

                        Dim sItems As String() = Nothing
                        Dim sPermissionValueType As String = Me.Request.Item("smtpRelayAccess")
                        If Not String.IsNullOrEmpty(sPermissionValueType) Then
                            Dim item = Me.Request.Item("Items")
                            sItems = Split(item, ",")
                            sScheme = "RELAY"
                            sPermission = sPermissionValueType
                        End If

                        If String.IsNullOrEmpty(sPermissionValueType) Then
                            sPermissionValueType = Me.Request.Item("smtpIPAccess")
                            If Not String.IsNullOrEmpty(sPermissionValueType) Then
                                sScheme = "SMTP"
                                Dim item = Me.Request.Item("smtpIPAccessAddresses")
                                If Not String.IsNullOrEmpty(item) Then
                                    sItems = Split(item, ",")
                                Else
                                    strError = "Param Error"
                                End If
                                sPermission = sPermissionValueType
                            End If
                        End If

                        If String.IsNullOrEmpty(sPermissionValueType) Then
                            sPermissionValueType = Me.Request.Item("popIPAccess")
                            If Not String.IsNullOrEmpty(sPermissionValueType) Then
                                Dim sItem = Me.Request.Item("popIPAccessAddresses")
                                sScheme = "POP"
                                If Not String.IsNullOrEmpty(sItem) Then
                                    sScheme = "POP"
                                    sItems = Split(sItem, ",")
                                Else
                                    strError = "Param Error"
                                    oResult = RequestResult.Failure
                                End If
                                sPermission = sPermissionValueType
                            End If
                        End If

                        ' When no permission field was sent at all, the request is marked Failure
                        ' with "Unhandled".
                        If String.IsNullOrEmpty(sPermission) Then
                            oResult = RequestResult.Failure
                            strError = "Unhandled"
                        End If

                        'dev-1315
                        Dim iPermissionValue As Integer = 1
                        ' Same set, read back and compare sequence as IPLIST-ADD; the removal runs
                        ' only when the read-back default equals the requested value.
                        If IsNumeric(sPermission) Then iPermissionValue = CLng(sPermission)

                        If sScheme = "POP" Then
                            CylaTia.Administration.modConfig.SetPOPDefaultAccessAuthorization(iPermissionValue, sHandlerName)
                            Dim iReturnPermission As Integer = CylaTia.Administration.modConfig.GetPOPDefaultAccessAuthorization(sHandlerName)
                            If iReturnPermission = iPermissionValue Then
                                CylaTia.Administration.POPAccess.RemoveAccessList(sItems, CylaTia.Administration.modConfig.GetRight(sScheme), iReturnPermission, "")
                            Else
                                oResult = RequestResult.Failure
                                strError = "Unable to set the default access"
                            End If
                        Else
                            'remove the default and switch
                            CylaTia.Administration.modConfig.SetDefaultAccessAuthorization(iPermissionValue, sScheme, sHandlerName)
                            Dim iReturnPermission As Integer = CylaTia.Administration.modConfig.GetDefaultAccessAuthorization(sScheme, sHandlerName)
                            If iReturnPermission = iPermissionValue Then
                                CylaTia.Administration.SMTPAccess.RemoveAccessList(sItems, CylaTia.Administration.modConfig.GetRight(sScheme), iReturnPermission, "")
                            Else
                                oResult = RequestResult.Failure
                                strError = "Unable to set the default access"
                            End If
                        End If

                    Else
                        strError = "SYSADMIN Required"
                        oResult = RequestResult.Failure
                    End If
                    WriteStatusResponse(oResult, Cmd, strError)

                ' The port must be numeric, or the request fails before anything is stored. An IP
                ' address that does not parse, such as "*" or an empty value, is stored as "" in
                ' the binding. AppSite defaults to "WebMail". When AddSiteHeader returns 1, the
                ' host's postoffice, skin, base and language go through UpdateSiteSettings. Any
                ' exception gives Failure with its message as the error text.
                Case "ADD-SITEHEADER"
                    If bSysadminUser Then
                        Dim oBindingDetails As New CylaTia.Administration.Web.WebApplication.BindingDetails
                        Try
                            If IsNumeric(Me.Request.Item("hostheaderPort")) Then
                                oBindingDetails.iPort = CInt(Me.Request.Item("hostheaderPort"))

                                oBindingDetails.sHostName = Me.Request.Item("hostheaderHostName")
                                oBindingDetails.sIPAddress = Me.Request.Item("hostheaderIPAddress")

                                Dim sDefaultPostoffice As String = Me.Request.Item("hostheaderDefaultPostoffice")
                                Dim sSiteLanguage = Me.Request.Item("hostheaderLanguage")

                                Dim sSkin As String = Me.Request.Item("hostheaderSkin")

                                Dim sBase As String = Me.Request.Item("hostheaderBase")
                                Dim sCurrentApp As String = Me.Request.Item("AppSite")
                                If String.IsNullOrEmpty(sCurrentApp) Then sCurrentApp = "WebMail"
                                Dim oIPAddress As System.Net.IPAddress = Nothing
                                If System.Net.IPAddress.TryParse(oBindingDetails.sIPAddress, oIPAddress) = False Then oBindingDetails.sIPAddress = ""

                                Dim iResult = CylaTia.Administration.Web.WebApplication.Settings.AddSiteHeader(sCurrentApp, oBindingDetails)

                                If iResult = 1 Then
                                    UpdateSiteSettings(oBindingDetails.sHostName, sDefaultPostoffice, sSkin, sBase, sSiteLanguage)
                                Else
                                    oResult = RequestResult.Failure
                                End If
                            Else
                                oResult = RequestResult.Failure
                            End If
                        Catch ex As Exception
                            oResult = RequestResult.Failure
                            strError = ex.Message
                        End Try
                    End If
                    WriteStatusResponse(oResult, Cmd, strError)


                ' Identifies the binding to remove by port, host name and IP address within
                ' AppSite, which defaults to "WebMail". A RemoveSiteHeader return other than 1
                ' gives Failure.
                Case "DELETE-SITEHEADER"
                    If bSysadminUser Then
                        Dim oBindingDetails As New CylaTia.Administration.Web.WebApplication.BindingDetails

                        oBindingDetails.iPort = CInt(Me.Request.Item("hostheaderPort"))
                        oBindingDetails.sHostName = Me.Request.Item("hostheaderHostName")
                        oBindingDetails.sIPAddress = Me.Request.Item("hostheaderIPAddress")
                        Dim sCurrentApp As String = Me.Request.Item("AppSite")
                        If String.IsNullOrEmpty(sCurrentApp) Then sCurrentApp = "WebMail"
                        Dim iResult As Long = CylaTia.Administration.Web.WebApplication.Settings.RemoveSiteHeader(sCurrentApp, oBindingDetails)

                        If iResult <> 1 Then oResult = RequestResult.Failure
                    End If

                    WriteStatusResponse(oResult, Cmd)

                ' Fields prefixed "key_" describe the binding as it is now and locate it; the
                ' unprefixed fields hold its new values. Site settings are rewritten under the new
                ' host name only after UpdateSiteHeader returns 1.
                Case "UPDATE-SITEHEADER"
                    If bSysadminUser Then
                        Dim OldBindingDetails As New CylaTia.Administration.Web.WebApplication.BindingDetails

                        OldBindingDetails.iPort = CInt(Me.Request.Item("key_hostheaderPort"))
                        OldBindingDetails.sHostName = Me.Request.Item("key_hostheaderHostName")
                        OldBindingDetails.sIPAddress = Me.Request.Item("key_hostheaderIPAddress")

                        Dim NewBindingDetails As New CylaTia.Administration.Web.WebApplication.BindingDetails

                        NewBindingDetails.iPort = CInt(Me.Request.Item("hostheaderPort"))
                        NewBindingDetails.sHostName = Me.Request.Item("hostheaderHostName")
                        NewBindingDetails.sIPAddress = Me.Request.Item("hostheaderIPAddress")
                        Dim sCurrentApp As String = Me.Request.Item("AppSite")
                        If String.IsNullOrEmpty(sCurrentApp) Then sCurrentApp = "WebMail"
                        Dim iResult = CylaTia.Administration.Web.WebApplication.Settings.UpdateSiteHeader(sCurrentApp, OldBindingDetails, NewBindingDetails)
                        If iResult = 1 Then
                            Dim sDefaultPostoffice As String = Me.Request.Item("hostheaderDefaultPostoffice")
                            Dim sSiteLanguage = Me.Request.Item("hostheaderLanguage")
                            Dim sSkin As String = Me.Request.Item("hostheaderSkin")
                            Dim sBase As String = Me.Request.Item("hostheaderBase")
                            UpdateSiteSettings(NewBindingDetails.sHostName, sDefaultPostoffice, sSkin, sBase, sSiteLanguage)
                        Else
                            oResult = RequestResult.Failure
                        End If
                    End If

                    WriteStatusResponse(oResult, Cmd)

                ' Applies the posted key/value pairs to the loaded settings, and
                ' SetFromKeyPairList adds one entry to oList for each setting it rejects. Any
                ' rejection makes the whole request Failure. The error text then holds one line
                ' per setting, such as "Control: port(txtPort) - out of range". Only sysadmins
                ' reach the Close and Response.End.
                Case "SET-SETTINGS"
                    If bSysadminUser Then
                        Dim oList As List(Of CylaTia.Administration.Settings.Setting) = New List(Of CylaTia.Administration.Settings.Setting)
                        Dim oSettings = New CylaTia.Administration.Settings
                        oSettings.Load()
                        ' A form content type reads the pairs from the form body; anything else
                        ' reads them from the query string.
                        If Me.Request.ContentType.ToLower.Contains("form") Then
                            oSettings.SetFromKeyPairList(Me.Request.Form, oList, Nothing)
                        Else
                            oSettings.SetFromKeyPairList(Me.Request.QueryString, oList, Nothing)
                        End If

                        If oList.Count > 0 Then
                            oResult = RequestResult.Failure
                            For Each setting In oList
                                strError &= "Control: " & setting.id & "(" & setting.control & ") - " & setting.ErrorString & vbNewLine
                            Next
                        End If

                        WriteStatusResponse(oResult, Cmd, strError)

                        oSettings.Close()
                        Response.End()
                    End If

                ' Creates a mailbox. The name comes from Mailbox, or from UserMailbox when that is
                ' empty. The postoffice goes through ParseSession, so non-sysadmins can only add
                ' to their own. Creation needs a form body.
                Case "ADD-MBX"

                    Dim sUsername As String = Me.ParseRequest(Me.Request.Item("Mailbox"))
                    If String.IsNullOrEmpty(sUsername) Then sUsername = Me.ParseRequest(Me.Request.Item("UserMailbox"))
                    Dim sPostoffice As String = ParseSession(Me.Request.Item("Postoffice"))

                    If Not String.IsNullOrEmpty(sUsername) Then
                        If Me.Request.ContentType.ToLower.Contains("form") Then
                            Dim sPassword As String = Me.Request.Item("Password")
                            Dim sRights As String = Me.Request.Item("Rights")

                            ' Only a SYSADMIN may create another SYSADMIN: a SYSADMIN request from
                            ' any other caller is lowered to ADMIN. Both sides are upper-cased
                            ' before comparing.
                            If sRights.ToUpper = "SYSADMIN" And gSession_AuthRights.ToUpper <> "SYSADMIN" Then
                                sRights = "ADMIN"
                            End If

                            ' Enabled is 1 when the checkbox posts "on" and also when the field is
                            ' missing, because ToLower on Nothing throws and the catch picks 1.
                            ' Any other value gives 0.
                            Dim iUserEnabled As Integer
                            Try
                                iUserEnabled = IIf(Me.Request.Item("Enabled").ToLower = "on", 1, 0)
                            Catch ex As Exception
                                iUserEnabled = 1
                            End Try

                            ' The redirect and public-directory flags are True only for "on". A
                            ' missing field throws inside the Try and leaves them False.
                            Dim bRedirectStatus As Boolean
                            Try
                                bRedirectStatus = Me.Request.Item("RedirectStatus").ToLower = "on"
                            Catch ex As Exception
                                bRedirectStatus = False
                            End Try

                            Dim sRedirectAddress As String
                            sRedirectAddress = Me.Request.Item("RedirectAddress")

                            Dim bAddToPublicDirectory As Boolean = False
                            Try
                                bAddToPublicDirectory = Me.Request.Item("AddToDirectory").ToLower = "on"
                            Catch ex As Exception
                                bAddToPublicDirectory = False
                            End Try

                            ' An empty display name defaults to the mailbox name.
                            Dim sDisplayName As String = Me.Request.Item("DisplayName")
                            If String.IsNullOrEmpty(sDisplayName) Then sDisplayName = sUsername

                            Dim iQuotaSize As Integer = 0
                            ' The QuotaSize text is converted implicitly to an Integer. Text that
                            ' does not convert throws and leaves the quota at 0.
                            Try
                                iQuotaSize = Me.Request.Item("QuotaSize")
                            Catch ex As Exception
                                iQuotaSize = 0
                            End Try

                            ' QuotaStatus sets the quota mode. "0" means unlimited with no quota,
                            ' any other non-empty value means a limited quota of iQuotaSize, and
                            ' an absent value sets neither flag. An exception in this block falls
                            ' back to a limited quota.
                            Dim bHasQuota As Boolean = True
                            Dim bUnlimitedQuota As Boolean = False
                            Try
                                Dim sUnlimitedQuota As String = Me.Request.Item("QuotaStatus")
                                If String.IsNullOrEmpty(sUnlimitedQuota) = False Then
                                    If sUnlimitedQuota = "0" Then  'Unlimited Quota True (not Limited)
                                        bUnlimitedQuota = True
                                        bHasQuota = False
                                    Else
                                        bUnlimitedQuota = False
                                        bHasQuota = True
                                    End If
                                Else
                                    bHasQuota = False
                                    bUnlimitedQuota = False
                                End If

                            Catch ex As Exception
                                bUnlimitedQuota = False
                                bHasQuota = True
                            End Try

                            ' The postoffice option WebAdmin-CanEditMailboxSize, read for the
                            ' signed-in account's postoffice, decides whether the posted quota is
                            ' used.
                            Dim oSystemOption = New CylaTia.Administration.SystemOption
                            oSystemOption.Value = ""
                            oSystemOption.Scope = CylaTia.Administration.SystemOption.Options_Scope.Postoffice
                            oSystemOption.ValueName = "WebAdmin-CanEditMailboxSize"
                            oSystemOption.Query = gSelectedPostoffice
                            oSystemOption.GetOption()

                            ' Any value other than "1", after trimming, discards the posted quota.
                            ' WebAdmin-DefaultMailboxSize is used instead, or
                            ' Features.GetDefaultMailboxQuota when that option is empty, and -1
                            ' from either means unlimited. For example, a default of 500 sets
                            ' iQuotaSize to 500 with unlimited False.
                            If oSystemOption.Value.Trim <> "1" Then
                                'User is not able to set the quota limit, apply the default size
                                oSystemOption.Value = ""
                                oSystemOption.ValueName = "WebAdmin-DefaultMailboxSize"
                                oSystemOption.GetOption()

                                Dim iDefaultMailboxSize As Integer = -1
                                If String.IsNullOrEmpty(oSystemOption.Value) Then
                                    iDefaultMailboxSize = CylaTia.Features.GetDefaultMailboxQuota()
                                Else
                                    iDefaultMailboxSize = Integer.Parse(oSystemOption.Value)
                                End If

                                If iDefaultMailboxSize = -1 Then
                                    bUnlimitedQuota = True
                                Else
                                    bUnlimitedQuota = False
                                    iQuotaSize = iDefaultMailboxSize
                                End If
                            End If

                            Dim sWebadminLang As String = Session("lang")

                            ' AddressMap and AddressMap_Status are paired by position: status i
                            ' decides whether map i is kept. For example, maps a, b, c with
                            ' statuses on, off, on keep a and c. Both lists must therefore be
                            ' posted one-to-one and in the same order.
                            Dim sUserAddressMap() As String = Me.Request.Form.GetValues("AddressMap")
                            Dim sAddressMapStatus() As String = Me.Request.Form.GetValues("AddressMap_Status")
                            Dim sAddressMapStatusToApply As New List(Of String)

                            Dim iCounter As Integer = 0

                            ' When no status values are posted, no address maps are applied.
                            If sAddressMapStatus IsNot Nothing Then

                                For Each value In sAddressMapStatus
                                    If value.ToLower = "on" Then
                                        sAddressMapStatusToApply.Add(sUserAddressMap(iCounter))
                                    End If
                                    iCounter += 1
                                Next

                            End If


                            'Validated to sending to the service
                            Dim oUserObject As New UserObject(sUsername, sPostoffice, sPassword, sRights, iUserEnabled, bRedirectStatus, sRedirectAddress, bHasQuota, iQuotaSize, bUnlimitedQuota, sAddressMapStatusToApply, sDisplayName, bAddToPublicDirectory)
                            ' Returns 0 if successful, else a mdError contributing to the problem.
                            Dim lReturn As Long = 0
                            ' The session language and strError go to Create along with the
                            ' assembled user object; the return code picks the message below.
                            lReturn = CylaTia.Clients.WebAdmin.User.Create(oUserObject, strError, sWebadminLang)

                            ' The known codes get text from the token file. Any other code is
                            ' looked up in the Errors table for the session language, with a fixed
                            ' error-key string as the fallback when that lookup is empty.
                            Select Case lReturn
                                Case 0
                                    'Mailbox created
                                Case 21 ' Invalid password (Active Directory)
                                    strError = oLanguageTokens.GetTokenValue("[ME_TXT-PasswordContainsInvalidCharacters]")
                                Case 20 ' Password restriction
                                    strError = oLanguageTokens.GetTokenValue("[ME_TXT-Thepassworddoesnotmeetserverpolicy]") & " " & oLanguageTokens.GetTokenValue("[ME_TXT-Yourpasswordmust]") & "<br>"
                                Case Else
                                    Dim me_Errors As CylaTia.Errors = New CylaTia.Errors(sWebadminLang, "Mondo")
                                    strError = me_Errors.GetError(lReturn)
                                    If String.IsNullOrEmpty(strError) Then strError = "CylaTia.Errors.ERROR_MAILBOXCREATE"
                            End Select

                            ' This reply puts the raw return code in RETURN_VALUE instead of a
                            ' RequestResult: 0 means created, and any other number is Create's own
                            ' code. The error text sits in CDATA.
                            Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & Me.Request.Item("Cmd") & """>" & vbNewLine)
                            Response.Write("<RETURN_VALUE>" & lReturn & "</RETURN_VALUE>" & vbNewLine)
                            Response.Write("<ERROR_DESCRIPTION><![CDATA[" & strError & "]]></ERROR_DESCRIPTION>" & vbNewLine)
                            Response.Write("</BASEELEMENT>")

                        Else
                            Dim reader = New StreamReader(Me.Request.InputStream)
                            Me.Request.InputStream.Seek(0, SeekOrigin.Begin)
                            reader.DiscardBufferedData()
                            Dim details As Dictionary(Of String, String) = Newtonsoft.Json.JsonConvert.DeserializeObject(reader.ReadToEnd())

                        End If
                    Else
                        ' An empty mailbox name gets a fixed status code and the localized
                        ' invalid-name message.
                        WriteStatusResponse(13, Cmd, oLanguageTokens.GetTokenValue("[ME_TXT-YouMustEnterAValidMailboxName.]"))
                    End If

                ' Removes the named mailbox from the postoffice resolved by ParseSession. A Remove
                ' return other than 1 gives Failure, and an empty name gets the same invalid-name
                ' reply as ADD-MBX.
                Case "DELETE-MBX"

                    Dim Username As String = ParseRequest(Me.Request.Item("Mailbox"))
                    Dim Postoffice As String = ParseSession(Me.Request.Item("Postoffice"))
                    If Not String.IsNullOrEmpty(Username) Then
                        If CylaTia.Clients.WebAdmin.User.Remove(Username, Postoffice) <> 1 Then
                            oResult = RequestResult.Failure
                        End If
                        WriteStatusResponse(oResult, Cmd)
                    Else
                        WriteStatusResponse(13, Cmd, oLanguageTokens.GetTokenValue("[ME_TXT-YouMustEnterAValidMailboxName.]"))
                    End If


                ' An empty Format or "JSON" returns the grid JSON from GetFilters for the resolved
                ' postoffice and mailbox. Any other format is refused with a Failure status in
                ' XML.
                Case "LIST-FILTERS"

                    Dim sFormat As String = Me.Request.Item("Format")

                    If String.IsNullOrEmpty(sFormat) Or sFormat = "JSON" Then
                        Dim Username As String = ParseRequest(Me.Request.Item("Mailbox"))
                        Dim Postoffice As String = ParseSession(Me.Request.Item("Postoffice"))
                        Dim res As String
                        Response.ContentType = "application/json"
                        res = GetFilters(Postoffice, Username).GetJSONData(True)
                        Response.Write(res)
                    Else
                        Response.ContentType = "text/xml"
                        oResult = RequestResult.Failure
                        WriteStatusResponse(oResult, Cmd)

                    End If

                ' Any non-empty Reset value, such as "1" or "yes", passes True to TwoFactor_Clear;
                ' an absent one passes False. The reply is the default Success.
                Case "ClearTwoFactor"
                    Dim sUsername As String = ParseRequest(Me.Request.Item("Mailbox"))
                    Dim sPostoffice As String = ParseSession(Me.Request.Item("Postoffice"))
                    Dim sReset As String = Me.Request.Item("Reset")

                    CylaTia.Administration.Login.TwoFactor_Clear(sUsername, sPostoffice, Not String.IsNullOrEmpty(sReset))

                    WriteStatusResponse(oResult, Cmd)

                ' Calls UnlockMailbox with an empty first argument, the resolved postoffice and
                ' the mailbox name. The reply does not depend on the call's outcome.
                Case "UnlockMailbox"
                    Dim sUsername As String = ParseRequest(Me.Request.Item("Mailbox"))
                    Dim sPostoffice As String = ParseSession(Me.Request.Item("Postoffice"))
                    Dim sValue As String = ""
                    CylaTia.Administration.Mailbox.UnlockMailbox(sValue, sPostoffice, sUsername)
                    WriteStatusResponse(oResult, Cmd)

                ' With no Format, the options are written as XML inside a VALUE envelope. With any
                ' Format value they are written as JSON, and the braces are added here around the
                ' fragment GetMailboxOptionsValues returns.
                Case "GET-MBX-OPTIONS"
                    Dim Username As String = ParseRequest(Me.Request.Item("Mailbox"))
                    Dim Postoffice As String = ParseSession(Me.Request.Item("Postoffice"))

                    Dim format = Me.Request.Item("Format")

                    Dim oMailbox = New CylaTia.Administration.Mailbox()
                    oMailbox.Postoffice = Postoffice
                    oMailbox.MailboxName = Username

                    If String.IsNullOrEmpty(format) Then
                        Response.ContentType = "text/xml"
                        Response.Write("<BASEELEMENT SCHEMA=""VALUE"" METHOD=""" & Me.Request.Item("Cmd") & """>" & vbNewLine)
                        Response.Write(oMailbox.GetMailboxOptionsValues(Username, Postoffice, ""))
                        Response.Write("</BASEELEMENT>")
                    Else
                        Response.ContentType = "application/json"
                        Response.Write("{" & oMailbox.GetMailboxOptionsValues(Username, Postoffice, "JSON") & "}")
                    End If

                Case "SET-MBX-OPTIONS"
                    ' The envelope opens before any work, so RETURN_VALUE is written at the end
                    ' whatever happens. An XML body goes to SetOptions as a document and a form
                    ' body as the form collection; any other content type is Failure.
                    Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & Me.Request.Item("Cmd") & """>" & vbNewLine)
                    Dim Username As String = ParseRequest(Me.Request.Item("Mailbox"))
                    Dim Postoffice As String = ParseSession(Me.Request.Item("Postoffice"))
                    If Not String.IsNullOrEmpty(Username) Then
                        If Me.Request.ContentType.ToLower.Contains("xml") Then
                            ' Earlier Request.Item lookups may already have parsed the form and
                            ' moved the input stream. The stream is therefore rewound to the start
                            ' and the reader's buffer dropped before the body is read.
                            Dim reader = New StreamReader(Me.Request.InputStream)
                            Me.Request.InputStream.Seek(0, SeekOrigin.Begin)
                            reader.DiscardBufferedData()

                            Dim xmlDoc As New System.Xml.XmlDocument
                            ' With no XmlResolver, the parser does not fetch external entities or
                            ' DTDs named in the posted XML.
                            xmlDoc.XmlResolver = Nothing
                            xmlDoc.Load(reader)

                            ' SetOptions returns a Boolean; anything but True is Failure.
                            If CylaTia.Administration.Mailbox.SetOptions(xmlDoc, Postoffice, Username) <> True Then oResult = RequestResult.Failure
                        ElseIf Me.Request.ContentType.ToLower.Contains("form") Then

                            If CylaTia.Administration.Mailbox.SetOptions(Me.Request.Form, Postoffice, Username) <> True Then oResult = RequestResult.Failure
                        Else
                            oResult = RequestResult.Failure
                        End If
                    End If

                    Response.Write("<RETURN_VALUE>" & oResult & "</RETURN_VALUE>" & vbNewLine)
                    Response.Write("</BASEELEMENT>")

                ' Returns mailbox activity as grid JSON with Time and Description columns.
                ' PopulateData fills the empty DataTable for the resolved postoffice and mailbox.
                Case "LIST-MAILBOX-ACTIVITY"
                    Dim oTable As CylaTia.Web.UI.WebControls.JSON_List = New CylaTia.Web.UI.WebControls.JSON_List("jsonList", "", ".sysListTable_shell", "", "")

                    Dim oReport = New CylaTia.Administration.MailboxActivityReport()

                    oTable.AddHeading(New CylaTia.Web.UI.WebControls.JSON_Heading("Time", "Time", "50px", "String", Nothing, "adminList_icon_gear td_Icon"))
                    oTable.AddHeading(New CylaTia.Web.UI.WebControls.JSON_Heading("Description", "Description", "390px", "String", Nothing, ""))

                    oTable.dtData = New DataTable

                    oReport.Postoffice = ParseSession(Me.Request.Item("Postoffice"))

                    oReport.Mailbox = ParseRequest(Me.Request.Item("Mailbox"))

                    ' DayIndex must be a non-negative integer. "2" gives 2, "-3" is raised to 0,
                    ' and text that CInt cannot convert also gives 0.
                    Dim IDayIndex = 1
                    Try
                        IDayIndex = CInt(Me.Request.Item("DayIndex"))
                        If IDayIndex < 0 Then
                            IDayIndex = 0
                        End If
                    Catch ex As Exception
                        IDayIndex = 0
                    End Try
                    oReport.PopulateData(oTable.dtData, "", IDayIndex)
                    Dim res = oTable.GetJSONData(False)
                    Response.ContentType = "application/json"
                    Response.Write(res)


                ' Creates a postoffice with a domain and an admin password, each taken through
                ' ParseSession. A non-sysadmin caller gets an empty body.
                Case "ADD-POSTOFFICE"
                    If bSysadminUser Then
                        Dim Postoffice As String = ParseSession(Me.Request.Item("PostofficeName"))
                        Dim sDomainName As String = ParseSession(Me.Request.Item("DomainName"))
                        Dim sAdminPassword As String = ParseSession(Me.Request.Item("AdminPassword"))

                        If Account.Create(Postoffice, sDomainName, sAdminPassword) <> 1 Then
                            oResult = RequestResult.Failure
                        End If

                        ' IIf evaluates both of its results, which is harmless here because both
                        ' are literals. Failure adds "Unable to create Postoffice".
                        Dim sResultString As String = IIf(oResult = RequestResult.Failure, "Unable to create Postoffice", "")
                        WriteStatusResponse(oResult, Cmd, sResultString)
                    Else
                        Response.End()
                    End If

                ' Remove returns a Boolean. The request ends for every caller, so a non-sysadmin
                ' gets an empty body.
                Case "DELETE-POSTOFFICE"
                    If bSysadminUser Then
                        Dim Postoffice As String = ParseSession(Me.Request.Item("Postoffice"))

                        If Account.Remove(Postoffice) <> True Then oResult = RequestResult.Failure

                        WriteStatusResponse(oResult, Cmd)
                    End If
                    Response.End()

                ' With no Format, each postoffice is serialized by XmlSerializer into one
                ' ADDRESSMAP envelope. With any Format, a JSON object {"Postoffices": [...]} is
                ' built by hand with Name, Account and Status for each entry. A non-sysadmin
                ' caller gets an empty body.
                Case "LIST-POSTOFFICES"

                    If bSysadminUser Then
                        Dim oPostoffice As List(Of CylaTia.Administration.Postoffice) = CylaTia.Administration.Postoffice.ListPostoffices()

                        Dim sFormat As String = Me.Request.Item("Format")

                        If String.IsNullOrEmpty(sFormat) Then
                            Dim stringWriter As New StringWriter
                            stringWriter.Write("<BASEELEMENT SCHEMA=""ADDRESSMAP"" METHOD=""" & Me.Request.Item("Cmd") & """>")

                            For Each postofficeItem As CylaTia.Administration.Postoffice In oPostoffice
                                Dim serializer As New System.Xml.Serialization.XmlSerializer(postofficeItem.GetType)
                                serializer.Serialize(stringWriter, postofficeItem)
                            Next

                            stringWriter.Write("</BASEELEMENT>" & vbNewLine)

                            Response.Write(stringWriter.ToString)

                        Else
                            Dim stringJsonWriter As New System.Text.StringBuilder
                            Response.ContentType = "application/json"
                            For Each postofficeItem As CylaTia.Administration.Postoffice In oPostoffice
                                ' A comma goes before every entry except the first, found by
                                ' checking whether the builder is still empty. The opening text is
                                ' inserted at position 0 only after the loop, so that check keeps
                                ' working. Two postoffices give {"Postoffices": [ {...},{...} ]}.
                                If stringJsonWriter.Length > 0 Then
                                    stringJsonWriter.Append(",")
                                End If

                                stringJsonWriter.Append("{" & vbNewLine)
                                stringJsonWriter.Append("""Name"":""" & postofficeItem.Name & """,")
                                stringJsonWriter.Append("""Account"":""" & postofficeItem.Account & """,")
                                stringJsonWriter.Append("""Status"":" & postofficeItem.Status)
                                stringJsonWriter.Append("}")
                            Next

                            stringJsonWriter.Insert(0, "{""Postoffices"": [" & vbNewLine)
                            stringJsonWriter.Append("]}" & vbNewLine)

                            Response.Write(stringJsonWriter.ToString)


                        End If
                    Else
                        Response.End()
                    End If

                ' Lists a mailbox's address maps. Without Format they are XML ELEMENT blocks with
                ' source, target and status. With any Format they form a hand-built
                ' {"AddressMaps": [...]} object, using the same comma-then-prefix method as
                ' LIST-POSTOFFICES.
                Case "LIST-ADDRESS-MAPS"
                    Dim sFormat As String = Me.Request.Item("Format")

                    Dim Username As String = ParseRequest(Me.Request.Item("Mailbox"))
                    Dim Postoffice As String = ParseSession(Me.Request.Item("Postoffice"))

                    Dim oAddressMapList As List(Of CylaTia.Administration.AddressMap) = CylaTia.Administration.AddressMap.GetMailboxAddressMaps(Username, Postoffice)

                    If String.IsNullOrEmpty(sFormat) Then
                        Response.Write("<BASEELEMENT SCHEMA=""ADDRESSMAP"" METHOD=""" & Me.Request.Item("Cmd") & """>")
                        Response.Write("<RETURN_VALUE>" & oResult & "</RETURN_VALUE>" & vbNewLine)
                        For Each addressMap As CylaTia.Administration.AddressMap In oAddressMapList
                            Response.Write("<ELEMENT>" & vbNewLine)
                            Response.Write("<SOURCEADDRESS>" & addressMap.SourceAddress & "</SOURCEADDRESS>" & vbNewLine)
                            Response.Write("<TARGETADDRESS>" & addressMap.DestinationAddress & "</TARGETADDRESS>" & vbNewLine)
                            Response.Write("<STATUS>" & addressMap.Status & "</STATUS>" & vbNewLine)
                            Response.Write("</ELEMENT>")
                        Next
                        Response.Write("</BASEELEMENT>" & vbNewLine)
                    Else
                        Dim stringJsonWriter As New System.Text.StringBuilder

                        Response.ContentType = "application/json"
                        For Each addressMap As CylaTia.Administration.AddressMap In oAddressMapList
                            If stringJsonWriter.Length > 0 Then
                                stringJsonWriter.Append(",")
                            End If

                            stringJsonWriter.Append("{" & vbNewLine)
                            stringJsonWriter.Append("""SourceAddress"":""" & addressMap.SourceAddress & """,")
                            stringJsonWriter.Append("""TargetAddress"":""" & addressMap.DestinationAddress & """,")
                            stringJsonWriter.Append("""Status"":" & addressMap.Status)
                            stringJsonWriter.Append("}")

                        Next
                        stringJsonWriter.Insert(0, "{""AddressMaps"": [" & vbNewLine)
                        stringJsonWriter.Append("]}" & vbNewLine)

                        Response.Write(stringJsonWriter.ToString)


                    End If

                Case "SET-PO-OPTION" 'A sysadmin level function. If we plan to expand this beyond sysadmin, we will need to update the querystring here
                    ' Writes the postoffice option named by Option with Value, against the
                    ' signed-in account's postoffice from gSelectedPostoffice. OrElse skips
                    ' SetOption for non-sysadmins, and only a return of 1 counts as success.
                    Dim oSystemOption = New CylaTia.Administration.SystemOption

                    Dim sOption = Me.Request.Item("Option")
                    Dim sValue = Me.Request.Item("Value")

                    oSystemOption.Value = sValue 'Option value
                    oSystemOption.ValueName = sOption
                    oSystemOption.Scope = CylaTia.Administration.SystemOption.Options_Scope.Postoffice

                    oSystemOption.Query = gSelectedPostoffice

                    ' Return Code for option
                    If Not bSysadminUser OrElse oSystemOption.SetOption() <> 1 Then oResult = RequestResult.Failure
                    WriteStatusResponse(oResult, Cmd)

                Case "GET-PO-OPTION" 'A sysadmin level function. If we plan to expand this beyond sysadmin, we will need to update the querystring here

                    ' Reads the option named by Option for the signed-in account's postoffice.
                    ' Value, or "" when missing, is set on the object before GetOption, and the
                    ' object's Value afterwards is written inside VALUE.
                    Dim oSystemOption = New CylaTia.Administration.SystemOption

                    'Specific option to return
                    Dim sOption = Me.Request.Item("Option")
                    Dim sValue = Me.Request.Item("Value")
                    If sValue Is Nothing Then sValue = ""

                    oSystemOption.Value = sValue
                    oSystemOption.Scope = CylaTia.Administration.SystemOption.Options_Scope.Postoffice
                    oSystemOption.ValueName = sOption
                    oSystemOption.Query = gSelectedPostoffice

                    ' Result for option
                    oSystemOption.GetOption()

                    Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & Me.Request.Item("Cmd") & """>" & vbNewLine)
                    Response.Write("<RETURN_VALUE>" & oResult & "</RETURN_VALUE>" & vbNewLine)
                    Response.Write("<OPTION>" & sOption & "</OPTION>" & vbNewLine)
                    Response.Write("<VALUE>" & oSystemOption.Value & "</VALUE>" & vbNewLine)
                    Response.Write("</BASEELEMENT>")

                ' Each list command supplies its own default sort column when SortField is empty.
                ' It then hands the Page_Load postoffice, sort order and filter to its helper.
                Case "LIST-MAILBOXES"
                    Dim sSortField As String = Me.Request.Item("SortField")
                    If Not Len(sSortField) > 0 Then sSortField = "Username"

                    listMailBoxes(strPostoffice, sSortField, strSortOrder, strFilter)

                Case "LIST-SMS"
                    Dim sSortField As String = Me.Request.Item("SortField")
                    If Not Len(sSortField) > 0 Then sSortField = "Address"

                    listSMS(strPostoffice, sSortField, strSortOrder, strFilter)

                ' The campaign helper takes no arguments, so campaigns are listed without paging,
                ' sorting or filtering.
                Case "LIST-CAMPAIGNS"
                    Dim sSortField As String = Me.Request.Item("SortField")
                    If Not Len(sSortField) > 0 Then sSortField = "Name"

                    listCampaigns()

                ' The envelope opens before the Try, so an ERROR_DESCRIPTION written by the catch
                ' lands inside it. An exception message starting with "[ME_TXT-" is a token key
                ' and is replaced by its localized text; other messages go out unchanged. The
                ' campaign and banner commands below repeat this pattern.
                Case "ADD-CAMPAIGN"
                    Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & Me.Request.Item("Cmd") & """>" & vbNewLine)
                    Dim sCampaign = Me.Request.Item("Name")
                    Dim oCampaign = New CylaTia.Advertising.Campaign()

                    Try
                        If oCampaign.Add(sCampaign) <> 1 Then oResult = RequestResult.Failure
                    Catch ex As Exception
                        oResult = RequestResult.Failure
                        Dim sDescription As String = ex.Message
                        If sDescription.StartsWith("[ME_TXT-") Then sDescription = oLanguageTokens.GetTokenValue(sDescription)
                        Response.Write("<ERROR_DESCRIPTION>" & sDescription & "</ERROR_DESCRIPTION>" & vbNewLine)
                    End Try

                    Response.Write("<RETURN_VALUE>" & oResult & "</RETURN_VALUE>" & vbNewLine)
                    Response.Write("<NAME>" & sCampaign & "</NAME>" & vbNewLine)
                    Response.Write("</BASEELEMENT>")

                ' NEWNAME falls back to the old name when NewName is missing or empty, so the
                ' reply always carries a name to display.
                Case "EDIT-CAMPAIGN"

                    Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & Me.Request.Item("Cmd") & """>" & vbNewLine)
                    Dim sCampaign = Me.Request.Item("Name")
                    Dim sNewCampaignName As String = Me.Request.Item("NewName")

                    Dim oCampaign = New CylaTia.Advertising.Campaign()

                    Try
                        If oCampaign.Rename(sCampaign, sNewCampaignName) <> 1 Then oResult = RequestResult.Failure
                    Catch ex As Exception
                        oResult = RequestResult.Failure

                        Dim sDescription As String = ex.Message
                        If sDescription.StartsWith("[ME_TXT-") Then sDescription = oLanguageTokens.GetTokenValue(sDescription)

                        Response.Write("<ERROR_DESCRIPTION>" & sDescription & "</ERROR_DESCRIPTION>" & vbNewLine)
                    End Try

                    Response.Write("<RETURN_VALUE>" & oResult & "</RETURN_VALUE>" & vbNewLine)

                    If sNewCampaignName Is Nothing Then sNewCampaignName = sCampaign
                    If sNewCampaignName.Length = 0 Then sNewCampaignName = sCampaign
                    Response.Write("<OLDNAME>" & sCampaign & "</OLDNAME>" & vbNewLine)
                    Response.Write("<NEWNAME>" & sNewCampaignName & "</NEWNAME>" & vbNewLine)
                    Response.Write("</BASEELEMENT>")

                ' Deletes the named campaign; failures and exceptions are reported as in
                ' ADD-CAMPAIGN.
                Case "DELETE-CAMPAIGN"
                    Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & Me.Request.Item("Cmd") & """>" & vbNewLine)
                    Dim sCampaign = Me.Request.Item("Name")
                    Dim oCampaign = New CylaTia.Advertising.Campaign()

                    Try
                        If oCampaign.Delete(sCampaign) <> 1 Then oResult = RequestResult.Failure
                    Catch ex As Exception
                        oResult = RequestResult.Failure

                        Dim sDescription As String = ex.Message
                        If sDescription.StartsWith("[ME_TXT-") Then sDescription = oLanguageTokens.GetTokenValue(sDescription)

                        Response.Write("<ERROR_DESCRIPTION>" & sDescription & "</ERROR_DESCRIPTION>" & vbNewLine)
                    End Try

                    Response.Write("<RETURN_VALUE>" & oResult & "</RETURN_VALUE>" & vbNewLine)
                    Response.Write("<NAME>" & sCampaign & "</NAME>" & vbNewLine)
                    Response.Write("</BASEELEMENT>")

                ' Each banner command sets Campaign before calling the banner method. Both happen
                ' inside the Try, so a failure in either is reported the same way.
                Case "ADD-BANNER"
                    Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & Me.Request.Item("Cmd") & """>" & vbNewLine)
                    Dim sCampaign = Me.Request.Item("Campaign")
                    Dim sBanner = Me.Request.Item("Name")
                    Dim oBanner = New CylaTia.Advertising.Banner()

                    Try
                        oBanner.Campaign = sCampaign

                        If oBanner.Add(sBanner) <> 1 Then oResult = RequestResult.Failure
                    Catch ex As Exception
                        oResult = RequestResult.Failure

                        Dim sDescription As String = ex.Message
                        If sDescription.StartsWith("[ME_TXT-") Then sDescription = oLanguageTokens.GetTokenValue(sDescription)

                        Response.Write("<ERROR_DESCRIPTION>" & sDescription & "</ERROR_DESCRIPTION>" & vbNewLine)
                    End Try

                    Response.Write("<RETURN_VALUE>" & oResult & "</RETURN_VALUE>" & vbNewLine)
                    Response.Write("<NAME>" & sBanner & "</NAME>" & vbNewLine)
                    Response.Write("</BASEELEMENT>")

                Case "DELETE-BANNER"
                    Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & Me.Request.Item("Cmd") & """>" & vbNewLine)
                    Dim sCampaign = Me.Request.Item("Campaign")
                    Dim sBanner = Me.Request.Item("Name")
                    Dim oBanner = New CylaTia.Advertising.Banner()

                    Try
                        oBanner.Campaign = sCampaign

                        If oBanner.Delete(sBanner) <> 1 Then oResult = RequestResult.Failure
                    Catch ex As Exception
                        oResult = RequestResult.Failure

                        Dim sDescription As String = ex.Message
                        If sDescription.StartsWith("[ME_TXT-") Then sDescription = oLanguageTokens.GetTokenValue(sDescription)

                        Response.Write("<ERROR_DESCRIPTION>" & sDescription & "</ERROR_DESCRIPTION>" & vbNewLine)
                    End Try

                    Response.Write("<RETURN_VALUE>" & oResult & "</RETURN_VALUE>" & vbNewLine)
                    Response.Write("<NAME>" & sBanner & "</NAME>" & vbNewLine)
                    Response.Write("</BASEELEMENT>")

                ' Promote and Demote each take the banner name, and only a return of 1 counts as
                ' success.
                Case "PROMOTE-BANNER"
                    Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & Me.Request.Item("Cmd") & """>" & vbNewLine)
                    Dim sCampaign = Me.Request.Item("Campaign")
                    Dim sBanner = Me.Request.Item("Name")
                    Dim oBanner = New CylaTia.Advertising.Banner()

                    Try
                        oBanner.Campaign = sCampaign

                        If oBanner.Promote(sBanner) <> 1 Then oResult = RequestResult.Failure
                    Catch ex As Exception
                        oResult = RequestResult.Failure

                        Dim sDescription As String = ex.Message
                        If sDescription.StartsWith("[ME_TXT-") Then sDescription = oLanguageTokens.GetTokenValue(sDescription)

                        Response.Write("<ERROR_DESCRIPTION>" & sDescription & "</ERROR_DESCRIPTION>" & vbNewLine)
                    End Try

                    Response.Write("<RETURN_VALUE>" & oResult & "</RETURN_VALUE>" & vbNewLine)
                    Response.Write("<NAME>" & sBanner & "</NAME>" & vbNewLine)
                    Response.Write("</BASEELEMENT>")

                Case "DEMOTE-BANNER"
                    Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & Me.Request.Item("Cmd") & """>" & vbNewLine)
                    Dim sCampaign = Me.Request.Item("Campaign")
                    Dim sBanner = Me.Request.Item("Name")
                    Dim oBanner = New CylaTia.Advertising.Banner()

                    Try
                        oBanner.Campaign = sCampaign

                        If oBanner.Demote(sBanner) <> 1 Then oResult = RequestResult.Failure
                    Catch ex As Exception
                        oResult = RequestResult.Failure

                        Dim sDescription As String = ex.Message
                        If sDescription.StartsWith("[ME_TXT-") Then sDescription = oLanguageTokens.GetTokenValue(sDescription)

                        Response.Write("<ERROR_DESCRIPTION>" & sDescription & "</ERROR_DESCRIPTION>" & vbNewLine)
                    End Try

                    Response.Write("<RETURN_VALUE>" & oResult & "</RETURN_VALUE>" & vbNewLine)
                    Response.Write("<NAME>" & sBanner & "</NAME>" & vbNewLine)
                    Response.Write("</BASEELEMENT>")

                ' Only values present in the request are assigned, so fields left out of the
                ' request are not set on the object before UpdateDetails runs. Banner names the
                ' existing banner and NewName its optional new name. NEWNAME repeats the old name
                ' when no new one was given.
                Case "EDIT-BANNER"

                    Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & Me.Request.Item("Cmd") & """>" & vbNewLine)
                    Dim sCampaign = Me.Request.Item("Campaign")
                    Dim sBanner = Me.Request.Item("Banner")
                    Dim sNewBanner As String = Me.Request.Item("NewName")

                    Dim oBanner = New CylaTia.Advertising.Banner()

                    Try
                        oBanner.Campaign = sCampaign

                        If Not sNewBanner Is Nothing Then oBanner.Name = sNewBanner
                        If (Not Me.Request.Item("Image") Is Nothing) Then oBanner.Image = Me.Request.Item("Image")
                        If (Not Me.Request.Item("Link") Is Nothing) Then oBanner.Link = Me.Request.Item("Link")
                        If (Not Me.Request.Item("Target") Is Nothing) Then oBanner.Target = Me.Request.Item("Target")
                        If (Not Me.Request.Item("Duration") Is Nothing) Then oBanner.Duration = Me.Request.Item("Duration")

                        If oBanner.UpdateDetails(sBanner) <> 1 Then oResult = RequestResult.Failure
                    Catch ex As Exception
                        oResult = RequestResult.Failure

                        Dim sDescription As String = ex.Message
                        If sDescription.StartsWith("[ME_TXT-") Then sDescription = oLanguageTokens.GetTokenValue(sDescription)

                        Response.Write("<ERROR_DESCRIPTION>" & sDescription & "</ERROR_DESCRIPTION>" & vbNewLine)
                    End Try


                    If sNewBanner Is Nothing Then sNewBanner = sBanner
                    If sNewBanner.Length = 0 Then sNewBanner = sBanner
                    Response.Write("<NEWNAME>" & sNewBanner & "</NEWNAME>" & vbNewLine)
                    Response.Write("<OLDNAME>" & sBanner & "</OLDNAME>" & vbNewLine)
                    Response.Write("<RETURN_VALUE>" & oResult & "</RETURN_VALUE>" & vbNewLine)
                    Response.Write("</BASEELEMENT>")

                ' GetDetails loads the banner, and its name, image, link, target and duration are
                ' written as child elements. They are written inside the Try, so an exception
                ' partway through leaves the elements already written, followed by
                ' ERROR_DESCRIPTION.
                Case "GET-BANNER"
                    Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & Me.Request.Item("Cmd") & """>" & vbNewLine)
                    Dim sCampaign = Me.Request.Item("Campaign")
                    Dim sBanner = Me.Request.Item("Banner")
                    Dim oBanner = New CylaTia.Advertising.Banner()

                    Try
                        oBanner.Campaign = sCampaign
                        oBanner.GetDetails(sBanner)
                        Response.Write("<NAME>" & oBanner.Name & "</NAME>" & vbNewLine)
                        Response.Write("<IMG>" & oBanner.Image & "</IMG>" & vbNewLine)
                        Response.Write("<HREF>" & oBanner.Link & "</HREF>" & vbNewLine)
                        Response.Write("<TARGET>" & oBanner.Target & "</TARGET>" & vbNewLine)
                        Response.Write("<DURATION>" & oBanner.Duration & "</DURATION>" & vbNewLine)
                        oResult = RequestResult.Success
                    Catch ex As Exception
                        oResult = RequestResult.Failure

                        Dim sDescription As String = ex.Message
                        If sDescription.StartsWith("[ME_TXT-") Then sDescription = oLanguageTokens.GetTokenValue(sDescription)

                        Response.Write("<ERROR_DESCRIPTION>" & sDescription & "</ERROR_DESCRIPTION>" & vbNewLine)
                    End Try
                    Response.Write("<RETURN_VALUE>" & oResult & "</RETURN_VALUE>" & vbNewLine)
                    Response.Write("<NAME>" & sBanner & "</NAME>" & vbNewLine)
                    Response.Write("</BASEELEMENT>")

                ' GetCampaignXML's output goes straight into the BANNERS envelope, and the
                ' campaign name is repeated in NAME.
                Case "LIST-BANNERS"
                    Response.Write("<BASEELEMENT SCHEMA=""BANNERS"" METHOD=""" & Me.Request.Item("Cmd") & """>" & vbNewLine)
                    Dim sCampaign = Me.Request.Item("Campaign")
                    Dim oCampaign = New CylaTia.Advertising.Campaign()

                    Try
                        Response.Write(oCampaign.GetCampaignXML(sCampaign))
                        oResult = RequestResult.Success
                    Catch ex As Exception
                        oResult = RequestResult.Failure
                        Dim sDescription As String = ex.Message
                        If sDescription.StartsWith("[ME_TXT-") Then sDescription = oLanguageTokens.GetTokenValue(sDescription)

                        Response.Write("<ERROR_DESCRIPTION>" & sDescription & "</ERROR_DESCRIPTION>" & vbNewLine)
                    End Try
                    Response.Write("<RETURN_VALUE>" & oResult & "</RETURN_VALUE>" & vbNewLine)
                    Response.Write("<NAME>" & sCampaign & "</NAME>" & vbNewLine)
                    Response.Write("</BASEELEMENT>")

                Case "LIST-GROUPS"
                    ' The group, list, directory and domain listings run only when the feature is
                    ' advertised for the session. Otherwise nothing is written and the body is
                    ' empty.
                    If CylaTia.Features.FeatureIsAdvertised("groups", Session) Then
                        Dim sSortField As String = Me.Request.Item("SortField")
                        If Not Len(sSortField) > 0 Then sSortField = "GroupName"
                        listGroups(strPostoffice, sSortField, strSortOrder, strFilter)
                    End If

                Case "LIST-LISTS"
                    If CylaTia.Features.FeatureIsAdvertised("lists", Session) Then
                        Dim sSortField As String = Me.Request.Item("SortField")
                        If Not Len(sSortField) > 0 Then sSortField = "ListName"
                        listLists(strPostoffice, sSortField, strSortOrder, strFilter)
                    End If

                Case "LIST-DIRECTORIES"
                    If CylaTia.Features.FeatureIsAdvertised("Directory", Session) Then
                        Dim sSortField As String = Me.Request.Item("SortField")
                        If Not Len(sSortField) > 0 Then sSortField = "DisplayName"
                        listDirectories(strPostoffice, sSortField, strSortOrder, strFilter)
                    End If

                ' Stores an uploaded photo on a directory entry. The entry is first looked up by
                ' postoffice and DIRECTORYID. When that lookup does not return 1, the mailbox's
                ' DLI for the same id is opened instead. A final lReturn of 0 from whichever path
                ' ran skips the upload and gives Failure.
                Case "SET-CONTACT"
                    'Add Photo to address book entry
                    Dim b64Encoded As String
                    Dim sAccountId = Me.Request.Item("ID")

                    If Not String.IsNullOrEmpty(sAccountId) Then
                        ' The lookup goes through the store library's stateful calls: the entry
                        ' and filter are cleared, the two filter properties set, and then
                        ' Directory_GetEntry runs with them.
                        Dim lReturn As Long = CylaTia.StoreLibrary.DirectoryEntry_Clear()
                        lReturn = CylaTia.StoreLibrary.Directory_ClearFilter()
                        lReturn = CylaTia.StoreLibrary.Directory_SetFilterProperty("POSTOFFICE", gSelectedPostoffice)
                        lReturn = CylaTia.StoreLibrary.Directory_SetFilterProperty("DIRECTORYID", sAccountId)
                        lReturn = CylaTia.StoreLibrary.Directory_GetEntry()
                        If lReturn <> 1 Then
                            Dim sDli = CylaTia.Administration.Mailbox.GetMailboxDLI(gSelectedPostoffice, sAccountId)

                            'Open base entry for editing
                            lReturn = modDirectory.VB_Directory_OpenEntry(sDli, "")
                        End If

                        oResult = RequestResult.Success

                        If Not lReturn = 0 Then
                            Dim lRet As Long

                            If Me.Request.Files.Count > 0 Then
                                Try
                                    Using oBinaryReader = New BinaryReader(Me.Request.Files(0).InputStream)
                                        Dim iLen As Long = Me.Request.Files(0).ContentLength
                                        ' The whole first uploaded file is Base64-encoded with a
                                        ' line break every 76 characters. The next line starts
                                        ' every line with a space and wraps the block in CRLFs, so
                                        ' "AAA<CRLF>BBB" becomes "<CRLF> AAA<CRLF> BBB<CRLF>".
                                        ' GetSetContactPhoto can read this back because
                                        ' Convert.FromBase64String ignores white space.
                                        b64Encoded = System.Convert.ToBase64String(oBinaryReader.ReadBytes(iLen), Base64FormattingOptions.InsertLineBreaks)
                                        b64Encoded = vbCrLf & " " & Replace(b64Encoded, vbCrLf, vbCrLf & " ") & vbCrLf

                                        ' Sets the photo property on the open entry and commits
                                        ' it. Only an exception or a missing upload turns the
                                        ' result into Failure.
                                        lRet = modDirectory.VB_DirectoryEntry_SetProperty("", "PR_ATTACHMENT_CONTACTPHOTO", b64Encoded)
                                        lReturn = CylaTia.StoreLibrary.DirectoryEntry_Commit()
                                    End Using
                                Catch ex As Exception
                                    oResult = RequestResult.Failure
                                End Try
                            Else
                                oResult = RequestResult.Failure
                            End If
                        Else
                            oResult = RequestResult.Failure
                        End If

                        'Close the directory listing
                        CylaTia.StoreLibrary.Directory_FindClose()
                    Else
                        oResult = RequestResult.Failure
                    End If

                    ' The request ends after the status, so nothing else is added to the reply.
                    WriteStatusResponse(oResult, Cmd)
                    Response.End()

                ' Acts only when Options contains "PHOTO", compared case-sensitively. The entry is
                ' found the same way as in SET-CONTACT, and its stored photo text goes to
                ' GetSetContactPhoto, which writes an image or the default picture. The request
                ' ends here in every case.
                Case "GET-CONTACT"

                    Dim sOptions As String = Me.Request.Item("Options")
                    Dim sAccountId = Me.Request.Item("ID")
                    If sOptions.Contains("PHOTO") Then
                        Dim lReturn As Long = CylaTia.StoreLibrary.DirectoryEntry_Clear()
                        lReturn = CylaTia.StoreLibrary.Directory_ClearFilter()
                        lReturn = CylaTia.StoreLibrary.Directory_SetFilterProperty("POSTOFFICE", gSelectedPostoffice)
                        lReturn = CylaTia.StoreLibrary.Directory_SetFilterProperty("DIRECTORYID", sAccountId)
                        lReturn = CylaTia.StoreLibrary.Directory_GetEntry()
                        If lReturn <> 1 Then
                            Dim sDli = CylaTia.Administration.Mailbox.GetMailboxDLI(gSelectedPostoffice, sAccountId)

                            'Open base entry for editing
                            lReturn = modDirectory.VB_Directory_OpenEntry(sDli, "")
                        End If

                        Dim sValue As String = ""
                        If Not lReturn = 0 Then
                            sValue = modDirectory.VB_DirectoryEntry_GetProperty("", "PR_ATTACHMENT_CONTACTPHOTO")
                        End If

                        GetSetContactPhoto(sValue)
                    End If

                    Response.End()

                Case "LIST-DOMAINS"
                    If CylaTia.Features.FeatureIsAdvertised("domains", Session) Then
                        Dim sSortField As String = Me.Request.Item("SortField")
                        If Not Len(sSortField) > 0 Then sSortField = "DomainName"
                        listDomains(strPostoffice, sSortField, strSortOrder, strFilter)
                    End If

                Case "LIST-DKIM-DOMAINS"
                    If CylaTia.Features.FeatureIsAdvertised("DKIMManagement", Session) Then
                        Dim sSortField As String = Me.Request.Item("SortField")
                        If Not Len(sSortField) > 0 Then sSortField = "DomainName"
                        listDkimDomains(strPostoffice, sSortField, strSortOrder, strFilter)
                    End If

                Case "GET-LOG-FILE"
                    'Grab the file from the logging directory and return it
                    Dim sLogPostoffice As String = Me.Request.Item("PostOffice")
                    Dim strService As String = Me.Request.Item("Service")
                    Dim strFile As String = Me.Request.Item("File")
                    Dim strAction As String = Me.Request.Item("Action")
                    'ri-1483 downloading IIS logs from mondo's
                    'The target folder which files are downloaded from is the same has what is listed via LIST-LOG-FILES
                    'To prevent abuse, the calling mondo user must have access to the postoffice which the archive was generated for
                    subDownloadLogFile(strFile, strService, strAction, sLogPostoffice)


                ' Uses the monitor instance kept in application state and calls SerializeCounters
                ' late-bound. No Format gives an HTML page, and any Format gives JSON. If no
                ' monitor is stored, nothing is written.
                Case "GET-SYSTEM-MONITORS" 'Realtime Monitoring is a sysadmin-only option
                    Dim sFormat As String = Me.Request.Item("Format")
                    If bSysadminUser Then
                        If Not Application("SystemMonitor") Is Nothing Then
                            If String.IsNullOrEmpty(sFormat) Then
                                Response.ContentType = "text/html"
                                Response.Write("<html><body>")
                                Response.Write(Application("SystemMonitor").SerializeCounters("", CylaTia.SystemMonitor.CounterOutputFormat.HTML))
                                Response.Write("</body></html>")
                            Else
                                Response.ContentType = "application/json"
                                Response.Write(Application("SystemMonitor").SerializeCounters("", CylaTia.SystemMonitor.CounterOutputFormat.JSON)) 'system monitors
                            End If
                            Response.End()
                        End If
                    End If

                ' Unlike GET-SYSTEM-MONITORS, this serializes a new SystemMonitor created for the
                ' request instead of the shared application instance.
                Case "GET-SYSTEM-METRICS" 'Realtime monitoring is a sysadmin-only option
                    If bSysadminUser Then
                        'show metrics
                        Dim sFormat As String = Me.Request.Item("Format")
                        Dim oMonitor = New CylaTia.SystemMonitor

                        If String.IsNullOrEmpty(sFormat) Then
                            Response.ContentType = "text/html"
                            Response.Write(oMonitor.SerializeCounters("", CylaTia.SystemMonitor.CounterOutputFormat.HTML)) 'metrics
                        Else
                            Response.ContentType = "application/json"
                            Response.Write(oMonitor.SerializeCounters("", CylaTia.SystemMonitor.CounterOutputFormat.JSON)) 'metrics
                        End If
                    Else
                        Response.Write("Access denied. You need to be logged in as a sysadmin to monitor system performance")
                    End If


                Case "GET-DIAGNOSTIC-SERVICEUSAGE"
                    ' Each section command runs the diagnostic report for one section. /NOTEMP
                    ' makes ShowDiagnosticReport look for the output in the mail config directory
                    ' first.
                    Me.ShowDiagnosticReport(sOptions:="/SECTION:SERVICEUSAGE /NOSHOW /NOTEMP")

                Case "GET-DIAGNOSTIC-QUEUESTATUS"
                    Me.ShowDiagnosticReport(sOptions:="/SECTION:QUEUESTATUS /NOSHOW /NOTEMP")

                Case "GET-DIAGNOSTIC-EVENTLOG"
                    Me.ShowDiagnosticReport(sOptions:="/SECTION:EVENTLOG /NOSHOW /NOTEMP")

                Case "GET-DIAGNOSTIC"
                    Dim sPostoffice = Me.Request.Item("Postoffice")
                    If Not String.IsNullOrEmpty(sPostoffice) Then
                        'Switch to NOTEMP because a single user cannot acuire an exclusive lock on the output file. 
                        'We can create a single file per user only

                        If Not CylaTia.Features.UserIsSYSADMIN(Session) Then sPostoffice = Session("AUTH_ACCOUNT")
                        'Keep the postoffice a single command line argument
                        Dim sPostofficeArgument As String = System.Text.RegularExpressions.Regex.Replace(Me.Request.Item("Postoffice"), "[\s""/]", "")
                        ' The postoffice value is stripped of white space, double quotes and
                        ' slashes, so it stays one command-line argument and cannot add switches:
                        ' "my po /X" becomes "mypoX". Without a Postoffice the full report runs.
                        Me.ShowDiagnosticReport(sOptions:="/NOSHOW /NOTEMP /POSTOFFICE:" & sPostofficeArgument)
                    Else
                        Me.ShowDiagnosticReport(sOptions:="/NOSHOW /NOTEMP")
                    End If

                ' Starts, stops or restarts the service whose short name is Key. Action defaults
                ' to START and is compared upper-cased. RESTART discards the stop result and
                ' reports the start result. An unknown action or a missing Key leaves Result at 0.
                ' The reply is a bare RESULT/STATUS element, not the usual envelope.
                Case "SERVICE-ACTION"
                    If bSysadminUser Then
                        Dim Result = 0
                        Dim svc = New CylaTia.Administration.Service
                        Dim sAction As String
                        Dim skey As String

                        sAction = Me.Request.Item("Action")
                        If String.IsNullOrEmpty(sAction) Then sAction = "START"
                        skey = Me.Request.Item("Key")
                        If Not String.IsNullOrEmpty(skey) Then
                            svc.ShortName = skey
                            Select Case sAction.ToUpper
                                Case "START"
                                    Result = svc.StartService()
                                Case "STOP"
                                    Result = svc.StopService()
                                Case "RESTART"
                                    svc.StopService()
                                    Result = svc.StartService()
                            End Select
                        End If
                        Response.Write("<RESULT><STATUS>" & Result & "</STATUS></RESULT>")
                    End If

                Case "TRACK-MESSAGES" 'Message Tracking is a sysadmin-only option
                    If bSysadminUser Then
                        Dim TrackDate As Date
                        ' Date must be six digits, two each for year, month and day, parsed with
                        ' the invariant culture. Any other form makes ParseExact throw.
                        TrackDate = System.DateTime.ParseExact(Me.Request.Item("Date"), "yyMMdd", System.Globalization.CultureInfo.InvariantCulture)

                        ' The search always runs over SMTP, and Backtrace equal to "1" turns
                        ' backtracing on.
                        Dim oMsgResult As List(Of CylaTia.TrackMessageResult) = CylaTia.Administration.modTrackMessage.LocateOrigin( _
                        "SMTP", _
                        TrackDate, _
                        Me.Request.Item("Sender"), _
                        Me.Request.Item("Recipient"), _
                        (Me.Request.Item("Backtrace") = "1") _
                        )

                        ' Results are copied into a three-column string table so JSON_List.GetJson
                        ' can serialize them; the request ends right after.
                        Dim dt As New DataTable

                        dt.Columns.Add("LogTime", System.Type.GetType("System.String"))
                        dt.Columns.Add("MessageID", System.Type.GetType("System.String"))
                        dt.Columns.Add("Data", System.Type.GetType("System.String"))

                        For Each oTrackResult As CylaTia.TrackMessageResult In oMsgResult
                            dt.Rows.Add(oTrackResult.LogTime, oTrackResult.MessageID, oTrackResult.Data)
                        Next

                        Response.Write(CylaTia.Web.UI.WebControls.JSON_List.GetJson(dt, Nothing, Nothing))
                        Response.End()

                        Response.Write("[")
                        Dim bFirst As Boolean = True

                        For Each oTrackResult As CylaTia.TrackMessageResult In oMsgResult
                            If bFirst = False Then
                                Response.Write(",")
                            End If
                            Response.Write("{")

                            Response.Write("""LogTime"":""" & oTrackResult.LogTime.Replace("\", "\\").Replace("""", "\""") & """,")
                            Response.Write("""MessageID"":""" & oTrackResult.MessageID.Replace("\", "\\").Replace("""", "\""") & """,")
                            Response.Write("""Data"":""" & System.Web.HttpUtility.HtmlEncode(oTrackResult.Data).Replace("\", "\\").Replace("""", "\""") & """")


                            Response.Write("}")
                            bFirst = False
                        Next

                        Response.Write("]")

                    End If

                ' Reads the transaction for MessageID on the given day. The text is HTML-encoded
                ' before writing. An empty result gets a fixed message, and an exception's message
                ' is written instead.
                Case "GET-MESSAGE-TRANSACTION"
                    If bSysadminUser Then
                        Dim TrackDate As Date
                        TrackDate = System.DateTime.ParseExact(Me.Request.Item("Date"), "yyMMdd", System.Globalization.CultureInfo.InvariantCulture)


                        Dim sTransactionOutput As String = String.Empty
                        Try
                            sTransactionOutput = CylaTia.Administration.modTrackMessage.GetTransaction(TrackDate, Me.Request.Item("MessageID"))
                            If String.IsNullOrEmpty(sTransactionOutput) Then
                                sTransactionOutput = "Unable to locate message details in from selected origin."
                            Else
                                sTransactionOutput = System.Web.HttpUtility.HtmlEncode(sTransactionOutput)
                            End If

                        Catch ex As Exception
                            sTransactionOutput = "Unable to process selected origin. Error: " & ex.Message
                        End Try

                        Response.Write(sTransactionOutput)

                    End If

                ' GetMessageTrace fills sBuffer, and a return of 0 gets the "unable to trace"
                ' message. Otherwise the buffer is HTML-encoded and written. Comparing Backtrace
                ' with the number 1 converts the string, so "1" turns backtracing on.
                Case "TRACE-MESSAGE" ' Message tracing is a sysadmin-only option.
                    If bSysadminUser Then
                        Dim TraceDate As Date
                        TraceDate = System.DateTime.ParseExact(Me.Request.Item("Date"), "yyMMdd", System.Globalization.CultureInfo.InvariantCulture)

                        Dim sTraceOutput As String = String.Empty
                        Try
                            Dim bErrors As Boolean = False
                            Dim sBuffer As New System.Text.StringBuilder

                            If CylaTia.Administration.modTrackMessage.GetMessageTrace( _
                            TraceDate, _
                            Me.Request.Item("MessageID"), _
                            (Me.Request.Item("Backtrace") = 1), _
                            sBuffer, _
                            bErrors) = 0 Then
                                sTraceOutput = "Unable to trace message. Message does not seem to have been routed through CylaTia queues."
                            Else
                                sTraceOutput = System.Web.HttpUtility.HtmlEncode(sBuffer.ToString)
                            End If

                        Catch ex As Exception
                            sTraceOutput = "Unable to process selected origin. Error: " & ex.Message
                        End Try

                        Response.Write(sTraceOutput)
                    End If

            End Select
        Else
            ' Sent when the token is missing or does not match. It uses the ERROR shape that
            ' LOGOUT uses, with RETURNVALUE and ERRORVALUE set to 1.
            Response.Write("<BASEELEMENT SCHEMA=""UNKNOWN"" CMD=""ERROR"">" & vbNewLine)
            Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>" & vbNewLine)
            Response.Write("<ERROR>" & vbNewLine)
            Response.Write("<ERRORVALUE>" & 1 & "</ERRORVALUE>" & vbNewLine)
            Response.Write("<ERRORDETAILS>Requested method is invalid without token.</ERRORDETAILS>" & vbNewLine)
            Response.Write("</ERROR>" & vbNewLine)
            Response.Write("</BASEELEMENT>")
        End If

    End Sub

    ''' <summary>
    ''' Reads text from a shared file while writer thread is editing it. 
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    Public Function WriteSafeReadAllLines(ByVal path As String) As String()
        ' FileShare.ReadWrite lets this open a log that another process still has open for
        ' writing. A plain read-only share would refuse to open such a file. Lines are read one at
        ' a time until the stream ends, and an empty file gives an empty array.
        Using csv = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using sr = New StreamReader(csv)
                Dim file As New List(Of String)
                While (Not sr.EndOfStream)
                    file.Add(sr.ReadLine())
                End While

                Return file.ToArray()
            End Using
        End Using
    End Function

    'Load a file into memory, applying the specified filter criteria (applicable for txt, w3c files)
    Private Function LoadFilteredFile(ByVal sPath As String, ByVal strFilter As String, Optional ByVal format As FilteredFileFormat = FilteredFileFormat.W3CFormat) As String
        ' Returns only the lines of a log that contain strFilter as a whole field. For W3C logs
        ' the filter is matched between spaces and "#" header lines are always kept; for other
        ' formats it is matched between tabs. Case is ignored. With filter "Sales", the line "x
        ' sales y" is kept but "x salesteam y" is not. A value at the very start or end of a line
        ' never matches.
        Dim strLine As String = Nothing
        Dim arrString() As String
        Dim bMatch As Boolean
        Dim strBuffer As System.Text.StringBuilder
        Dim strFilterCriteria As String
        If format = FilteredFileFormat.W3CFormat Then
            strFilterCriteria = " " & strFilter & " "
        Else
            strFilterCriteria = vbTab & strFilter & vbTab
        End If

        strBuffer = New System.Text.StringBuilder
        ' The file is read through the sharing-tolerant reader because logs may still be open for
        ' writing.
        arrString = WriteSafeReadAllLines(sPath)

        bMatch = False
        For Each strLine In arrString
            bMatch = False

            If format = FilteredFileFormat.W3CFormat Then
                bMatch = strLine.StartsWith("#")
            End If

            If Not bMatch Then
                bMatch = strLine.IndexOf(strFilterCriteria, StringComparison.OrdinalIgnoreCase) >= 0
            End If

            If bMatch Then strBuffer.AppendLine(strLine)
        Next

        Return strBuffer.ToString()

    End Function

    'RI-1483 downloading IIS logs from mondo's
    Sub subDownloadLogFile(ByVal strFile As String, ByVal strService As String, ByVal strAction As String, Optional strPostoffice As String = "")
        'If specified access requires a particular postoffice, sysadmins are allowed to download everything
        If CylaTia.Features.HasAccessToPostoffice(Session, strPostoffice) Then
            ' Sends one activity log file as a download. The caller must pass
            ' HasAccessToPostoffice for strPostoffice, otherwise nothing is written. The file and
            ' service names must both pass IllegalParentPath before they are joined onto that
            ' service's Activity logging directory. With a postoffice, only its lines are sent;
            ' without one the whole file is sent, raw or zipped.
            Dim strLogFile As String
            Dim strContents As String = ""
            Dim bDownloadZip As Boolean
            'If specified postoffice - load the specified files, applying an appropriate filter
            If Not CylaTia.Utilities.IllegalParentPath(strFile, Nothing) And Not CylaTia.Utilities.IllegalParentPath(strService, Nothing) Then

                ' The file name is appended after a backslash, so strFile is relative to the
                ' service's logging folder.
                strLogFile = CylaTia.Administration.modConfig.GetLoggingDirectory(strService, "Activity") & "\" & strFile
                If System.IO.File.Exists(strLogFile) Then
                    Try
                        bDownloadZip = False
                        If Not String.IsNullOrEmpty(strAction) Then
                            ' An Action of "downloadzip", in any case, selects a zip; anything
                            ' else, or no Action, sends the file as it is.
                            bDownloadZip = strAction.ToUpper() = "DOWNLOADZIP"
                        End If

                        Response.ContentType = "application/octet-stream"
                        If Not (String.IsNullOrEmpty(strPostoffice)) Then
                            'Filter for this postoffice only
                            strContents = LoadFilteredFile(strLogFile, strPostoffice, FilteredFileFormat.W3CFormat)

                            ' Filtered text goes out with a Content-Length counted in the
                            ' response's own encoding, so the header matches the bytes
                            ' Response.Write produces.
                            If Not bDownloadZip Then

                                Response.AddHeader("Content-Disposition", "attachment; filename=" & strFile)
                                Response.AddHeader("Content-Length", Response.ContentEncoding.GetByteCount(strContents).ToString)
                                Response.Write(strContents.ToString)
                            Else
                                ' The zipped copy is built from the ASCII bytes of the filtered
                                ' text, so non-ASCII characters become "?". The zip name is the
                                ' part of the file name before the first dot: "access.log" gives
                                ' "access.zip" and "a.b.log" gives "a.zip".
                                Dim abContents = System.Text.Encoding.ASCII.GetBytes(strContents)
                                Dim strZipFile As String = strFile.Split("."c)(0) & ".zip"

                                Response.AddHeader("Content-Disposition", "attachment; filename=" & strZipFile)

                                CylaTia.Utilities.WriteBufferAsZip(Response, strFile, abContents)

                            End If
                        Else

                            If Not bDownloadZip Then
                                ' The whole file is read into one buffer sized from
                                ' FileInfo.Length. FileShare.Write allows handles opened for
                                ' writing alongside this read. The buffer is sent only if at least
                                ' one byte was read.
                                Dim fileInfo = New System.IO.FileInfo(strLogFile)

                                Response.AddHeader("Content-Disposition", "attachment; filename=" & strFile)
                                Response.AddHeader("Content-Length", fileInfo.Length.ToString)

                                Using fileStream As System.IO.FileStream = System.IO.File.Open(strLogFile, IO.FileMode.Open, System.IO.FileAccess.Read, IO.FileShare.Write)
                                    Dim contents(fileInfo.Length - 1) As Byte
                                    Dim resultBytes As Integer = fileStream.Read(contents, 0, fileInfo.Length)
                                    If resultBytes > 0 Then
                                        Response.BinaryWrite(contents)
                                    End If
                                End Using
                            Else
                                ' Same naming rule as the filtered zip; WriteFileAsZip is given
                                ' the path instead of a buffer.
                                strFile = strFile.Split("."c)(0) & ".zip"

                                Response.AddHeader("Content-Disposition", "attachment; filename=" & strFile)

                                CylaTia.Utilities.WriteFileAsZip(Response, strLogFile)
                                Response.End()

                            End If

                        End If

                    Catch ex As Exception
                        ' Any exception during the download is reported as plain text in the body.
                        Response.Write("Unable to open file. Exception:" & ex.Message)
                    End Try
                    ' Ends the request after every attempt, success or failure, so nothing else is
                    ' added to the download.
                    Me.Context.Response.End()
                Else
                    Response.Write("File Not Found")
                End If
            Else
                ' Reached when either name fails the IllegalParentPath check.
                Response.Write("Illegal Syntax")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a page of SMS addresses as an SMS envelope. Rows come from SMSAddress filtered by
    ''' postoffice, the Scope argument and the filter, then sorted. The written window adds a page
    ''' of rows on each side of the requested page, as traced below. Each ELEMENT id is
    ''' "address:number".
    ''' </summary>
    Private Sub listSMS(ByVal sPostoffice As String, ByVal sSortField As String, ByVal sSortOrder As String, ByVal strFilter As String)
        Dim bCanEdit As Boolean
        Dim MiddleItemsRange As Integer = 0
        Dim MiddleIEIndex As Integer = -1
        Dim ph_iHasPaging As Integer = 0
        Dim ph_iHasPrevPaging As Integer = 0
        Dim MiddleNextIndex As Integer
        Dim MiddlePrevIndex As Integer = 0
        Dim MiddleTotalItems As Integer = 0 'Total items returned from the service for this list
        Dim MiddleTotalPages As Integer = 0 'Total pages for this list
        Dim oDataView As DataView

        Dim oSMSAddress As New CylaTia.SMSAddress
        Dim MiddleTopIndex As Integer = 0

        Try
            ' Page is read into the shared MiddlePageNum. If conversion throws, the current value,
            ' 1 unless changed earlier, stays.
            If Not Me.Request.Item("Page") = "" Then MiddlePageNum = CLng(Me.Request.Item("Page"))
            MiddlePageNum = CLng(Me.Request.Item("Page"))
        Catch ex As Exception
            'If MiddlePageNum variable not set, leave it at the default 1 value
        End Try

        oDataView = oSMSAddress.GetFilteredListDataView(sPostoffice, Me.Request.Item("Scope"), strFilter)
        ' The sort expression is the column and order joined by a space, for example "Address
        ' Asc", and it is also kept in Session("SortOrder").
        oDataView.Sort = sSortField & " " & sSortOrder
        Session("SortOrder") = oDataView.Sort


        'Need to calculate how many pages of results are expected(based on hit count)
        Try
            ' The page count is the item count divided by the page size, rounded up, so 35 items
            ' at 10 per page give 4 pages. An IPP of 0 makes the division infinite, the Integer
            ' assignment throws, and the Try leaves the page count at 0.
            If Not IsNothing(oDataView) Then
                'if the DataView is empty, then the hit count will be 0
                'The code will return with a success, however no data will be returned in the response message
                MiddleTotalItems = oDataView.Count
                'The maximum number of pages is the number of items divided by items per page, rounded up, so items 1-10 on 1 page, 11-20 on 2.. etc
                MiddleTotalPages = Math.Ceiling(MiddleTotalItems / gItemsPerPage)
            End If
        Catch ex As Exception ' 'PageCount not set or not a number
        End Try

        ' Enterprise sysadmins may always edit; everyone else depends on CanEditMailboxes for
        ' their own account.
        If CylaTia.Features.IsEnterpriseInstalled() And CylaTia.Features.UserIsSYSADMIN(Session) Then
            bCanEdit = True
        Else
            bCanEdit = CylaTia.Features.CanEditMailboxes(Session("AUTH_ACCOUNT"))
        End If

        ' The requested page spans rows (page-1)*IPP to page*IPP-1, both clamped to the last row,
        ' and ITEMS_CURRENT_PAGE is its size. With IPP 10 and 35 rows, page 2 spans rows 10 to 19
        ' and has 10 items; page 5 clamps to row 34 alone and has 1.
        If MiddlePageNum > 1 Then
            MiddleTopIndex = CInt((MiddlePageNum - 1) * gItemsPerPage)
            MiddleIEIndex = CInt(MiddlePageNum * gItemsPerPage) - 1
        Else
            MiddleIEIndex = CInt(gItemsPerPage) - 1
        End If

        If MiddleIEIndex > MiddleTotalItems - 1 Then MiddleIEIndex = MiddleTotalItems - 1
        If MiddleTopIndex > MiddleTotalItems - 1 Then MiddleTopIndex = MiddleTotalItems - 1
        MiddleItemsRange = MiddleIEIndex - MiddleTopIndex + 1
        ' After page 1, the written window grows by one page backwards and by up to one page
        ' forwards. For page 2 of 35 rows it goes back 10 and forward min(10, 34-19)=10, so rows 0
        ' to 29 are written and TOP_INDEX is 0. For page 5 it goes back 10 and forward 0, giving
        ' rows 24 to 34.
        If MiddlePageNum > 1 Then
            If MiddleTopIndex >= gItemsPerPage Then
                MiddlePrevIndex = gItemsPerPage
            Else
                MiddlePrevIndex = MiddleTopIndex - gItemsPerPage
            End If
            If (MiddleTotalItems - 1) - MiddleIEIndex >= gItemsPerPage Then
                MiddleNextIndex = gItemsPerPage
            Else
                MiddleNextIndex = (MiddleTotalItems - 1) - MiddleIEIndex
            End If
            MiddleTopIndex = MiddleTopIndex - MiddlePrevIndex
            MiddleIEIndex = MiddleIEIndex + MiddleNextIndex
        Else 'At the start of the list, just display the next pages of entries
            ' On page 1 the window only grows forwards. With 35 rows it reaches row 19; with 15
            ' rows it reaches row 14, the remaining 5; with IPP rows or fewer it stops at the last
            ' row.
            If (MiddleTotalItems - 1 - MiddleIEIndex) >= gItemsPerPage Then
                MiddleNextIndex = gItemsPerPage
            ElseIf (MiddleTotalItems > gItemsPerPage) Then
                MiddleNextIndex = (MiddleTotalItems - 1) - MiddleIEIndex
            Else
                MiddleNextIndex = 0
            End If
            MiddlePrevIndex = 0
            MiddleIEIndex = MiddleIEIndex + MiddleNextIndex
        End If
        If MiddleIEIndex < (MiddleTotalItems - 1) Then ph_iHasPaging = 1
        If (MiddleTopIndex > 0) And (MiddleTopIndex >= gItemsPerPage) Then ph_iHasPrevPaging = 1
        ' Keeps the end index inside the row count. The loop below is skipped entirely when there
        ' are no rows.
        If MiddleIEIndex >= MiddleTotalItems Then MiddleIEIndex = MiddleTotalItems - 1

        Dim oLicensing As CylaTia.Licensing = New CylaTia.Licensing
        Dim Action As String = ""
        Dim ActionLabel As String = ""
        Dim sAllowActionMessage As String = ""

        ' TOP_INDEX is written after the window adjustment, so it is the first row written, not
        ' the first row of the requested page. ITEMS_CURRENT_PAGE still counts only the requested
        ' page.
        Response.Write("<BASEELEMENT SCHEMA=""SMS"" SORT_COLUMN=""" & sSortField & """ SORT_ORDER=""" & sSortOrder & """ PAGE=""" & MiddlePageNum & """ TOP_INDEX=""" & MiddleTopIndex & """ ITEMS_CURRENT_PAGE=""" & MiddleItemsRange & """ IPP=""" & gItemsPerPage & """ TOTAL_ITEMS=""" & MiddleTotalItems & """ METHOD=""" & Me.Request.Item("Cmd") & """>")

        Dim iCount As Integer
        'Check if any items were returned from the service (total items, not on this page only)
        If MiddleTotalItems > 0 Then
            For iCount = MiddleTopIndex To MiddleIEIndex
                'Page members
                Dim mailboxAddress As String
                Dim MailboxNumber As String
                mailboxAddress = CStr(oDataView(iCount).Row("Address"))
                MailboxNumber = CStr(oDataView(iCount).Row("Number"))
                Dim mailbox As String = mailboxAddress & ":" & MailboxNumber
                Response.Write("<ELEMENT ID=""" & mailboxAddress & ":" & MailboxNumber & """>")
                Response.Write("<NUMBER>" & MailboxNumber & "</NUMBER>")
                Response.Write("<ADDRESS>" & mailboxAddress & "</ADDRESS>")
                ' Editors get an EDIT action, or an ALERT with the not-licensed message when the
                ' web admin module is not licensed. The licence is checked once for each row.
                If bCanEdit Then
                    Dim bOK As Boolean 'This is valid if user has rights to edit
                    If CylaTia.Features.IsEnterpriseInstalled() And CylaTia.Features.UserIsSYSADMIN(Session) Then
                        ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Edit]")
                        If oLicensing.GrantedLicense(CylaTia.Licensing.ModuleID.Module_WebAdmin) = 1 Then
                            Action = "EDIT"
                        Else
                            Action = "ALERT" 'Made in 5.1 - allow the user to see the message notifying them that they can't edit the mailbox
                            sAllowActionMessage = oLanguageTokens.GetTokenValue("[ME_TXT-YouAreNotLicensedToUseThisFeature!]")
                        End If
                    ElseIf UCase(gSession_AuthRights) = "ADMIN" Then
                        ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Edit]")
                        If oLicensing.GrantedLicense(CylaTia.Licensing.ModuleID.Module_WebAdmin) = 1 Then
                            Action = "EDIT"
                        Else
                            Action = "ALERT" 'Made in 5.1 - allow the user to see the message notifying them that they can't edit the mailbox
                            sAllowActionMessage = oLanguageTokens.GetTokenValue("[ME_TXT-YouAreNotLicensedToUseThisFeature!]")
                        End If
                    End If
                    Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                    Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                    Response.Write("<ID><![CDATA[" & mailbox & "]]></ID>" & vbNewLine)
                    If Action = "ALERT" Then Response.Write("<ALERT><![CDATA[" & sAllowActionMessage & "]]></ALERT>" & vbNewLine)
                    Response.Write("</ACTION>")

                    'Only show the remove icon if we are looking at the mailbox level (not viewing the user list at the site level)
                    bOK = True
                    ' The remove action is built for every address other than the caller's own
                    ' user@postoffice.
                    If bCanEdit And Not (mailboxAddress = gSession_UserName & "@" & gSession_Postoffice) Then
                        If CylaTia.Features.IsEnterpriseInstalled() And CylaTia.Features.UserIsSYSADMIN(Session) Then
                            ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")
                            If oLicensing.GrantedLicense(CylaTia.Licensing.ModuleID.Module_WebAdmin) = 1 Then
                                Action = "REMOVE"
                            Else
                                Action = "ALERT" 'Made in 5.1 - allow the user to see the message notifying them that they can't edit the mailbox
                                sAllowActionMessage = oLanguageTokens.GetTokenValue("[ME_TXT-YouAreNotLicensedToUseThisFeature!]")
                            End If
                        ElseIf UCase(gSession_AuthRights) = "ADMIN" Then
                            ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")
                            If oLicensing.GrantedLicense(CylaTia.Licensing.ModuleID.Module_WebAdmin) = 1 Then
                                Action = "REMOVE"
                            Else
                                Action = "ALERT" 'Made in 5.1 - allow the user to see the message notifying them that they can't edit the mailbox
                                sAllowActionMessage = oLanguageTokens.GetTokenValue("[ME_TXT-YouAreNotLicensedToUseThisFeature!]")
                            End If
                        End If
                    End If 'If bCanEdit Then
                    If bOK Then
                        Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                        Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                        Response.Write("<ID><![CDATA[" & mailbox & "]]></ID>" & vbNewLine)
                        If Action = "ALERT" Then Response.Write("<ALERT><![CDATA[" & sAllowActionMessage & "]]></ALERT>" & vbNewLine)
                        Response.Write("</ACTION>")
                    End If
                Else
                    ' Can only view the mailbox properties
                    Action = "VIEW"
                    ' Callers who cannot edit see a single VIEW action for each row.
                    ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-View]")
                    Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                    Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                    Response.Write("<ID><![CDATA[" & mailbox & "]]></ID>" & vbNewLine)
                    Response.Write("</ACTION>")
                End If 'If bCanEdit Then
                Response.Write("</ELEMENT>")
            Next
        End If

        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' Runs the diagnostic executable from the application directory with sOptions as its command
    ''' line and waits for it to exit. It then writes the report it produced as HTML and ends the
    ''' request. Only sysadmins pass the check; for anyone else nothing is written and the method
    ''' simply returns.
    ''' </summary>
    Public Sub ShowDiagnosticReport(Optional ByVal sOptions As String = "")
        'Launch the mediag.exe in the Mondo.NET WebAdmin directory
        'Provide a link to the report once completed

        'First, does the user have permissions to use this feature?
        'Can currently only do this if we are Sysadmin
        If CylaTia.Features.UserIsSYSADMIN(Session) Then

            Response.ContentType = "text/html"

            Dim pStart As New Process
            pStart.StartInfo.WorkingDirectory = CylaTia.Administration.modLibrary.GetApplicationDirectory
            pStart.StartInfo.FileName = "mediag.exe"
            pStart.StartInfo.Arguments = sOptions

            pStart.Start()

            ' Waits in one-second slices until the process has exited, blocking the request thread
            ' for the whole run. Dispose then releases the Process object.
            While Not (pStart.HasExited)
                pStart.WaitForExit(1000)
            End While
            pStart.Dispose()

            Dim sFilePath As String = ""
            'Need to read in the report output from the appropriate directory (temp or config)
            If sOptions.Contains("/NOTEMP") Then
                sFilePath = CylaTia.Administration.modConfig.GetMailConfigDirectory("")
                If Not sFilePath.EndsWith("\") Then
                    sFilePath = sFilePath & "\"
                End If

                If Not System.IO.File.Exists(sFilePath & "mediag.htm") Then
                    sFilePath = System.IO.Path.GetTempPath
                End If
            Else
                sFilePath = System.IO.Path.GetTempPath
            End If

            Dim sReport As String

            sReport = System.IO.File.ReadAllText(sFilePath & "mediag.htm")

            Response.Write(sReport)
            ' Ends the request so the report is the whole body.
            Response.End()
        End If '--security check - ends here
    End Sub

    ''' <summary>
    ''' Writes a page of mailboxes as a MAILBOXES envelope, using the same window arithmetic as
    ''' listSMS. Rows come from Login.GetFilteredListDataView for the postoffice and filter and are
    ''' then sorted by the requested field and order. Each ELEMENT carries status, rights and the
    ''' decoded description, followed by the actions the caller may use.
    ''' </summary>
    Private Sub listMailBoxes(ByVal sPostoffice As String, ByVal sSortField As String, ByVal sSortOrder As String, ByVal strFilter As String)
        Dim bCanEdit As Boolean
        Dim MiddleItemsRange As Integer = 0
        Dim MiddleIEIndex As Integer = -1
        Dim ph_iHasPaging As Integer = 0
        Dim ph_iHasPrevPaging As Integer = 0
        Dim MiddleNextIndex As Integer
        Dim MiddlePrevIndex As Integer = 0
        Dim MiddleTotalItems As Integer = 0 'Total items returned from the service for this list
        Dim MiddleTotalPages As Integer = 0 'Total pages for this list
        Dim oDataView As DataView

        Dim LoginUser As New CylaTia.Administration.Login

        ' "DisplayName" is passed to the lookup; the Sort set below replaces whatever order the
        ' view came with.
        oDataView = LoginUser.GetFilteredListDataView(sPostoffice, strFilter, "DisplayName")

        Try
            If Me.Request.Item("Page") <> "" Then MiddlePageNum = CLng(Me.Request.Item("Page"))
            MiddlePageNum = CLng(Me.Request.Item("Page"))
        Catch ex As Exception
            'If MiddlePageNum variable not set, leave it at the default 1 value
        End Try

        oDataView.Sort = sSortField & " " & sSortOrder
        Session("SortOrder") = oDataView.Sort

        'Need to calculate how many pages of results are expected(based on hit count)
        MiddleTotalItems = 0
        MiddleTotalPages = 0
        Try
            If Not IsNothing(oDataView) Then
                'if the DataView is empty, then the hit count will be 0
                'The code will return with a success, however no data will be returned in the response message
                MiddleTotalItems = oDataView.Count
                'The maximum number of pages is the number of items divided by items per page, rounded up, so items 1-10 on 1 page, 11-20 on 2.. etc
                MiddleTotalPages = Math.Ceiling(MiddleTotalItems / gItemsPerPage)
            End If
        Catch ex As Exception ' 'PageCount not set or not a number
        End Try

        Dim MiddleTopIndex As Integer = 0

        If CylaTia.Features.IsEnterpriseInstalled() And CylaTia.Features.UserIsSYSADMIN(Session) Then
            bCanEdit = True
        Else
            bCanEdit = CylaTia.Features.CanEditMailboxes(Session("AUTH_ACCOUNT"))
        End If

        If MiddlePageNum > 1 Then
            MiddleTopIndex = CInt((MiddlePageNum - 1) * gItemsPerPage)
            MiddleIEIndex = CInt(MiddlePageNum * gItemsPerPage) - 1
        Else
            MiddleIEIndex = CInt(gItemsPerPage) - 1
        End If

        If MiddleIEIndex > MiddleTotalItems - 1 Then MiddleIEIndex = MiddleTotalItems - 1
        If MiddleTopIndex > MiddleTotalItems - 1 Then MiddleTopIndex = MiddleTotalItems - 1
        MiddleItemsRange = MiddleIEIndex - MiddleTopIndex + 1
        If MiddlePageNum > 1 Then
            If MiddleTopIndex >= gItemsPerPage Then
                MiddlePrevIndex = gItemsPerPage
            Else
                MiddlePrevIndex = MiddleTopIndex - gItemsPerPage
            End If
            If (MiddleTotalItems - 1) - MiddleIEIndex >= gItemsPerPage Then
                MiddleNextIndex = gItemsPerPage
            Else
                MiddleNextIndex = (MiddleTotalItems - 1) - MiddleIEIndex
            End If
            MiddleTopIndex = MiddleTopIndex - MiddlePrevIndex
            MiddleIEIndex = MiddleIEIndex + MiddleNextIndex
        Else 'At the start of the list, just display the next pages of entries
            If (MiddleTotalItems - 1 - MiddleIEIndex) >= gItemsPerPage Then
                MiddleNextIndex = gItemsPerPage
            ElseIf (MiddleTotalItems > gItemsPerPage) Then
                MiddleNextIndex = (MiddleTotalItems - 1) - MiddleIEIndex
            Else
                MiddleNextIndex = 0
            End If
            MiddlePrevIndex = 0
            MiddleIEIndex = MiddleIEIndex + MiddleNextIndex
        End If
        If MiddleIEIndex < (MiddleTotalItems - 1) Then ph_iHasPaging = 1
        If (MiddleTopIndex > 0) And (MiddleTopIndex >= gItemsPerPage) Then ph_iHasPrevPaging = 1
        If MiddleIEIndex >= MiddleTotalItems Then MiddleIEIndex = MiddleTotalItems - 1

        Dim oLicensing As CylaTia.Licensing = New CylaTia.Licensing
        Dim Action As String = ""
        Dim ActionLabel As String = ""
        Dim ID As String = ""
        Dim sAllowActionMessage As String = ""

        Response.Write("<BASEELEMENT SCHEMA=""MAILBOXES"" SORT_COLUMN=""" & sSortField & """ SORT_ORDER=""" & sSortOrder & """ PAGE=""" & MiddlePageNum & """ TOP_INDEX=""" & MiddleTopIndex & """ ITEMS_CURRENT_PAGE=""" & MiddleItemsRange & """ IPP=""" & gItemsPerPage & """ TOTAL_ITEMS=""" & MiddleTotalItems & """ METHOD=""" & Me.Request.Item("Cmd") & """>")

        Dim iCount As Integer
        'Check if any items were returned from the service (total items, not on this page only)
        If MiddleTotalItems > 0 Then
            For iCount = MiddleTopIndex To MiddleIEIndex
                'Page members
                ID = CStr(oDataView(iCount).Row("Username"))
                ' Ampersands are escaped in the ID attribute; the same id inside ACTION sits in
                ' CDATA.
                Response.Write("<ELEMENT ID=""" & ID.Replace("&", "&amp;") & """>" & vbNewLine)
                Response.Write("<STATUS>" & oDataView(iCount).Row("Status") & "</STATUS>" & vbNewLine)
                Response.Write("<RIGHTS><![CDATA[" & oDataView(iCount).Row("Rights") & "]]></RIGHTS>" & vbNewLine)
                ' DecodeMIMEHeader turns an encoded-word description into plain text using UTF-8
                ' before it goes into CDATA.
                Response.Write("<DESCRIPTION><![CDATA[" & modEncoding.DecodeMIMEHeader(oDataView(iCount).Row("Description"), "UTF-8") & "]]></DESCRIPTION>" & vbNewLine)
                If bCanEdit Then
                    Dim bOK As Boolean 'This is valid if user has rights to edit
                    If CylaTia.Features.IsEnterpriseInstalled() And CylaTia.Features.UserIsSYSADMIN(Session) Then
                        ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Edit]")
                        If oLicensing.GrantedLicense(CylaTia.Licensing.ModuleID.Module_WebAdmin) = 1 Then
                            Action = "EDIT"
                        Else
                            Action = "ALERT" 'Made in 5.1 - allow the user to see the message notifying them that they can't edit the mailbox
                            sAllowActionMessage = oLanguageTokens.GetTokenValue("[ME_TXT-YouAreNotLicensedToUseThisFeature!]")
                        End If
                    ElseIf UCase(gSession_AuthRights) = "ADMIN" Or CylaTia.Features.UserIsSYSADMIN(Session) Then
                        If oDataView(iCount).Row("Rights") = "SYSADMIN" Then
                            Action = "VIEW"
                            ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-View]")
                        Else
                            ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Edit]")
                            If oLicensing.GrantedLicense(CylaTia.Licensing.ModuleID.Module_WebAdmin) = 1 Then
                                Action = "EDIT"
                            Else
                                Action = "ALERT" 'Made in 5.1 - allow the user to see the message notifying them that they can't edit the mailbox
                                sAllowActionMessage = oLanguageTokens.GetTokenValue("[ME_TXT-YouAreNotLicensedToUseThisFeature!]")
                            End If
                        End If
                    End If
                    Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                    Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                    Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                    If Action = "ALERT" Then Response.Write("<ALERT><![CDATA[" & sAllowActionMessage & "]]></ALERT>" & vbNewLine)
                    Response.Write("</ACTION>")

                    'Only show the remove icon if we are looking at the mailbox level (not viewing the user list at the site level)
                    bOK = True
                    ' No remove action is built for the caller's own mailbox. In the
                    ' non-enterprise branch, bOK turns False for SYSADMIN rows, so no remove
                    ' action is written for them either.
                    If bCanEdit And Not (ID = gSession_UserName & "@" & gSession_Postoffice) Then
                        If CylaTia.Features.IsEnterpriseInstalled() And CylaTia.Features.UserIsSYSADMIN(Session) Then
                            ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")
                            If oLicensing.GrantedLicense(CylaTia.Licensing.ModuleID.Module_WebAdmin) = 1 Then
                                Action = "REMOVE"
                            Else
                                Action = "ALERT" 'Made in 5.1 - allow the user to see the message notifying them that they can't edit the mailbox
                                sAllowActionMessage = oLanguageTokens.GetTokenValue("[ME_TXT-YouAreNotLicensedToUseThisFeature!]")
                            End If
                        ElseIf UCase(gSession_AuthRights) = "ADMIN" Or CylaTia.Features.UserIsSYSADMIN(Session) Then
                            If oDataView(iCount).Row("Rights") = "SYSADMIN" Then
                                bOK = False
                            Else
                                ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")
                                If oLicensing.GrantedLicense(CylaTia.Licensing.ModuleID.Module_WebAdmin) = 1 Then
                                    Action = "REMOVE"
                                Else
                                    Action = "ALERT" 'Made in 5.1 - allow the user to see the message notifying them that they can't edit the mailbox
                                    sAllowActionMessage = oLanguageTokens.GetTokenValue("[ME_TXT-YouAreNotLicensedToUseThisFeature!]")
                                End If
                            End If
                        End If

                        If bOK Then
                            Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                            Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                            Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                            If Action = "ALERT" Then Response.Write("<ALERT><![CDATA[" & sAllowActionMessage & "]]></ALERT>" & vbNewLine)
                            Response.Write("</ACTION>")
                        End If
                    End If

                Else
                    ' Can only view the mailbox properties
                    Action = "VIEW"
                    ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-View]")
                    Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                    Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                    Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                    Response.Write("</ACTION>")
                End If  'If bCanEdit Then
                Response.Write("</ELEMENT>")
            Next
        End If

        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' Writes every campaign name as an ELEMENT in a CAMPAIGNS envelope with RETURN_VALUE 0,
    ''' without paging. A Nothing view, or one whose Count throws, gives an empty list.
    ''' </summary>
    Private Sub listCampaigns()

        Dim bCanEdit As Boolean
        Dim iTotalItems As Integer 'Total items returned from the service for this list

        Dim oCampaign = New CylaTia.Advertising.Campaign

        Dim oDataView = oCampaign.ListCampaigns()
        Dim iCount As Integer
        Dim oResult As RequestResult

        iTotalItems = 0

        Try
            If Not IsNothing(oDataView) Then
                iTotalItems = oDataView.Count
            End If
        Catch ex As Exception ' 'PageCount not set or not a number
            iTotalItems = 0
        End Try

        If CylaTia.Features.IsEnterpriseInstalled() And CylaTia.Features.UserIsSYSADMIN(Session) Then
            bCanEdit = True
        Else
            Try
                ' Errors from CanEditCampaigns are swallowed and leave bCanEdit False.
                bCanEdit = CylaTia.Features.CanEditCampaigns(Session("AUTH_ACCOUNT"))
            Catch ex As Exception
            End Try

        End If

        Dim oLicensing As CylaTia.Licensing = New CylaTia.Licensing
        Dim ID As String

        oResult = RequestResult.Success

        Response.Write("<BASEELEMENT SCHEMA=""CAMPAIGNS"" METHOD=""" & Me.Request.Item("Cmd") & """>")
        Response.Write("<RETURN_VALUE>" & oResult & "</RETURN_VALUE>" & vbNewLine)
        For iCount = 0 To iTotalItems - 1
            'Page members
            ID = CStr(oDataView(iCount).Row("Name"))
            Response.Write("<ELEMENT ID=""" & ID & """>" & vbNewLine)
            Response.Write("<NAME>" & ID & "</NAME>" & vbNewLine)
            Response.Write("</ELEMENT>")
        Next
        Response.Write("</BASEELEMENT>")

    End Sub

    ''' <summary>
    ''' Writes a page of groups as a GROUPS envelope with the listSMS window arithmetic, including
    ''' each group's status and recipient address. Every row gets both an EDIT and a REMOVE action;
    ''' the caller's rights do not change that. A Page value that cannot be converted resets
    ''' MiddlePageNum to 0, which the window treats like page 1.
    ''' </summary>
    Private Sub listGroups(ByVal sPostoffice As String, ByVal sSortField As String, ByVal sSortOrder As String, ByVal strFilter As String)

        Dim MiddleItemsRange As Integer = 0
        Dim MiddleIEIndex As Integer = -1
        Dim ph_iHasPaging As Integer = 0
        Dim ph_iHasPrevPaging As Integer = 0
        Dim MiddleNextIndex As Integer
        Dim MiddlePrevIndex As Integer = 0
        Dim MiddleTotalItems As Integer = 0 'Total items returned from the service for this list
        Dim MiddleTotalPages As Integer = 0 'Total pages for this list
        Dim oDataView As DataView
        Dim oGroup As New CylaTia.Administration.Group

        'Trap no groups to list
        oDataView = oGroup.GetFilteredListDataView(sPostoffice, strFilter)
        Try
            If Not Me.Request.Item("Page") = "" Then MiddlePageNum = CLng(Me.Request.Item("Page"))
            MiddlePageNum = CLng(Me.Request.Item("Page"))
        Catch ex As Exception
            'If MiddlePageNum variable not set, reset it
            MiddlePageNum = 0
        End Try

        Dim iMiddleTopIndex As Integer = 0

        'Need to calculate how many pages of results are expected(based on hit count)
        MiddleTotalItems = 0
        MiddleTotalPages = 0
        Try
            If Not IsNothing(oDataView) Then
                'if the DataView is empty, then the hit count will be 0
                'The code will return with a success, however no data will be returned in the response message
                oDataView.Sort = sSortField & " " & sSortOrder
                Session("SortOrder") = oDataView.Sort
                MiddleTotalItems = oDataView.Count
                'The maximum number of pages is the number of items divided by items per page, rounded up, so items 1-10 on 1 page, 11-20 on 2.. etc
                MiddleTotalPages = Math.Ceiling(MiddleTotalItems / gItemsPerPage)
            End If
        Catch ex As Exception ' 'PageCount not set or not a number
        End Try

        If MiddlePageNum > 1 Then
            iMiddleTopIndex = CInt((MiddlePageNum - 1) * gItemsPerPage)
            MiddleIEIndex = CInt(MiddlePageNum * gItemsPerPage) - 1
        Else
            MiddleIEIndex = CInt(gItemsPerPage) - 1
        End If

        If MiddleIEIndex > MiddleTotalItems - 1 Then MiddleIEIndex = MiddleTotalItems - 1
        If iMiddleTopIndex > MiddleTotalItems - 1 Then iMiddleTopIndex = MiddleTotalItems - 1
        MiddleItemsRange = MiddleIEIndex - iMiddleTopIndex + 1
        If MiddlePageNum > 1 Then
            If iMiddleTopIndex >= gItemsPerPage Then
                MiddlePrevIndex = gItemsPerPage
            Else
                MiddlePrevIndex = iMiddleTopIndex - gItemsPerPage
            End If
            If (MiddleTotalItems - 1) - MiddleIEIndex >= gItemsPerPage Then
                MiddleNextIndex = gItemsPerPage
            Else
                MiddleNextIndex = (MiddleTotalItems - 1) - MiddleIEIndex
            End If
            iMiddleTopIndex = iMiddleTopIndex - MiddlePrevIndex
            MiddleIEIndex = MiddleIEIndex + MiddleNextIndex
        Else 'At the start of the list, just display the next pages of entries
            If (MiddleTotalItems - 1 - MiddleIEIndex) >= gItemsPerPage Then
                MiddleNextIndex = gItemsPerPage
            ElseIf MiddleTotalItems > gItemsPerPage Then
                MiddleNextIndex = (MiddleTotalItems - 1) - MiddleIEIndex
            Else
                MiddleNextIndex = 0
            End If
            MiddlePrevIndex = 0
            MiddleIEIndex = MiddleIEIndex + MiddleNextIndex
        End If

        If MiddleIEIndex < (MiddleTotalItems - 1) Then ph_iHasPaging = 1
        If (iMiddleTopIndex > 0) And (iMiddleTopIndex >= gItemsPerPage) Then ph_iHasPrevPaging = 1
        If MiddleIEIndex >= MiddleTotalItems Then MiddleIEIndex = MiddleTotalItems - 1

        Dim oLicensing As CylaTia.Licensing = New CylaTia.Licensing
        Dim Action As String
        Dim ActionLabel As String
        Dim ID As String

        Response.Write("<BASEELEMENT SCHEMA=""GROUPS"" SORT_COLUMN=""" & sSortField & """ SORT_ORDER=""" & sSortOrder & """ PAGE=""" & MiddlePageNum & """ ITEMS_CURRENT_PAGE=""" & MiddleItemsRange & """ TOP_INDEX=""" & iMiddleTopIndex & """ IPP=""" & gItemsPerPage & """ TOTAL_ITEMS=""" & MiddleTotalItems & """ METHOD=""" & Me.Request.Item("Cmd") & """>")

        Dim iCount As Integer
        'Check if any items were returned from the service (total items, not on this page only)
        If MiddleTotalItems > 0 Then
            For iCount = iMiddleTopIndex To MiddleIEIndex
                'Page members
                ID = oDataView(iCount).Row("GroupName")
                Response.Write("<ELEMENT ID=""" & ID & """>" & vbNewLine)
                Response.Write("<STATUS>" & oDataView(iCount).Row("GroupStatus") & "</STATUS>" & vbNewLine)
                Response.Write("<RECIPIENT_ADDRESS><![CDATA[" & oDataView(iCount).Row("RecipientAddress") & "]]></RECIPIENT_ADDRESS>" & vbNewLine)
                Action = "EDIT"
                ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Edit]")
                Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                Response.Write("</ACTION>")

                Action = "REMOVE"
                ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")
                Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                Response.Write("</ACTION>")

                Response.Write("</ELEMENT>")
            Next
        End If

        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' Writes a page of mailing lists as a LISTS envelope with the listSMS window arithmetic, and a
    ''' lookup that throws is treated as no lists. Editors get EDIT and REMOVE actions, others a
    ''' single VIEW. Enterprise sysadmins can always edit; otherwise CanEditLists for the session's
    ''' postoffice decides.
    ''' </summary>
    Private Sub listLists(ByVal sPostoffice As String, ByVal sSortField As String, ByVal sSortOrder As String, ByVal strFilter As String)
        Dim bCanEdit As Boolean
        Dim bCanAdd As Boolean
        Dim lMaxListCount As Long
        Dim MiddleItemsRange As Integer = 0
        Dim MiddleIEIndex As Integer = -1
        Dim ph_iHasPaging As Integer = 0
        Dim ph_iHasPrevPaging As Integer = 0
        Dim MiddleNextIndex As Integer
        Dim MiddlePrevIndex As Integer = 0
        Dim MiddleTotalItems As Integer = 0 'Total items returned from the service for this list
        Dim MiddleTotalPages As Integer = 0 'Total pages for this list
        Dim oDataView As DataView
        Dim oList As New CylaTia.Administration.List
        Try
            oDataView = oList.GetFilteredListDataView(sPostoffice, strFilter)
        Catch ex As Exception
            oDataView = Nothing
        End Try

        Try
            If Not Me.Request.Item("Page") = "" Then MiddlePageNum = CLng(Me.Request.Item("Page"))
            MiddlePageNum = CLng(Me.Request.Item("Page"))
        Catch ex As Exception
            'If MiddlePageNum variable not set, reset it
            MiddlePageNum = 0
        End Try

        'Need to calculate how many pages of results are expected(based on hit count)
        MiddleTotalItems = 0
        MiddleTotalPages = 0

        If Not IsNothing(oDataView) Then
            'if the DataView is empty, then the hit count will be 0
            'The code will return with a success, however no data will be returned in the response message
            oDataView.Sort = sSortField & " " & sSortOrder
            Session("SortOrder") = oDataView.Sort
            MiddleTotalItems = oDataView.Count
            'The maximum number of pages is the number of items divided by items per page, rounded up, so items 1-10 on 1 page, 11-20 on 2.. etc
            MiddleTotalPages = Math.Ceiling(MiddleTotalItems / gItemsPerPage)
        End If

        Dim iMiddleTopIndex As Integer = 0

        If CylaTia.Features.IsEnterpriseInstalled() And CylaTia.Features.UserIsSYSADMIN(Session) Then
            lMaxListCount = 0 '0 is unlimited
            bCanEdit = True
            bCanAdd = True
        Else
            lMaxListCount = CylaTia.Features.MaxLists(gSession_Postoffice)
            bCanEdit = CylaTia.Features.CanEditLists(gSession_Postoffice)
            bCanAdd = CylaTia.Features.CanAddList(gSession_Postoffice)
        End If

        If MiddlePageNum > 1 Then
            iMiddleTopIndex = CInt((MiddlePageNum - 1) * gItemsPerPage)
            MiddleIEIndex = CInt(MiddlePageNum * gItemsPerPage) - 1
        Else
            MiddleIEIndex = CInt(gItemsPerPage) - 1
        End If

        If MiddleIEIndex > MiddleTotalItems - 1 Then MiddleIEIndex = MiddleTotalItems - 1
        If iMiddleTopIndex > MiddleTotalItems - 1 Then iMiddleTopIndex = MiddleTotalItems - 1
        MiddleItemsRange = MiddleIEIndex - iMiddleTopIndex + 1
        If MiddlePageNum > 1 Then
            If iMiddleTopIndex >= gItemsPerPage Then
                MiddlePrevIndex = gItemsPerPage
            Else
                MiddlePrevIndex = iMiddleTopIndex - gItemsPerPage
            End If
            If (MiddleTotalItems - 1) - MiddleIEIndex >= gItemsPerPage Then
                MiddleNextIndex = gItemsPerPage
            Else
                MiddleNextIndex = (MiddleTotalItems - 1) - MiddleIEIndex
            End If
            iMiddleTopIndex = iMiddleTopIndex - MiddlePrevIndex
            MiddleIEIndex = MiddleIEIndex + MiddleNextIndex
        Else 'At the start of the list, just display the next pages of entries
            If (MiddleTotalItems - 1 - MiddleIEIndex) >= gItemsPerPage Then
                MiddleNextIndex = gItemsPerPage
            ElseIf (MiddleTotalItems > gItemsPerPage) Then
                MiddleNextIndex = (MiddleTotalItems - 1) - MiddleIEIndex
            Else
                MiddleNextIndex = 0
            End If
            MiddlePrevIndex = 0
            MiddleIEIndex = MiddleIEIndex + MiddleNextIndex
        End If

        If MiddleIEIndex < (MiddleTotalItems - 1) Then ph_iHasPaging = 1
        If (iMiddleTopIndex > 0) And (iMiddleTopIndex >= gItemsPerPage) Then ph_iHasPrevPaging = 1
        If MiddleIEIndex >= MiddleTotalItems Then MiddleIEIndex = MiddleTotalItems - 1

        Dim oLicensing As CylaTia.Licensing = New CylaTia.Licensing
        Dim Action As String
        Dim ActionLabel As String
        Dim ID As String

        Response.Write("<BASEELEMENT SCHEMA=""LISTS"" SORT_COLUMN=""" & sSortField & """ SORT_ORDER=""" & sSortOrder & """ PAGE=""" & MiddlePageNum & """ ITEMS_CURRENT_PAGE=""" & MiddleItemsRange & """ TOP_INDEX=""" & iMiddleTopIndex & """ IPP=""" & gItemsPerPage & """ TOTAL_ITEMS=""" & MiddleTotalItems & """ METHOD=""" & Me.Request.Item("Cmd") & """>")

        Dim iCount As Integer
        Dim ListType As String
        'Check if any items were returned from the service (total items, not on this page only)
        If MiddleTotalItems > 0 Then
            For iCount = iMiddleTopIndex To MiddleIEIndex
                'Page members
                ID = oDataView(iCount).Row("ListName")
                Response.Write("<ELEMENT ID=""" & ID & """>" & vbNewLine)
                ' Description and status are optional for each row: a missing column or value
                ' throws and that element is left out.
                Try
                    Response.Write("<DESCRIPTION><![CDATA[" & oDataView(iCount).Row("Description") & "]]></DESCRIPTION>" & vbNewLine)
                Catch ex As Exception
                End Try
                Try
                    Response.Write("<STATUS>" & oDataView(iCount).Row("ListStatus") & "</STATUS>" & vbNewLine)
                Catch ex As Exception
                End Try
                ' A ListType of 0 is reported as "Unmoderated", and any other value as
                ' "Moderated".
                If oDataView(iCount).Row("ListType") = 0 Then
                    ListType = "Unmoderated"
                Else
                    ListType = "Moderated"
                End If
                Response.Write("<TYPE><![CDATA[" & ListType & "]]></TYPE>" & vbNewLine)
                If bCanEdit Then
                    Action = "EDIT"
                    ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Edit]")
                    Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                    Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                    Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                    Response.Write("</ACTION>")
                Else
                    ' Can only view the list properties
                    Action = "VIEW"
                    ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-View]")
                    Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                    Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                    Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                    Response.Write("</ACTION>")
                End If
                If bCanEdit Then
                    Action = "REMOVE"
                    ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")
                    Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                    Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                    Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                    Response.Write("</ACTION>")
                End If

                Response.Write("</ELEMENT>")

            Next
        End If

        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' Writes a page of directory entries as a DIRECTORIES envelope with the listSMS window
    ''' arithmetic. Entries are keyed by DirectoryEntryID and carry the decoded display name and
    ''' resolve address. Editors get EDIT and REMOVE, others VIEW. Enterprise sysadmins can always
    ''' edit; otherwise CanEditDirectoryEntries for the session's postoffice decides.
    ''' </summary>
    Private Sub listDirectories(ByVal sPostoffice As String, ByVal sSortField As String, ByVal sSortOrder As String, ByVal sFilter As String)
        Dim bCanEdit As Boolean
        Dim MiddleItemsRange As Integer = 0
        Dim MiddleIEIndex As Integer = -1
        Dim ph_iHasPaging As Integer = 0
        Dim ph_iHasPrevPaging As Integer = 0
        Dim MiddleNextIndex As Integer
        Dim MiddlePrevIndex As Integer = 0
        Dim MiddleTotalItems As Integer = 0 'Total items returned from the service for this list
        Dim MiddleTotalPages As Integer = 0 'Total pages for this list
        Dim oDirectory As New Directory
        Dim oDataView As DataView = oDirectory.GetFilteredListDataView(sPostoffice, sFilter)
        Try
            If Not Me.Request.Item("Page") = "" Then MiddlePageNum = CLng(Me.Request.Item("Page"))
            MiddlePageNum = CLng(Me.Request.Item("Page"))
        Catch ex As Exception
            'If MiddlePageNum variable not set, reset it
            MiddlePageNum = 0
        End Try

        Dim iMiddleTopIndex As Integer = 0

        'Need to calculate how many pages of results are expected(based on hit count)
        MiddleTotalItems = 0
        MiddleTotalPages = 0
        If Not IsNothing(oDataView) Then
            oDataView.Sort = sSortField & " " & sSortOrder
            Session("SortOrder") = oDataView.Sort
            ' A failure while counting rows resets both counts to 0, so an empty list is written.
            Try
                MiddleTotalItems = oDataView.Count
                'The maximum number of pages is the number of items divided by items per page, rounded up, so items 1-10 on 1 page, 11-20 on 2.. etc
                MiddleTotalPages = Math.Ceiling(MiddleTotalItems / gItemsPerPage)
            Catch ex As Exception ' 'PageCount not set or not a number
                MiddleTotalItems = 0
                MiddleTotalPages = 0
            End Try
        End If
        If MiddlePageNum > 1 Then
            iMiddleTopIndex = CInt((MiddlePageNum - 1) * gItemsPerPage)
            MiddleIEIndex = CInt(MiddlePageNum * gItemsPerPage) - 1
        Else
            MiddleIEIndex = CInt(gItemsPerPage) - 1
        End If

        If MiddleIEIndex > MiddleTotalItems - 1 Then MiddleIEIndex = MiddleTotalItems - 1
        If iMiddleTopIndex > MiddleTotalItems - 1 Then iMiddleTopIndex = MiddleTotalItems - 1
        MiddleItemsRange = MiddleIEIndex - iMiddleTopIndex + 1
        If MiddlePageNum > 1 Then
            If iMiddleTopIndex >= gItemsPerPage Then
                MiddlePrevIndex = gItemsPerPage
            Else
                MiddlePrevIndex = iMiddleTopIndex - gItemsPerPage
            End If
            If (MiddleTotalItems - 1) - MiddleIEIndex >= gItemsPerPage Then
                MiddleNextIndex = gItemsPerPage
            Else
                MiddleNextIndex = (MiddleTotalItems - 1) - MiddleIEIndex
            End If
            iMiddleTopIndex = iMiddleTopIndex - MiddlePrevIndex
            MiddleIEIndex = MiddleIEIndex + MiddleNextIndex
        Else 'At the start of the list, just display the next pages of entries
            If (MiddleTotalItems - 1 - MiddleIEIndex) >= gItemsPerPage Then
                MiddleNextIndex = gItemsPerPage
            ElseIf (MiddleTotalItems > gItemsPerPage) Then
                MiddleNextIndex = (MiddleTotalItems - 1) - MiddleIEIndex
            Else
                MiddleNextIndex = 0
            End If
            MiddlePrevIndex = 0
            MiddleIEIndex = MiddleIEIndex + MiddleNextIndex
        End If

        If MiddleIEIndex < (MiddleTotalItems - 1) Then ph_iHasPaging = 1
        If (iMiddleTopIndex > 0) And (iMiddleTopIndex >= gItemsPerPage) Then ph_iHasPrevPaging = 1
        If MiddleIEIndex >= MiddleTotalItems Then MiddleIEIndex = MiddleTotalItems - 1

        Dim oLicensing As CylaTia.Licensing = New CylaTia.Licensing
        Dim Action As String
        Dim ActionLabel As String
        Dim ID As String

        bCanEdit = False
        If CylaTia.Features.IsEnterpriseInstalled() And CylaTia.Features.UserIsSYSADMIN(Session) Then
            bCanEdit = True
        Else
            bCanEdit = CylaTia.Features.CanEditDirectoryEntries(gSession_Postoffice)
        End If

        Response.Write("<BASEELEMENT SCHEMA=""DIRECTORIES"" SORT_COLUMN=""" & sSortField & """ SORT_ORDER=""" & sSortOrder & """ PAGE=""" & MiddlePageNum & """ ITEMS_CURRENT_PAGE=""" & MiddleItemsRange & """ TOP_INDEX=""" & iMiddleTopIndex & """ IPP=""" & gItemsPerPage & """ TOTAL_ITEMS=""" & MiddleTotalItems & """ METHOD=""" & Me.Request.Item("Cmd") & """>")

        Dim iCount As Integer
        'Check if any items were returned from the service (total items, not on this page only)
        If MiddleTotalItems > 0 Then
            For iCount = iMiddleTopIndex To MiddleIEIndex
                'Page members
                ID = oDataView(iCount).Row("DirectoryEntryID")
                Response.Write("<ELEMENT ID=""" & ID & """>" & vbNewLine)
                Response.Write("<DISPLAY_NAME><![CDATA[" & modEncoding.DecodeMIMEHeader(oDataView(iCount).Row("DisplayName"), "UTF-8") & "]]></DISPLAY_NAME>" & vbNewLine)

                Response.Write("<ADDRESS><![CDATA[" & oDataView(iCount).Row("ResolveAddress") & "]]></ADDRESS>" & vbNewLine)

                If bCanEdit Then
                    Action = "EDIT"
                    ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Edit]")
                    Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                    Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                    Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                    Response.Write("</ACTION>")
                    Action = "REMOVE"
                    ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")
                    Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                    Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                    Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                    Response.Write("</ACTION>")
                Else
                    ' Can only view the directory properties
                    Action = "VIEW"
                    ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-View]")
                    Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                    Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                    Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                    Response.Write("</ACTION>")
                End If
                Response.Write("</ELEMENT>")
            Next
        End If

        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' Writes a page of domains with their signing state as a DOMAINS envelope, using the listSMS
    ''' window. For each domain on the page, its own table "\DKIM-&lt;domain&gt;.SYS" is opened and
    ''' the SIGN and ACTIVESELECTOR values are read from the Options row. A domain whose table
    ''' cannot be opened reports empty values. Editors get CHANGE and CREATE actions, others VIEW.
    ''' </summary>
    Private Sub listDkimDomains(ByVal sPostoffice As String, ByVal sSortField As String, ByVal sSortOrder As String, ByVal sFilter As String)
        Dim bCanEdit As Boolean
        Dim MiddleItemsRange As Integer = 0
        Dim MiddleIEIndex As Integer = -1
        Dim ph_iHasPaging As Integer = 0
        Dim ph_iHasPrevPaging As Integer = 0
        Dim MiddleNextIndex As Integer
        Dim MiddlePrevIndex As Integer = 0
        Dim MiddleTotalItems As Integer = 0 'Total items returned from the service for this list
        Dim MiddleTotalPages As Integer = 0 'Total pages for this list
        Dim oDomain As New CylaTia.Administration.Domain
        Dim oDataView As DataView
        Try
            oDataView = oDomain.GetFilteredListDataView(sPostoffice, sFilter)
        Catch ex As Exception
            oDataView = Nothing
        End Try

        Try
            If Not Me.Request.Item("Page") = "" Then MiddlePageNum = CLng(Me.Request.Item("Page"))
            MiddlePageNum = CLng(Me.Request.Item("Page"))
        Catch ex As Exception
            'If MiddlePageNum variable not set, leave it at its current value
        End Try


        'Need to calculate how many pages of results are expected(based on hit count)
        MiddleTotalItems = 0
        MiddleTotalPages = 0
        Try
            If Not IsNothing(oDataView) Then
                'if the DataView is empty, then the hit count will be 0
                'The code will return with a success, however no data will be returned in the response message
                oDataView.Sort = sSortField & " " & sSortOrder
                Session("SortOrder") = oDataView.Sort
                MiddleTotalItems = oDataView.Count
                'The maximum number of pages is the number of items divided by items per page, rounded up, so items 1-10 on 1 page, 11-20 on 2.. etc
                MiddleTotalPages = Math.Ceiling(MiddleTotalItems / gItemsPerPage)
            End If
        Catch ex As Exception ' 'PageCount not set or not a number
        End Try

        Dim MiddleTopIndex As Integer = 0

        If CylaTia.Features.IsEnterpriseInstalled() And CylaTia.Features.UserIsSYSADMIN(Session) Then
            bCanEdit = True
        Else
            bCanEdit = CylaTia.Features.CanEditDomains(gSession_Postoffice)
        End If

        If MiddlePageNum > 1 Then
            MiddleTopIndex = CInt((MiddlePageNum - 1) * gItemsPerPage)
            MiddleIEIndex = CInt(MiddlePageNum * gItemsPerPage) - 1
        Else
            MiddleIEIndex = CInt(gItemsPerPage) - 1
        End If

        If MiddleIEIndex > MiddleTotalItems - 1 Then MiddleIEIndex = MiddleTotalItems - 1
        If MiddleTopIndex > MiddleTotalItems - 1 Then MiddleTopIndex = MiddleTotalItems - 1
        MiddleItemsRange = MiddleIEIndex - MiddleTopIndex + 1
        If MiddlePageNum > 1 Then
            If MiddleTopIndex >= gItemsPerPage Then
                MiddlePrevIndex = gItemsPerPage
            Else
                MiddlePrevIndex = MiddleTopIndex - gItemsPerPage
            End If
            If (MiddleTotalItems - 1) - MiddleIEIndex >= gItemsPerPage Then
                MiddleNextIndex = gItemsPerPage
            Else
                MiddleNextIndex = (MiddleTotalItems - 1) - MiddleIEIndex
            End If
            MiddleTopIndex = MiddleTopIndex - MiddlePrevIndex
            MiddleIEIndex = MiddleIEIndex + MiddleNextIndex
        Else 'At the start of the list, just display the next pages of entries
            If (MiddleTotalItems - 1 - MiddleIEIndex) >= gItemsPerPage Then
                MiddleNextIndex = gItemsPerPage
            ElseIf (MiddleTotalItems > gItemsPerPage) Then
                MiddleNextIndex = (MiddleTotalItems - 1) - MiddleIEIndex
            Else
                MiddleNextIndex = 0
            End If
            MiddlePrevIndex = 0
            MiddleIEIndex = MiddleIEIndex + MiddleNextIndex
        End If

        If MiddleIEIndex < (MiddleTotalItems - 1) Then ph_iHasPaging = 1
        If (MiddleTopIndex > 0) And (MiddleTopIndex >= gItemsPerPage) Then ph_iHasPrevPaging = 1
        If MiddleIEIndex >= MiddleTotalItems Then MiddleIEIndex = MiddleTotalItems - 1

        Dim oLicensing As CylaTia.Licensing = New CylaTia.Licensing
        Dim Action As String
        Dim ActionLabel As String
        Dim ID As String

        Response.Write("<BASEELEMENT SCHEMA=""DOMAINS"" SORT_COLUMN=""" & sSortField & """ SORT_ORDER=""" & sSortOrder & """ PAGE=""" & MiddlePageNum & """ ITEMS_CURRENT_PAGE=""" & MiddleItemsRange & """ TOP_INDEX=""" & MiddleTopIndex & """ IPP=""" & gItemsPerPage & """ TOTAL_ITEMS=""" & MiddleTotalItems & """ METHOD=""" & Me.Request.Item("Cmd") & """>")

        Dim iCount As Integer
        'Check if any items were returned from the service (total items, not on this page only)
        If MiddleTotalItems > 0 Then
            For iCount = MiddleTopIndex To MiddleIEIndex
                'Page members
                ID = oDataView(iCount).Row("DomainName")
                Response.Write("<ELEMENT ID=""" & ID & """>" & vbNewLine)

                Dim hKey = IntPtr.Zero
                Dim sDkimSelector = ""
                Dim sEnabledValue = ""
                Dim lResult As Long = 0

                ' The open and the row selection must each return 1 before the two values are
                ' read. Otherwise both stay "".
                lResult = CylaTia.Administration.ValueTable.ValueTable_OpenConfigFile("\DKIM-" & ID & ".SYS", hKey)
                If lResult = 1 Then
                    lResult = CylaTia.Administration.ValueTable.ValueTable_SetRowByPropValue("TYPE", "Options", hKey)
                    If lResult = 1 Then
                        lResult = CylaTia.Administration.ValueTable.ValueTable_GetStringProperty("SIGN", sEnabledValue, False, hKey)
                        lResult = CylaTia.Administration.ValueTable.ValueTable_GetStringProperty("ACTIVESELECTOR", sDkimSelector, False, hKey)
                    End If
                End If
                ' The handle is closed and freed on every path, including when the open failed and
                ' hKey is still IntPtr.Zero.
                CylaTia.Administration.ValueTable.ValueTable_Close(hKey)
                CylaTia.Administration.ValueTable.ValueTable_Free(hKey)

                Response.Write("<STATUS>" & sEnabledValue & "</STATUS>" & vbNewLine)
                Response.Write("<ACTIVE_SELECTOR><![CDATA[" & sDkimSelector & "]]></ACTIVE_SELECTOR>" & vbNewLine)

                If bCanEdit Then
                    Action = "CHANGE"
                    ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Edit]")
                    Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                    Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                    Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                    Response.Write("</ACTION>")

                    Action = "CREATE"
                    ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Create]")
                    Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                    Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                    Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                    Response.Write("</ACTION>")
                Else
                    ' Can only view the domain properties
                    Action = "VIEW"
                    ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-View]")
                    Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                    Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                    Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                    Response.Write("</ACTION>")
                End If

                Response.Write("</ELEMENT>")
            Next
        End If

        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' Writes a contact photo as the whole response body and ends the request. A value longer than
    ''' 20 characters is treated as Base64 image data and decoded, ignoring white space such as the
    ''' folding SET-CONTACT adds. The bytes are loaded as a Bitmap only to choose the PNG, JPEG or
    ''' GIF content type, and the original bytes are sent. Shorter values get the skin's default
    ''' contact image as JPEG.
    ''' </summary>
    Private Sub GetSetContactPhoto(ByVal sContactPhoto As String)
        Try
            'Could be an image
            Dim oContactPhoto() As Byte
            Dim oBitmap As System.Drawing.Bitmap
            Dim oStream As System.IO.MemoryStream
            If sContactPhoto.Length > 20 Then
                oContactPhoto = System.Convert.FromBase64String(sContactPhoto)
                oStream = New System.IO.MemoryStream
                oStream.Write(oContactPhoto, 0, oContactPhoto.Length)
                ' Any other detected image format goes out as application/binary.
                oBitmap = New System.Drawing.Bitmap(oStream)
                If oBitmap.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Png) Then
                    Response.ContentType = "image/png"
                Else
                    If oBitmap.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Jpeg) Then
                        Response.ContentType = "image/jpeg"

                    Else
                        If oBitmap.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Gif) Then
                            Response.ContentType = "image/gif"
                        Else
                            'Unsupported
                            Response.ContentType = "application/binary"
                        End If
                    End If
                End If
                Response.BinaryWrite(oContactPhoto)
                oBitmap.Dispose()
                oStream.Dispose()
            Else
                Response.ContentType = "image/jpeg"
                Dim sImgSrc As String = CylaTia.WebPath.GetSkinFile(Session("Skin"), "contacts_default_img.jpg", Server)
                Response.BinaryWrite(System.IO.File.ReadAllBytes(Server.MapPath(sImgSrc)))
            End If

        Catch ex As Exception
            'IMG Not found
        End Try
        ' Runs after the Try even when decoding failed, so the caller gets whatever was written so
        ' far, possibly an empty body with the content type already set.
        Response.End()
    End Sub

    ''' <summary>
    ''' Writes a page of domains as a DOMAINS envelope with status, redirection status and
    ''' redirection hosts, using the listSMS window. listDkimDomains uses the same schema name; the
    ''' METHOD attribute tells the two apart. Editors get EDIT and REMOVE, others VIEW.
    ''' </summary>
    Private Sub listDomains(ByVal sPostoffice As String, ByVal sSortField As String, ByVal sSortOrder As String, ByVal sFilter As String)
        Dim bCanEdit As Boolean
        Dim MiddleItemsRange As Integer = 0
        Dim MiddleIEIndex As Integer = -1
        Dim ph_iHasPaging As Integer = 0
        Dim ph_iHasPrevPaging As Integer = 0
        Dim MiddleNextIndex As Integer
        Dim MiddlePrevIndex As Integer = 0
        Dim MiddleTotalItems As Integer = 0 'Total items returned from the service for this list
        Dim MiddleTotalPages As Integer = 0 'Total pages for this list
        Dim oDomain As New CylaTia.Administration.Domain
        Dim oDataView As DataView
        Try
            oDataView = oDomain.GetFilteredListDataView(sPostoffice, sFilter)
        Catch ex As Exception
            oDataView = Nothing
        End Try

        Try
            If Not Me.Request.Item("Page") = "" Then MiddlePageNum = CLng(Me.Request.Item("Page"))
            MiddlePageNum = CLng(Me.Request.Item("Page"))
        Catch ex As Exception
            'If MiddlePageNum variable not set, leave it at its current value
        End Try


        'Need to calculate how many pages of results are expected(based on hit count)
        MiddleTotalItems = 0
        MiddleTotalPages = 0
        Try
            If Not IsNothing(oDataView) Then
                'if the DataView is empty, then the hit count will be 0
                'The code will return with a success, however no data will be returned in the response message
                oDataView.Sort = sSortField & " " & sSortOrder
                Session("SortOrder") = oDataView.Sort
                MiddleTotalItems = oDataView.Count
                'The maximum number of pages is the number of items divided by items per page, rounded up, so items 1-10 on 1 page, 11-20 on 2.. etc
                MiddleTotalPages = Math.Ceiling(MiddleTotalItems / gItemsPerPage)
            End If
        Catch ex As Exception ' 'PageCount not set or not a number
        End Try

        Dim MiddleTopIndex As Integer = 0

        If CylaTia.Features.IsEnterpriseInstalled() And CylaTia.Features.UserIsSYSADMIN(Session) Then
            bCanEdit = True
        Else
            bCanEdit = CylaTia.Features.CanEditDomains(gSession_Postoffice)
        End If

        If MiddlePageNum > 1 Then
            MiddleTopIndex = CInt((MiddlePageNum - 1) * gItemsPerPage)
            MiddleIEIndex = CInt(MiddlePageNum * gItemsPerPage) - 1
        Else
            MiddleIEIndex = CInt(gItemsPerPage) - 1
        End If

        If MiddleIEIndex > MiddleTotalItems - 1 Then MiddleIEIndex = MiddleTotalItems - 1
        If MiddleTopIndex > MiddleTotalItems - 1 Then MiddleTopIndex = MiddleTotalItems - 1
        MiddleItemsRange = MiddleIEIndex - MiddleTopIndex + 1
        If MiddlePageNum > 1 Then
            If MiddleTopIndex >= gItemsPerPage Then
                MiddlePrevIndex = gItemsPerPage
            Else
                MiddlePrevIndex = MiddleTopIndex - gItemsPerPage
            End If
            If (MiddleTotalItems - 1) - MiddleIEIndex >= gItemsPerPage Then
                MiddleNextIndex = gItemsPerPage
            Else
                MiddleNextIndex = (MiddleTotalItems - 1) - MiddleIEIndex
            End If
            MiddleTopIndex = MiddleTopIndex - MiddlePrevIndex
            MiddleIEIndex = MiddleIEIndex + MiddleNextIndex
        Else 'At the start of the list, just display the next pages of entries
            If (MiddleTotalItems - 1 - MiddleIEIndex) >= gItemsPerPage Then
                MiddleNextIndex = gItemsPerPage
            ElseIf (MiddleTotalItems > gItemsPerPage) Then
                MiddleNextIndex = (MiddleTotalItems - 1) - MiddleIEIndex
            Else
                MiddleNextIndex = 0
            End If
            MiddlePrevIndex = 0
            MiddleIEIndex = MiddleIEIndex + MiddleNextIndex
        End If

        If MiddleIEIndex < (MiddleTotalItems - 1) Then ph_iHasPaging = 1
        If (MiddleTopIndex > 0) And (MiddleTopIndex >= gItemsPerPage) Then ph_iHasPrevPaging = 1
        If MiddleIEIndex >= MiddleTotalItems Then MiddleIEIndex = MiddleTotalItems - 1

        Dim oLicensing As CylaTia.Licensing = New CylaTia.Licensing
        Dim Action As String
        Dim ActionLabel As String
        Dim ID As String

        Response.Write("<BASEELEMENT SCHEMA=""DOMAINS"" SORT_COLUMN=""" & sSortField & """ SORT_ORDER=""" & sSortOrder & """ PAGE=""" & MiddlePageNum & """ ITEMS_CURRENT_PAGE=""" & MiddleItemsRange & """ TOP_INDEX=""" & MiddleTopIndex & """ IPP=""" & gItemsPerPage & """ TOTAL_ITEMS=""" & MiddleTotalItems & """ METHOD=""" & Me.Request.Item("Cmd") & """>")

        Dim iCount As Integer
        'Check if any items were returned from the service (total items, not on this page only)
        If MiddleTotalItems > 0 Then
            For iCount = MiddleTopIndex To MiddleIEIndex
                'Page members
                ID = oDataView(iCount).Row("DomainName")
                Response.Write("<ELEMENT ID=""" & ID & """>" & vbNewLine)
                Response.Write("<STATUS>" & oDataView(iCount).Row("Status") & "</STATUS>" & vbNewLine)
                Response.Write("<REDIRECTION_STATUS>" & oDataView(iCount).Row("RedirectionStatus") & "</REDIRECTION_STATUS>" & vbNewLine)
                Response.Write("<REDIRECTION_HOSTS><![CDATA[" & oDataView(iCount).Row("RedirectionHosts") & "]]></REDIRECTION_HOSTS>" & vbNewLine)

                If bCanEdit Then
                    Action = "EDIT"
                    ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Edit]")
                    Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                    Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                    Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                    Response.Write("</ACTION>")

                    Action = "REMOVE"
                    ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")
                    Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                    Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                    Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                    Response.Write("</ACTION>")
                Else
                    ' Can only view the domain properties
                    Action = "VIEW"
                    ActionLabel = oLanguageTokens.GetTokenValue("[ME_TXT-View]")
                    Response.Write("<ACTION TYPE=""" & Action & """>" & vbNewLine)
                    Response.Write("<LABEL><![CDATA[" & ActionLabel & "]]></LABEL>" & vbNewLine)
                    Response.Write("<ID><![CDATA[" & ID & "]]></ID>" & vbNewLine)
                    Response.Write("</ACTION>")
                End If

                Response.Write("</ELEMENT>")
            Next
        End If

        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' Prepares a value for an XML element body. A viewstate of 2 escapes the markup characters;
    ''' any other value wraps the text in CDATA.
    ''' </summary>
    Private Function EncodeTagProperty(ByVal sValue As String, ByVal viewstate As Long) As String
        If viewstate = 2 Then
            Return Me.FormatHTMLToSafeXML(sValue)
        End If

        Return "<![CDATA[" & sValue & "]]>"
    End Function

    ''' <summary>
    ''' Replaces &amp;, &lt; and &gt; in that order. &amp; must go first, or the &amp; inside an
    ''' "&amp;lt;" just added would be escaped again. For example, "a&lt;b&amp;c" becomes
    ''' "a&amp;lt;b&amp;amp;c".
    ''' </summary>
    Private Function FormatHTMLToSafeXML(ByVal sValue As String) As String
        Dim sResult As String
        sResult = sValue
        sResult = Replace(sResult, "&", "&amp;")
        sResult = Replace(sResult, "<", "&lt;")
        sResult = Replace(sResult, ">", "&gt;")
        Return sResult
    End Function

    ''' <summary>
    ''' Returns True only when the GetServiceStatus method of Features reports 1 for the named
    ''' service and machine. Errors during creation or the query give False.
    ''' </summary>
    Private Function GetServiceStatus(ByRef strServiceName As String, ByRef strMachineName As String) As Boolean
        Dim iServiceStatus As Integer
        Dim objFeatures As CylaTia.Features
        Dim bReturn As Boolean

        Try
            objFeatures = New CylaTia.Features
            ' Checks the VB Err object after construction; a non-zero number returns False before
            ' the query runs.
            If Err.Number Then
                GetServiceStatus = False
                Exit Function
            End If
            iServiceStatus = objFeatures.GetServiceStatus(strServiceName, strMachineName)
            bReturn = iServiceStatus = 1
        Catch ex As Exception
            bReturn = False
        End Try

        GetServiceStatus = bReturn

    End Function

    ''' <summary>
    ''' Escapes the five XML special characters so the text can go in element content or quoted
    ''' attributes. &amp; is replaced first for the same reason as in FormatHTMLToSafeXML. For
    ''' example, Tom's "A&amp;B" becomes Tom&amp;apos;s &amp;quot;A&amp;amp;B&amp;quot;.
    ''' </summary>
    Private Function EncodeInvalidXMLCharacters(ByVal strOriginal As String) As String

        'Replace tags
        Const TAG_LT As String = "&lt;"
        Const TAG_GT As String = "&gt;"
        Const TAG_AMP As String = "&amp;"

        'Replace invalid XML characters
        strOriginal = Replace(strOriginal, "&", TAG_AMP)
        strOriginal = Replace(strOriginal, "<", TAG_LT)
        strOriginal = Replace(strOriginal, ">", TAG_GT)
        strOriginal = Replace(strOriginal, "'", "&apos;")
        strOriginal = Replace(strOriginal, """", "&quot;")

        EncodeInvalidXMLCharacters = strOriginal

    End Function

End Class
End Namespace
