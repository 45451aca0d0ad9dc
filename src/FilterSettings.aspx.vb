' Loads a post office's filter list into a JSON list object and exposes its id and serialized text
' through public functions for the page markup. Page_Load runs the token check, then the session
' and access checks, and only when both pass does GetFilters replace the list.
Imports CylaTia.Web.UI.WebControls

Partial Class FilterSettings
    Inherits Mondo.SecurePage

    Public Postoffice As String
    Public Mailbox As String

    Private jList As New JSON_List("jsonList", "jsonList_ShowActions", ".sysListTable_shell", "#action-container", "")

    Public Function GetListId() As String
        Return jList.Id
    End Function

    Public Function GetList() As String
        Return jList.GetJSONList()
    End Function

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Utilities.SessionTokenCheck(Response, Request, Session("ME_VALIDATIONTOKEN"))

        If Not EnsureValidSession() Then
            Return
        End If

        If Not HandleAcccess(True, "") Then
            Return
        End If

        GetFilters()
    End Sub

    Private Sub GetFilters()
        Postoffice = Request("PostOffice")
        Mailbox = Request("Mailbox")

        ' This replaces the list built in the field initializer, so GetListId and GetList return
        ' the fetched filters only after Page_Load reaches this call.
        jList = Mondo.Request.GetFilters(Postoffice, "")
    End Sub
End Class
