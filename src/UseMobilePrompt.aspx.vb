' Stores the device type passed in the request in a cookie, then redirects to either the mobile
' root or Login.aspx; with no device type the page simply renders.
Imports System.Web
Imports System.Web.UI

Public Class UseMobilePrompt
    Inherits Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim deviceType = Request("DeviceType")
        If Not String.IsNullOrEmpty(deviceType) Then

            Dim deviceTypeCookie = New HttpCookie("MEWebAdmin-DeviceType")
            deviceTypeCookie.Values.Add("DeviceType", deviceType)
            Response.Cookies.Add(deviceTypeCookie)

            ' The comparison is exact and case-sensitive, so any other non-empty value goes to
            ' Login.aspx.
            If deviceType = "Mobile" Then
                Response.Redirect(MobileRootUrl)
            Else
                Response.Redirect("Login.aspx")
            End If
        End If
    End Sub

    Public Shared Function GetMobileRootUrl(VirtualDirectoryName As String) As String
        ' For example, "/app" yields "/app/Mobile".
        Return $"{VirtualDirectoryName}/Mobile"
    End Function

    Public ReadOnly Property MobileRootUrl As String
        Get
            Dim webPath As New CylaTia.WebPath
            Dim mePath = CStr(Application("MEWebPath"))
            ' Falls back when the application value is missing or empty.
            If String.IsNullOrEmpty(mePath) Then mePath = "/meadmin"
            Return GetMobileRootUrl(webPath.GetVirtualDirectoryName(Request, "Mondo", mePath))
        End Get
    End Property
End Class
