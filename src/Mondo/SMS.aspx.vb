' Renders the SMS address list page's instructions and its Add button after confirming that the
' session holds an account and passes the validation-token check. The Add button either opens the
' SMSDetails.aspx dialog in Add mode, carrying the session's validation token, or shows a
' not-licensed alert, depending on the SMS address count licence.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Namespace Mondo
Partial Public Class SMS
	Inherits System.Web.UI.Page

	Public bCanEditSMSAddress, bCanAddSMSAddress As Boolean
	Public gSession_ACCOUNT, gSession_USERNAME, gSession_AUTH_RIGHTS, gSession_LANG As String
	Public iMaxMailboxes As Integer

	Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

		Dim mylicensing As New CylaTia.Licensing

		' Len of a missing session value is 0, so an absent account also sends the request to the
		' timeout page, and Server.Transfer stops this page's processing there.
		If Len(Session("AUTH_ACCOUNT")) <= 0 Then

			Server.Transfer("Timeout.aspx")
		End If

		CylaTia.Utilities.SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))

		' These headers together keep browsers and proxies from serving a cached copy of this
		' session-specific page.
		Response.CacheControl = "no-cache"
		Response.AddHeader("Pragma", "no-cache")
		Response.Expires = -1
		Response.ExpiresAbsolute = Now()

		If Not Page.IsPostBack Then
			btnAdd.Text = uscToken.GetText("[ME_TXT-AddNew]")
			btnAdd.Title = btnAdd.Text
		End If

		gSession_ACCOUNT = Session("AUTH_ACCOUNT")
		gSession_USERNAME = Session("AUTH_USERNAME")
		gSession_AUTH_RIGHTS = Session("AUTH_RIGHTS")
		gSession_LANG = Session("lang")

		Me.litInstructions.Text = uscToken.GetText("[ME_TXT-MailAdministratorsCanDefineSMSPhoneNumberMappingsToSMTPAddresses...]") &
		"<BR><BR>" &
		uscToken.GetText("[ME_TXT-EmailMessagesSentWillBeTransmittedAsSMS...]") &
		"<BR><BR>" &
		uscToken.GetText("[ME_TXT-ToSearchThisListPleaseSpecifyASearchStringAndPressTheSearchButton.]")

		'Did not define this set conditions. 

		bCanEditSMSAddress = True
		bCanAddSMSAddress = True

		If bCanAddSMSAddress Then

			If mylicensing.GrantedLicense(CylaTia.LimitType.LIMIT_TYPE_SMSADDRESS_COUNT) = CylaTia.Options.CYLATIA_LICENSED Then

				btnAdd.Action = "ShowWindow('SMSDetails.aspx?ME_VALIDATIONTOKEN=" & Session("ME_VALIDATIONTOKEN") & "&DialogCmd=Add', 'CylaTiaUser', 'resizable:1;center:yes;dialogWidth:510px;dialogHeight:500px');"
			Else
				btnAdd.Action = "alert('" & uscToken.GetText("[ME_TXT-YouAreNotLicensedToUseThisFeature!]") & "');"

			End If
			btnAdd.Enabled = True

		Else
			btnAdd.Enabled = False

		End If

	End Sub

End Class
End Namespace
