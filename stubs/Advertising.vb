' Stand-in for the ad service: campaigns and their ordered banners.
Namespace CylaTia.Advertising
    Public Class Campaign
        Public Function ListCampaigns() As DataView
            Throw New NotImplementedException("F: campaigns")
        End Function
        Public Function Add(ByVal sName As String) As Long
            Throw New NotImplementedException("F: campaigns")
        End Function
        Public Function Rename(ByVal sName As String, ByVal sNewName As String) As Long
            Throw New NotImplementedException("F: campaigns")
        End Function
        Public Function Delete(ByVal sName As String) As Long
            Throw New NotImplementedException("F: campaigns")
        End Function
        Public Function GetCampaignXML(ByVal sName As String) As String
            Throw New NotImplementedException("F: campaigns")
        End Function
    End Class

    Public Class Banner
        Public Campaign As String = ""
        Public Name As String = ""
        Public Image As String = ""
        Public Link As String = ""
        Public Target As String = ""
        Public Duration As String = ""

        Public Function Add(ByVal sName As String) As Long
            Throw New NotImplementedException("F: banners")
        End Function
        Public Function Delete(ByVal sName As String) As Long
            Throw New NotImplementedException("F: banners")
        End Function
        Public Function Promote(ByVal sName As String) As Long
            Throw New NotImplementedException("F: banners")
        End Function
        Public Function Demote(ByVal sName As String) As Long
            Throw New NotImplementedException("F: banners")
        End Function
        Public Function UpdateDetails(ByVal sName As String) As Long
            Throw New NotImplementedException("F: banners")
        End Function
        Public Function GetDetails(ByVal sName As String) As Long
            Throw New NotImplementedException("F: banners")
        End Function
    End Class
End Namespace
