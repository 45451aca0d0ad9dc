' Replacement of the server's SMTP and POP access lists (greylist exceptions, blocked addresses, IP lists).
Namespace CylaTia.Administration
    Public Class ExtendedStatusResult
        Public Description As String = ""
    End Class

    Public Class SMTPAccess
        Public Shared Function AddIPToGreylistExceptions(ByVal sItem As String) As Boolean
            Throw New NotImplementedException("H: greylist")
        End Function
        Public Shared Function RemoveIPFromGreylistExceptions(ByVal sItem As String) As Boolean
            Throw New NotImplementedException("H: greylist")
        End Function
        Public Shared Function AddSMTPBlockedAddress(ByVal sItem As String, ByVal sMachine As String, ByRef oStatus As ExtendedStatusResult) As Boolean
            Throw New NotImplementedException("H: blocked addresses")
        End Function
        Public Shared Function DeleteSMTPBlockedAddress(ByVal sItem As String, ByVal sMachine As String) As Boolean
            Throw New NotImplementedException("H: blocked addresses")
        End Function
        Public Shared Function RemoveIPFromBlockList(ByVal sItem As String) As Boolean
            Throw New NotImplementedException("H: IP block list")
        End Function
        Public Shared Function AddAccessList(ByVal asItems() As String, ByVal iRight As Integer, ByVal iPermission As Integer, ByVal sMachine As String) As Boolean
            Throw New NotImplementedException("H: access lists")
        End Function
        Public Shared Function RemoveAccessList(ByVal asItems() As String, ByVal iRight As Integer, ByVal iPermission As Integer, ByVal sMachine As String) As Boolean
            Throw New NotImplementedException("H: access lists")
        End Function
    End Class

    Public Class POPAccess
        Public Shared Function AddAccessList(ByVal asItems() As String, ByVal iRight As Integer, ByVal iPermission As Integer, ByVal sMachine As String) As Boolean
            Throw New NotImplementedException("H: access lists")
        End Function
        Public Shared Function RemoveAccessList(ByVal asItems() As String, ByVal iRight As Integer, ByVal iPermission As Integer, ByVal sMachine As String) As Boolean
            Throw New NotImplementedException("H: access lists")
        End Function
    End Class

    Public Class Annotation
        Public Shared Function AnnotationIsEnabled(ByVal sPostoffice As String, ByVal sName As String) As Boolean
            Throw New NotImplementedException("H: footers")
        End Function
        Public Shared Function GetAnnotation(ByVal sPostoffice As String, ByVal sName As String) As String
            Throw New NotImplementedException("H: footers")
        End Function
        Public Shared Sub SaveAnnotation(ByVal sPostoffice As String, ByVal sName As String, ByVal sText As String)
            Throw New NotImplementedException("H: footers")
        End Sub
        Public Shared Sub EnableAnnotation(ByVal sPostoffice As String, ByVal sName As String)
            Throw New NotImplementedException("H: footers")
        End Sub
        Public Shared Sub DisableAnnotation(ByVal sPostoffice As String, ByVal sName As String)
            Throw New NotImplementedException("H: footers")
        End Sub
    End Class
End Namespace

' Stand-in for the web server's bindings (host headers) and each host header's site settings.
Namespace CylaTia.Administration.Web
    Public Class WebApplication
        Public Class BindingDetails
            Public iPort As Integer
            Public sHostName As String = ""
            Public sIPAddress As String = ""
        End Class

        Public Class Settings
            Public Shared Function AddSiteHeader(ByVal sApplication As String, ByVal oBinding As BindingDetails) As Long
                Throw New NotImplementedException("H: site headers")
            End Function
            Public Shared Function RemoveSiteHeader(ByVal sApplication As String, ByVal oBinding As BindingDetails) As Long
                Throw New NotImplementedException("H: site headers")
            End Function
            Public Shared Function UpdateSiteHeader(ByVal sApplication As String, ByVal oOldBinding As BindingDetails, ByVal oNewBinding As BindingDetails) As Long
                Throw New NotImplementedException("H: site headers")
            End Function
            Public Shared Function UpdateSitePostoffice(ByVal sHeader As String, ByVal sValue As String, ByVal sHost As String) As Long
                Throw New NotImplementedException("H: site headers")
            End Function
            Public Shared Function UpdateSiteSkin(ByVal sHeader As String, ByVal sValue As String, ByVal sHost As String) As Long
                Throw New NotImplementedException("H: site headers")
            End Function
            Public Shared Function UpdateSiteBase(ByVal sHeader As String, ByVal sValue As String, ByVal sHost As String) As Long
                Throw New NotImplementedException("H: site headers")
            End Function
            Public Shared Function UpdateSiteLanguage(ByVal sHeader As String, ByVal sValue As String, ByVal sHost As String) As Long
                Throw New NotImplementedException("H: site headers")
            End Function
        End Class
    End Class
End Namespace
