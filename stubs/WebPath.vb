' Replacement of the maker's web path helpers.
Namespace CylaTia
    Public Class WebPath
        ''' <summary>The folder of the current page, ending in "/", for example "/Mondo/".</summary>
        Public Function GetFormsWebPath(ByVal oRequest As HttpRequest) As String
            Dim sPath As String = oRequest.Path
            Return sPath.Substring(0, sPath.LastIndexOf("/") + 1)
        End Function

        ''' <summary>The site's virtual directory without its trailing "/"; sDefault where the site has none of its own.</summary>
        Public Function GetVirtualDirectoryName(ByVal oRequest As HttpRequest, ByVal sFormsFolder As String, ByVal sDefault As String) As String
            Dim sApplication As String = oRequest.ApplicationPath.TrimEnd("/"c)
            If String.IsNullOrEmpty(sApplication) Then Return sDefault
            Return sApplication
        End Function

        Public Shared Function GetSkinFile(ByVal sSkin As String, ByVal sFile As String, ByVal oServer As HttpServerUtility) As String
            If String.IsNullOrEmpty(sSkin) Then sSkin = "~/Skins/Default/"
            Return sSkin & sFile
        End Function
    End Class
End Namespace
