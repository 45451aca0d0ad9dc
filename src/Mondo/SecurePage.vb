Namespace Mondo
    ''' <summary>
    ''' Base page of the pages that need a logged-in session: session, access and argument checks.
    ''' </summary>
    Public Class SecurePage
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' False, after showing Timeout.aspx, when the session has no logged-in user.
        ''' </summary>
        Public Function EnsureValidSession() As Boolean
            If Len(Session("AUTH_USERNAME")) <= 0 Or Len(Session("AUTH_ACCOUNT")) <= 0 Then
                Server.Transfer("Timeout.aspx")
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' False, after ending the response with an access-denied text, when the page needs an
        ''' administrator and the session is not one, or when an administrator names a domain
        ''' (by its ID) that is not in the session's postoffice. SYSADMIN reaches every domain.
        ''' </summary>
        Public Function HandleAcccess(ByVal bRequireAdmin As Boolean, ByVal sDomainId As String) As Boolean
            Dim bAllowed As Boolean = True
            If bRequireAdmin And Not (CylaTia.Features.UserIsADMIN(Session) Or CylaTia.Features.UserIsSYSADMIN(Session)) Then bAllowed = False

            If bAllowed And Not String.IsNullOrEmpty(sDomainId) And Not CylaTia.Features.UserIsSYSADMIN(Session) Then
                bAllowed = False
                For Each oDomain As CylaTia.Administration.Domain In CylaTia.Administration.Domain.GetPostofficeDomains(Session("AUTH_ACCOUNT"))
                    If oDomain.DomainID = sDomainId Then bAllowed = True
                Next
            End If

            If Not bAllowed Then
                Response.Clear()
                Response.Write("Access denied. You must be an administrator to access these features")
                Response.End()
            End If
            Return bAllowed
        End Function

        ''' <summary>
        ''' The request's value of sName, or sDefault when it is missing or does not have the
        ''' given shape.
        ''' </summary>
        Public Function ParseRequestArgument(ByVal sName As String, Optional ByVal eShape As CylaTia.SessionValidation.ArgumentShape = CylaTia.SessionValidation.ArgumentShape.StandardString, Optional ByVal sDefault As String = "") As String
            Dim sValue As String = Request.Item(sName)
            If String.IsNullOrEmpty(sValue) Then Return sDefault

            Dim sPattern As String = "^[^<>""'\x00-\x1F]*$"
            If eShape = CylaTia.SessionValidation.ArgumentShape.EmailAddress Then sPattern = "^[^<>""'\s@]+(@[^<>""'\s@]+)?$"
            If Not System.Text.RegularExpressions.Regex.IsMatch(sValue, sPattern) Then Return sDefault

            Return sValue
        End Function
    End Class
End Namespace
