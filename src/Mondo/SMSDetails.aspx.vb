' Backs a dialog that adds, edits, shows or deletes one mapping between a phone number and a mail
' address in one of the account's domains. Page_Load fills the domain list and parses the ID query
' value into g_address and g_number on every request. On first load it also fetches the mapping's
' details and labels the buttons from DialogCmd. btnUpdate_Click runs after Page_Load on postback,
' so it relies on those two fields to name the mapping being edited.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web

Namespace Mondo
Partial Public Class SMSDetails
	Inherits SecurePage

	Public sSourceAddr As String = ""      'those variables store the source and destination field
	Public sDestinationAddr As String = "" 'those variables store the source and destination field

	Private gSession_ACCOUNT As String
	Private gSession_LOGIN_ID As String
	Private gSession_AUTH_RIGHTS As String
	Private gSession_LANG As String

	''' <summary>
	''' Both stay empty when ID is absent or has no colon, so the lookup then runs with an empty
	''' address and number.
	''' </summary>
	Private g_number As String = "" 'we use these global variables to store address and number passed in the url
	Private g_address As String = ""  'we use these global variables to store address and number passed in the url

	''' <summary>
	''' IsValidName rejects a name containing any of these characters, including the space and the
	''' double quote, which is written here as two quotes.
	''' </summary>
	Private Const NAME_BAD_CHARS = "@<>*?&#[]'=""% "


	Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

		Dim bResult As Integer
		Dim mySMSAddress As New CylaTia.SMSAddress
		Dim myDomain As New CylaTia.Administration.Domain

		If Len(Session("AUTH_ACCOUNT")) <= 0 Then

			Server.Transfer("Timeout.aspx")
		End If

		CylaTia.Utilities.SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))

		Response.CacheControl = "no-cache"
		Response.AddHeader("Pragma", "no-cache")
		Response.Expires = -1
		Response.ExpiresAbsolute = Now()

		gSession_ACCOUNT = Session("AUTH_ACCOUNT")
		gSession_LOGIN_ID = Session("LoginID")
		gSession_AUTH_RIGHTS = Session("AUTH_RIGHTS")
		gSession_LANG = Session("lang")

		btnCancel.Attributes.Add("onclick", "self.close()")

		'Add domains
		myDomain.AccountName = gSession_ACCOUNT
		myDomain.DomainName = ""

		myDomain.Status = -1
		myDomain.DomainRedirectionHosts = ""
		myDomain.DomainRedirectionStatus = -1

		' The find calls overwrite the object's fields with each found domain, so the search
		' fields are reset before every FindNextDomain to keep the same criteria.
		If myDomain.FindFirstDomain() Then
			Do
				ddlDomains.Items.Add(myDomain.DomainName)

				' Populate the structure with examples for the next call.
				myDomain.AccountName = gSession_ACCOUNT
				myDomain.DomainName = ""
				myDomain.Status = -1

				myDomain.DomainRedirectionHosts = ""
				myDomain.DomainRedirectionStatus = -1
			Loop Until Not myDomain.FindNextDomain()
		End If
		' Search the ID (contains the number and address mapped)
		If Me.Request("ID") IsNot Nothing Then
			' Address and number are in the following format : address:number
			' we store number from the request by splitting the ID
			If Me.Request("ID").Split(":").Length > 1 Then

				' For ID "x@y:123", g_address is "x@y" and g_number is "123"; any parts after a
				' second colon are dropped.
				g_address = Me.Request("ID").Split(":")(0)
				g_number = Me.Request("ID").Split(":")(1)
			End If
		End If

		' Page initialization
		If Not Page.IsPostBack Then

			mySMSAddress.Address = g_address
			bResult = mySMSAddress.GetSMSAddressDetails(gSession_ACCOUNT, "", g_number)

			' GetSMSAddressDetails returns an Integer, and any nonzero value counts as found here.
			If bResult Then
				sSourceAddr = mySMSAddress.Source
				sDestinationAddr = mySMSAddress.Destination
				' For "x@y" the domain "y" is selected; with no "@", IndexOf gives -1, so the
				' whole address is used.
				ddlDomains.SelectedValue = mySMSAddress.Address.Substring(mySMSAddress.Address.IndexOf("@") + 1)

				txtNumber.Text = g_number
				Try
					' With no "@", Substring(0, -1) throws, and the catch shows the whole address
					' instead.
					txtAddress.Text = mySMSAddress.Address.Substring(0, mySMSAddress.Address.IndexOf("@"))
				Catch ex As Exception
					txtAddress.Text = mySMSAddress.Address
				End Try

			End If

			If ParseRequestArgument("DialogCmd") = "View" Then
				btnCancel.Text = uscToken.GetText("[ME_TXT-Close]")
				btnUpdate.Visible = False
			Else
				btnCancel.Text = uscToken.GetText("[ME_TXT-Cancel]")
			End If

			Select Case Me.Request("DialogCmd")
				Case "Add"
					btnUpdate.Text = uscToken.GetText("[ME_TXT-Add]")
				Case "Edit"
					btnUpdate.Text = uscToken.GetText("[ME_TXT-Save]")
					litMessage.Text = ""
				Case "Delete"

					btnUpdate.Text = uscToken.GetText("[ME_TXT-Delete]")
					' Delete mode only blocks client focus; the posted field values still reach
					' btnUpdate_Click, which deletes by them.
					Me.freezeSMSAddressDetails()
				Case Else
			End Select
		End If

	End Sub

	Private Sub freezeSMSAddressDetails()

		txtAddress.Attributes.Add("onfocus", "this.blur()")
		txtNumber.Attributes.Add("onfocus", "this.blur()")
		ddlDomains.Attributes.Add("onfocus", "this.blur()")

	End Sub

	Private Function ValidateAccount() As Boolean

		Dim Result As Boolean

		Result = True
		litMessage.Text = ""

		' The address messages replace litMessage while the number messages append to it, so both
		' problems can show at once.
		If txtAddress.Text.Length = 0 Then

			litMessage.Text = "<B>" & uscToken.GetText("[ME_TXT-Youmustenteravalidaddress]") & "</B><BR>"
			Result = False
		ElseIf Not IsValidName(txtAddress.Text) Then

			litMessage.Text = "<B>" & uscToken.GetText("[ME_TXT-Youmustenteravalidaddress]") & "</B><BR>"
			Result = False
		End If
		
		If txtNumber.Text.Length = 0 Then

			litMessage.Text += "<B>" & uscToken.GetText("[ME_TXT-Youmustenteravalidnumber]") & "</B><BR>"
			Result = False

		ElseIf (txtNumber.Text.Contains(":")) Then

			'Check if the number contains ":" character to avoid conflicts (address:number)
			litMessage.Text += "<B>" & uscToken.GetText("[ME_TXT-Youmustenteravalidnumber]") & "</B><BR>"
			Result = False

		Else ' Check if the number only contains digits characters
			Dim c As Char
			For Each c In txtNumber.Text
				If Char.IsDigit(c) = False Then
					litMessage.Text += "<B>" & uscToken.GetText("[ME_TXT-Youmustenteravalidnumber]") & "</B><BR>"
					Result = False
					Exit For
				End If
			Next

		End If

		Return Result

	End Function

	Private Function IsValidName(ByVal sName As String) As Boolean

		Dim i As Integer

		If Len(sName) <= 0 Or Len(sName) > 200 Then

			Return False
		End If

		' The name must be 1 to 200 characters long. Mid and InStr are 1-based, and InStr returns
		' the match position, so any nonzero result means a forbidden character was found.
		For i = 1 To Len(sName)

			If InStr(1, NAME_BAD_CHARS, Mid(sName, i, 1)) Then

				Return False

			End If

		Next

		Return True

	End Function

	Protected Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdate.Click

		If Not CylaTia.Utilities.FormValidationFailed(Request, Session.SessionID, Session("ME_VALIDATIONTOKEN")) Then

			Dim mySMSAddress As New CylaTia.SMSAddress
			Dim sMailAddress As String

			sMailAddress = Me.txtAddress.Text & "@" & Me.ddlDomains.SelectedValue

			' Delete skips ValidateAccount and works from the current field values rather than
			' from the ID in the query.
			If ParseRequestArgument("DialogCmd") = "Delete" Then
				mySMSAddress.Address = sMailAddress
				mySMSAddress.Number = Me.txtNumber.Text
				mySMSAddress.RemoveSMSAddress(gSession_ACCOUNT, "")
				CylaTia.Utilities.RefreshAndClose(Response, Request)
			Else
				If ValidateAccount() Then
					mySMSAddress.Address = Me.txtAddress.Text & "@" & Me.ddlDomains.SelectedValue
					If ParseRequestArgument("DialogCmd") = "Add" Then

						' When the mail address already has a mapping, the dialog stays open
						' showing the message instead of calling RefreshAndClose.
						If mySMSAddress.SMSAddressExists(gSession_ACCOUNT, "", sMailAddress) Then

							litMessage.Text = "<B>" & uscToken.GetText("[ME_TXT-addressalreadyexists]") & "</B><BR>"

						Else

							mySMSAddress.CreateSMSAddress(gSession_ACCOUNT, "", txtNumber.Text)
							CylaTia.Utilities.RefreshAndClose(Response, Request)
						End If
					ElseIf ParseRequestArgument("DialogCmd") = "Edit" Then
						' Edit locates the mapping by the original address and number taken from
						' ID and passes the new number from the text box.
						mySMSAddress.EditSMSAddressDetails(gSession_ACCOUNT, Me.g_address, Me.g_number, "", Me.txtNumber.Text)
						CylaTia.Utilities.RefreshAndClose(Response, Request)

					End If
				End If
			End If


		End If

	End Sub

End Class


End Namespace
