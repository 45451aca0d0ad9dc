' User control holding an image URL and a picture-edit flag, plus a photo check that is true only
' when the configured product version is 10 or higher.
Imports CylaTia.Administration

Namespace Mondo
Public Class ContactGeneralDetails
    Inherits System.Web.UI.UserControl

    Public ImageURL As String
    ''' <summary>
    ''' Starts as True, so picture editing stays allowed unless a caller turns it off.
    ''' </summary>
    Public bAllowPictureEdit As Boolean = True

    Function AllowPhoto() As Boolean
        Dim bResult As Boolean = False

        ' A version of 9 leaves the result False, while 10 or above sets it True.
        If modConfig.GetProductVersion("") >= 10 Then
            bResult = True
        End If

        AllowPhoto = bResult
    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

End Class
End Namespace
