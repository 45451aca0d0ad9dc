' Edits the footer annotations of the signed-in account's post office: a plain-text body, an HTML
' body and one checkbox that turns both on or off. The first non-postback load fills the controls
' through LoadFooter, and the update button writes them back through SaveFooter once the form
' token validates. Every annotation call is keyed on msPostoffice, which Page_Load sets from the
' session on each request.
Imports System.Web.UI.WebControls
Imports CylaTia.Utilities
Imports CylaTia.Administration.Annotation

Partial Class Footer
    Inherits System.Web.UI.Page
    Private msPostoffice As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        msPostoffice = Session("AUTH_ACCOUNT")
        ' An empty account means there is no signed-in session, so the request goes to the timeout
        ' page before any annotation is read.
        If Len(msPostoffice) <= 0 Then Server.Transfer("Timeout.aspx")

        SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))

        If (Not Page.IsPostBack) Then
            btnUpdate.Text = uscToken.GetText("[ME_TXT-Update]")
            litInstructions.Text = uscToken.GetText("[ME_TXT-FooterInstructions]") & "<BR>"

            LoadFooter()
        End If

    End Sub

    Private Sub LoadFooter()
        ' Only the enabled state of FOOTER.TXT decides the checkbox for both bodies; when it is
        ' off, the controls are filled from the underscore-prefixed names instead.
        If AnnotationIsEnabled(msPostoffice, "FOOTER.TXT") Then
            chkFooter.Checked = True
            txtFooterText.Text = GetAnnotation(msPostoffice, "FOOTER.TXT")
            txtFooterHTML.Text = GetAnnotation(msPostoffice, "FOOTER.HTM")
        Else
            chkFooter.Checked = False
            txtFooterText.Text = GetAnnotation(msPostoffice, "_FOOTER.TXT")
            txtFooterHTML.Text = GetAnnotation(msPostoffice, "_FOOTER.HTM")
        End If
    End Sub

    Private Sub SaveFooter()
        Dim sFooterText As String
        Dim sFooterHTML As String

        sFooterText = txtFooterText.Text
        sFooterHTML = txtFooterHTML.Text

        SaveAnnotation(msPostoffice, "FOOTER.TXT", sFooterText)
        SaveAnnotation(msPostoffice, "FOOTER.HTM", sFooterHTML)

        ' Both bodies are saved first, and then both names are enabled or disabled together, so
        ' the pair always follows the single checkbox.
        If (chkFooter.Checked) Then
            EnableAnnotation(msPostoffice, "FOOTER.TXT")
            EnableAnnotation(msPostoffice, "FOOTER.HTM")
        Else
            DisableAnnotation(msPostoffice, "FOOTER.TXT")
            DisableAnnotation(msPostoffice, "FOOTER.HTM")
        End If
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        If (FormValidationFailed(Request, Session.SessionID, Session("ME_VALIDATIONTOKEN"))) Then
            Exit Sub
        End If

        Dim oButton As Button = CType(sender, Button)

        If (Not oButton Is Nothing) Then
            SaveFooter()
        End If

    End Sub
End Class
